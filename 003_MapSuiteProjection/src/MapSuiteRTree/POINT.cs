/*
 * A pair of double coordinates with exact equality and a 16-byte binary form, two doubles written
 * X then Y through BinaryReader and BinaryWriter.
 */
using System;
using System.IO;

namespace MapSuiteRTree
{
    internal struct POINT
    {
        const int ACCURACY = 1000000;
        public double X;
        public double Y;
        public POINT(double x, double y)
        {
            this.X = x;
            this.Y = y;
        }

        /// <summary>
        /// Compares with ==, so values that differ by any rounding error count as unequal.
        /// </summary>
        public Boolean IsEquals(POINT pt)
        {
            Boolean f = false;
            if (this.X == pt.X && this.Y == pt.Y)
            {
                f = true;
            }
            return f;
        }

        public static int GetSize()
        {
            int s = 16;
            return s;
        }

        /// <summary>
        /// Returns false instead of throwing when the stream ends or fails; X may already be
        /// overwritten if only the Y read fails.
        /// </summary>
        public Boolean Read(BinaryReader r)
        {
            Boolean f = true;
            try
            {
                this.X = r.ReadDouble();
                this.Y = r.ReadDouble();
            }
            catch (Exception)
            {
                f = false;
            }
            return f;
        }

        public Boolean Write(BinaryWriter w)
        {
            Boolean f = true;
            try
            {
                w.Write(X);
                w.Write(Y);
            }
            catch (Exception)
            {
                f = false;
            }
            return f;
        }

        public override string ToString()
        {
            string str = string.Format("Point X: {0} Y: {1}\r\n",
                X, Y);
            return str;
        }
    }

}
