/*
 * An axis-aligned rectangle of doubles held as two POINT corners, Lb for the low X and Y and Rt
 * for the high X and Y, with tests for containment, overlap, distance and union plus a 32-byte
 * binary form. The constructor and Normalize pass the four coordinates through
 * HelpFunc.NormalizeToArea_D before storing them, and the predicates and Write call Normalize
 * first. Because this is a struct, Normalize changes the caller's variable, while changes to a
 * testRect parameter stay in the local copy.
 */
using System;
using System.IO;

namespace MapSuiteRTree
{
    internal struct RECTANGLE_D
    {
        public POINT Lb;  // Left and down side
        public POINT Rt;  // Right and up side

        public RECTANGLE_D(double x1, double y1, double x2, double y2)
        {
            HelpFunc.NormalizeToArea_D(ref x1, ref y1, ref x2, ref y2);
            this.Lb.X = x1;
            this.Lb.Y = y1;
            this.Rt.X = x2;
            this.Rt.Y = y2;
        }

        /// <summary>
        /// Measures from p to the nearest part of the rectangle without normalizing, so Lb must
        /// already hold the smaller coordinates; in a corner region it is the distance to that
        /// corner: for (0,0)-(10,5) and p (-3,9), sqrt(3²+4²) = 5.
        /// </summary>
        public double GetMinDist(POINT p)
        {
            //左上区域 
            if (p.X < this.Lb.X && p.Y > this.Rt.Y)
            {
                return Math.Sqrt(Math.Pow(this.Lb.X - p.X, 2) + Math.Pow(p.Y - this.Rt.Y, 2));
            }
            //右上区域 
            if (p.X > this.Rt.X && p.Y > this.Rt.Y)
            {
                return Math.Sqrt(Math.Pow(p.X - this.Rt.X, 2) + Math.Pow(p.Y - this.Rt.Y, 2));
            }

            //右下区域 
            if (p.X > this.Rt.X && p.Y < this.Lb.Y)
            {
                return Math.Sqrt(Math.Pow(p.X - this.Rt.X, 2) + Math.Pow(this.Lb.Y - p.Y, 2));
            }

            //左下区域 
            if (p.X < this.Lb.X && p.Y < this.Lb.Y)
            {
                return Math.Sqrt(Math.Pow(this.Lb.X - p.X, 2) + Math.Pow(this.Lb.Y - p.Y, 2));
            }

            // Beside the left or right edge within the Y range, the nearer vertical edge gives the
            // distance: p (-3,2) yields Min(3, 13) = 3; points inside or on an edge fall through
            // to 0.
            if (p.X < this.Lb.X || p.X > this.Rt.X)
            {
                return Math.Min(Math.Abs(this.Lb.X - p.X), Math.Abs(p.X - this.Rt.X));
            }

            if (p.Y < this.Lb.Y || p.Y > this.Rt.Y)
            {
                return Math.Min(Math.Abs(this.Lb.Y - p.Y), Math.Abs(p.Y - this.Rt.Y));
            }
            return 0;
        }

        public void Normalize()
        {
            double x1 = this.Lb.X;
            double y1 = this.Lb.Y;
            double x2 = this.Rt.X;
            double y2 = this.Rt.Y;
            HelpFunc.NormalizeToArea_D(ref x1, ref y1, ref x2, ref y2);
            this.Lb.X = x1;
            this.Lb.Y = y1;
            this.Rt.X = x2;
            this.Rt.Y = y2;
        }

        public static int GetSize()
        {
            int s = 32;
            return s;
        }

        /// <summary>
        /// The stream holds min X, max X, min Y, max Y rather than point by point; Read keeps the
        /// values as stored without normalizing.
        /// </summary>
        public Boolean Read(BinaryReader r)
        {
            Boolean f = true;
            try
            {
                double x1 = r.ReadDouble();
                double x2 = r.ReadDouble();
                double y1 = r.ReadDouble();
                double y2 = r.ReadDouble();
                this.Lb.X = x1;
                this.Lb.Y = y1;
                this.Rt.X = x2;
                this.Rt.Y = y2;
            }
            catch (Exception)
            {
                f = false;
            }
            return f;
        }

        /// <summary>
        /// Normalizes first, which changes this rectangle, then writes the same X, X, Y, Y order
        /// Read expects.
        /// </summary>
        public Boolean Write(BinaryWriter w)
        {
            Boolean f = true;
            this.Normalize();
            try
            {
                w.Write(this.Lb.X);
                w.Write(this.Rt.X);
                w.Write(this.Lb.Y);
                w.Write(this.Rt.Y);
            }
            catch (Exception)
            {
                f = false;
            }
            return f;
        }

        /// <summary>
        /// Edges are inclusive, so a rectangle equal to this one counts as contained.
        /// </summary>
        public Boolean IsContains(RECTANGLE_D testRect)
        {
            this.Normalize();
            testRect.Normalize();
            Boolean f = false;
            if (Lb.X <= testRect.Lb.X && Lb.Y <= testRect.Lb.Y && Rt.X >= testRect.Rt.X && Rt.Y >= testRect.Rt.Y)
            {
                f = true;
            }
            return f;
        }

        /// <summary>
        /// Strict comparisons: a point on any edge is not contained, unlike the rectangle overload.
        /// </summary>
        public Boolean IsContains(POINT testPoint)
        {
            this.Normalize();
            Boolean f = false;
            if (testPoint.X > Lb.X && testPoint.X < Rt.X && testPoint.Y > Lb.Y && testPoint.Y < Rt.Y)
            {
                f = true;
            }
            return f;
        }

        public Boolean IsContained(RECTANGLE_D testRect)
        {
            this.Normalize();
            testRect.Normalize();
            Boolean f = testRect.IsContains(this);//假如testRect包含当前矩形
            return f;
        }

        /// <summary>
        /// Ranges meet when any end of one lies within the other, tested for X then Y with edges
        /// inclusive, so [0,10] and [10,20] on X overlap and rectangles that only touch return
        /// true.
        /// </summary>
        public Boolean IsOverlaps(RECTANGLE_D testRect)
        {
            this.Normalize();
            testRect.Normalize();
            Boolean f = false;
            if ((Lb.X >= testRect.Lb.X && Lb.X <= testRect.Rt.X) || (Rt.X >= testRect.Lb.X && Rt.X <= testRect.Rt.X)
                || (testRect.Lb.X >= Lb.X && testRect.Lb.X <= Rt.X) || (testRect.Rt.X >= Lb.X && testRect.Rt.X <= Rt.X))
            {
                if ((Lb.Y >= testRect.Lb.Y && Lb.Y <= testRect.Rt.Y) || (Rt.Y >= testRect.Lb.Y && Rt.Y <= testRect.Rt.Y)
                    || (testRect.Lb.Y >= Lb.Y && testRect.Lb.Y <= Rt.Y) || (testRect.Rt.Y >= Lb.Y && testRect.Rt.Y <= Rt.Y))
                {
                    f = true;
                }
            }
            return f;
        }

        public double Width()
        {
            double w = Math.Abs(this.Rt.X - this.Lb.X);
            return w;
        }

        public double Height()
        {
            double h = Math.Abs(this.Rt.Y - this.Lb.Y);
            return h;
        }

        public double GetArea()
        {
            double area = this.Width() * this.Height();
            return area;
        }
        /// <summary>
        /// Compares the four coordinates exactly without normalizing, so the same area stored with
        /// swapped corners is unequal.
        /// </summary>
        public Boolean IsEquals(RECTANGLE_D testRt)
        {
            Boolean f = true;
            if (Lb.X != testRt.Lb.X || Lb.Y != testRt.Lb.Y ||
                Rt.X != testRt.Rt.X || Rt.Y != testRt.Rt.Y)
            {
                f = false;
            }
            return f;
        }

        /// <summary>
        /// Transform type RECTANGLE_D to RectangleF.
        /// </summary>
        public System.Drawing.RectangleF GetRectangleF()
        {
            System.Drawing.RectangleF rect = new System.Drawing.RectangleF((float)Lb.X, (float)Lb.Y, (float)this.Width(), (float)this.Height());
            return rect;
        }

        /// <summary>
        /// Get union minimum boundary rectangle two rectangle-mbb, 
        /// notice: result is not an intersect two rectangle!
        /// </summary>
        /// <param name="rt"></param>
        /// <returns></returns>
        public RECTANGLE_D GetUnionMbb(RECTANGLE_D rt)
        {
            // Takes min and max over both corners of each rectangle, so unnormalized inputs still
            // give the full extent: (0,0)-(2,2) with (1,-1)-(5,1) gives X 0 to 5 and Y -1 to 2,
            // passed through the constructor's normalization.
            double x1 = Math.Min(Math.Min(Lb.X, Rt.X), Math.Min(rt.Lb.X, rt.Rt.X));
            double y1 = Math.Min(Math.Min(Lb.Y, Rt.Y), Math.Min(rt.Lb.Y, rt.Rt.Y));
            double x2 = Math.Max(Math.Max(Lb.X, Rt.X), Math.Max(rt.Lb.X, rt.Rt.X));
            double y2 = Math.Max(Math.Max(Lb.Y, Rt.Y), Math.Max(rt.Lb.Y, rt.Rt.Y));
            RECTANGLE_D r = new RECTANGLE_D(x1, y2, x2, y1);
            return r;
        }

        public override string ToString()
        {
            string str = string.Format("X1: {0} Y1: {1} X2: {2} Y2: {3}",
                Lb.X, Lb.Y, Rt.X, Rt.Y);
            return str;
        }
    }
}
