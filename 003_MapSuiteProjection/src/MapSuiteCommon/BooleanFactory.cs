/*
 * Adapts decimal-coordinate polygon regions to a polygon Boolean library that works on integer
 * grid points. A region is a list of polygons, and each polygon is a list of contours whose first
 * is the outer boundary and whose rest are holes, with MyVertex vertices. BooleanFactory fixes one
 * bounding box shared by both input regions, drops contours with the wrong orientation, and gives
 * the library a RegionIterator that scales vertices onto the grid. CalculateResult gives the
 * library a RegionBuilder, which maps grid points back to decimals through the same bounds and
 * assembles the result region and any triangles.
 */
using System;
using System.Collections;
using System.Diagnostics;
using ComplexA5.PolyBoolean.c30;

namespace MapSuiteCommon
{
	/// <summary>
	/// A vertex in decimal coordinates, mapped linearly onto an integer grid through a bounding
	/// box: BoundsMin maps to XYmin and BoundsMax maps to XYmax.
	/// </summary>
	public class MyVertex
	{
		public const int XYmin=-0x20000000;
		public const int XYmax=0x1fffffff;
		/// <summary>
		/// Range is 1073741823, the grid width, and every grid value between XYmin and XYmax fits
		/// in an int.
		/// </summary>
		private const int Range=XYmax-XYmin;

		public decimal x;
		public decimal y;

		/// <summary>
		/// These hold the grid coordinates the vertex was built from; the decimal constructor sets
		/// them to int.MinValue.
		/// </summary>
		public int ox;
		public int oy;

		public MyVertex(decimal x,decimal y)
		{
			this.x=x;
			this.y=y;
			this.ox=int.MinValue;
			this.oy=int.MinValue;
		}

		/// <summary>
		/// Inverse of ScaleToGrid: the grid value X adds its fraction of Range times the box width
		/// to BoundsMin.x, so XYmin gives BoundsMin and XYmax gives BoundsMax.
		/// </summary>
		public MyVertex(MyVertex BoundsMin,MyVertex BoundsMax,int X,int Y)
		{
			this.ox=X;
			this.oy=Y;
			this.x=BoundsMin.x + (BoundsMax.x-BoundsMin.x)*(X-XYmin)/Range;
			this.y=BoundsMin.y + (BoundsMax.y-BoundsMin.y)*(Y-XYmin)/Range;
		}

		/// <summary>
		/// The bounds must differ in both x and y, or the decimal division throws. Math.Round on
		/// decimal rounds halves to even: at the box midpoint arg is 536870911.5, which rounds to
		/// 536870912, so X comes out as 0.
		/// </summary>
		public void ScaleToGrid(MyVertex BoundsMin,MyVertex BoundsMax,out int X,out int Y)
		{
			decimal arg;
			arg=(x-BoundsMin.x)/(BoundsMax.x-BoundsMin.x)*Range;
			X=XYmin+(int)Math.Round(arg);
			arg=(y-BoundsMin.y)/(BoundsMax.y-BoundsMin.y)*Range;
			Y=XYmin+(int)Math.Round(arg);
		}
	}

	public class MyTriangle
	{
		public MyVertex v1;
		public MyVertex v2;
		public MyVertex v3;

		public MyTriangle(MyVertex v1,MyVertex v2,MyVertex v3)
		{
			this.v1=v1;
			this.v2=v2;
			this.v3=v3;
		}
	}

	public class MyRegion
	{
		public MyVertex Min;
		public MyVertex Max;
		public ArrayList Polygons;
		public ArrayList Triangles;

		public MyRegion()
		{
			// Min starts at the largest decimal and Max at the smallest, so the first vertex added
			// sets both.
			this.Min=new MyVertex(decimal.MaxValue,decimal.MaxValue);
			this.Max=new MyVertex(decimal.MinValue,decimal.MinValue);
		}

		/// <summary>
		/// Signed-area test. Each edge from the previous vertex, starting with the last one, adds
		/// (xp-x)*(yp+y), and the total is twice the area, positive for counterclockwise order with
		/// y up. For the square (0,0),(1,0),(1,1),(0,1), only the closing edge contributes,
		/// (1-0)*(1+1), giving 2, so the square counts as outer. A zero total throws.
		/// </summary>
		private bool IsContourOuter(ArrayList contour)
		{
			decimal area=0;
			MyVertex vp=(MyVertex)contour[contour.Count-1];
			decimal xp=vp.x;
			decimal yp=vp.y;
			Debug.WriteLine("-------------");
			foreach(MyVertex v in contour)
			{
				decimal x=v.x;
				decimal y=v.y;

				area += (xp-x)*(yp+y);
				Debug.Write("area=");
				Debug.Write(area);

				xp=x;
				yp=y;
			}
			Debug.WriteLine("-------------");
			if(area==0)
				throw new Exception("Degenerate contour!!!");
			return area>0;
		}

		/// <summary>
		/// Same test on the grid coordinates the library will see. The differences and sums fit in
		/// int, but their product can reach about 2.3e18, so each factor is cast to decimal before
		/// multiplying.
		/// </summary>
		private bool IsContourOuter(MyVertex BoundsMin,MyVertex BoundsMax,ArrayList contour)
		{
			decimal area=0;
			MyVertex vp=(MyVertex)contour[contour.Count-1];
			int xp,yp;
			vp.ScaleToGrid(BoundsMin,BoundsMax,out xp,out yp);
			int x,y;
			foreach(MyVertex v in contour)
			{
				v.ScaleToGrid(BoundsMin,BoundsMax,out x,out y);
				area += ((decimal)(xp-x))*((decimal)(yp+y));
				xp=x;
				yp=y;
			}
			if(area==0)
				throw new Exception("Degenerate contour!!!");
			return area>0;
		}

		/// <summary>
		/// Returns false at the first polygon whose first contour is not outer or whose later
		/// contours are not holes.
		/// </summary>
		public bool Check()
		{
			for(int i=0;i<Polygons.Count;i++)
			{
				ArrayList Polygon=(ArrayList)Polygons[i];
				for(int j=0;j<Polygon.Count;j++)
				{
					ArrayList Contour=(ArrayList)Polygon[j];
					if(IsContourOuter(Contour)!=(j==0))
						return false;
				}
			}
			return true;
		}

		/// <summary>
		/// Instead of failing, this removes a whole polygon whose first contour has the wrong
		/// orientation, and removes single hole contours with the wrong orientation. The index
		/// steps back after each removal so the element shifted into that slot is tested next. It
		/// always returns true.
		/// </summary>
		public bool Check(MyVertex BoundsMin,MyVertex BoundsMax)
		{
			for(int i=0;i<Polygons.Count;i++)
			{
				ArrayList Polygon=(ArrayList)Polygons[i];
				for(int j=0;j<Polygon.Count;j++)
				{
					ArrayList Contour=(ArrayList)Polygon[j];
					if(IsContourOuter(BoundsMin,BoundsMax,Contour)==(j==0))
						continue;
					if(j==0)
					{
						Polygons.RemoveAt(i);
						i--;
						break;
					}
					Polygon.RemoveAt(j);
					j--;
				}
			}
			return true;
		}
	}

	/// <summary>
	/// Receives the library's result through the IRegionBuilder callbacks. The calls must come in
	/// the order CreateNewRegion, AddNewPolygon, AddNewContour, AddVertex, because each one adds to
	/// the region, polygon or contour that the previous call left in its field.
	/// </summary>
	public class RegionBuilder:ComplexA5.PolyBoolean.c30.IRegionBuilder
	{
		private BooleanFactory Factory;

		public MyRegion Region;
		private ArrayList Polygon;
		private ArrayList Contour;

		public RegionBuilder(BooleanFactory factory)
		{
			this.Factory=factory;
		}

		#region IRegionBuilder Members

		public object CreateNewRegion()
		{
			this.Region=new MyRegion();
			return this.Region;
		}

		public object AddNewPolygon()
		{
			if(Region.Polygons==null)
				Region.Polygons=new ArrayList();
			Polygon=new ArrayList();
			Region.Polygons.Add(Polygon);
			return Polygon;
		}

		public object AddNewContour()
		{
			Contour=new ArrayList();
			Polygon.Add(Contour);
			return Contour;
		}

		/// <summary>
		/// Widens Region.Min and Region.Max to cover the vertex and returns the vertex just added.
		/// </summary>
		public object AddVertex(MyVertex v)
		{
			Contour.Add(v);
			if(v.x<Region.Min.x)
				Region.Min.x=v.x;
			if(v.x>Region.Max.x)
				Region.Max.x=v.x;
			if(v.y<Region.Min.y)
				Region.Min.y=v.y;
			if(v.y>Region.Max.y)
				Region.Max.y=v.y;
			return Contour[Contour.Count-1];
		}
		
		object ComplexA5.PolyBoolean.c30.IRegionBuilder.AddVertex(object o,int x,int y)
		{
			// Grid points come back through the factory's shared bounds, so a vertex the iterator
			// scaled out returns to its decimal position, up to rounding.
			MyVertex v=new MyVertex(Factory.BoundsMin,Factory.BoundsMax,x,y);
			return AddVertex(v);
		}

		void ComplexA5.PolyBoolean.c30.IRegionBuilder.AddTriangle(object polygon,object v1,object v2,object v3)
		{
			if(Region.Triangles==null)
				Region.Triangles=new ArrayList();
			// The vertex objects must be MyVertex instances, which is what AddVertex returns and
			// what the iterator passes out.
			MyTriangle triangle=new MyTriangle((MyVertex)v1,(MyVertex)v2,(MyVertex)v3);
			Region.Triangles.Add(triangle);
		}

		#endregion
	}

	public class BooleanFactory
	{
		/// <summary>
		/// Shared by the iterator and every builder. readonly fixes only the references; their x
		/// and y are set in the constructor.
		/// </summary>
		public readonly MyVertex BoundsMin;
		public readonly MyVertex BoundsMax;

		private Factory RealFactory;

		/// <summary>
		/// Walks a MyRegion for the library as a cursor. Initialize resets it, NextPolygon must
		/// succeed before NextContour, and NextContour before NextVertex; each level resets the
		/// counters below it.
		/// </summary>
		private class RegionIterator:IRegionIterator
		{
			private BooleanFactory Factory;
			private MyRegion Region;
			private ArrayList Polygon;
			private ArrayList Contour;
			private int polygon;
			private int contour;
			private int vertex;

			public RegionIterator(BooleanFactory factory)
			{
				this.Factory=factory;
			}

			#region IRegionIterator Members

			void IRegionIterator.Initialize(object region)
			{
				this.Region=(MyRegion)region;
				this.polygon=0;
				this.contour=0;
				this.vertex=0;
			}

			bool IRegionIterator.NextPolygon()
			{
				contour=0;
				vertex=0;
				if(polygon<this.Region.Polygons.Count)
				{
					this.Polygon=(ArrayList)this.Region.Polygons[polygon++];
					return true;
				}
				else
					return false;
			}

			bool IRegionIterator.NextContour()
			{
				vertex=0;
				if(contour<this.Polygon.Count)
				{
					this.Contour=(ArrayList)this.Polygon[contour++];
					return true;
				}
				else
					return false;
			}

			/// <summary>
			/// Hands out the MyVertex itself as o, together with its grid coordinates. Past the end
			/// it yields null and 0,0 and returns false.
			/// </summary>
			bool IRegionIterator.NextVertex(out object o,out int x,out int y)
			{
				if(vertex<this.Contour.Count)
				{
					MyVertex v=(MyVertex)this.Contour[vertex++];
					o=v;
					v.ScaleToGrid(Factory.BoundsMin,Factory.BoundsMax,out x,out y);
					return true;
				}
				else
				{
					o=null;
					x=y=0;
					return false;
				}
			}

			#endregion
		}

		/// <summary>
		/// The bounds start inverted, min at XYmax and max at XYmin, so the first region's box
		/// replaces them. Both regions are scaled with the same bounds, which must be final before
		/// Check runs and before any vertex is scaled. Throws if either Check fails.
		/// </summary>
		public BooleanFactory(MyRegion a,MyRegion b)
		{
			BoundsMin=new MyVertex(MyVertex.XYmax,MyVertex.XYmax);
			BoundsMax=new MyVertex(MyVertex.XYmin,MyVertex.XYmin);
			AdjustBoundsByRegion(a);
			AdjustBoundsByRegion(b);
			if(!a.Check(BoundsMin,BoundsMax))
				throw new Exception("RegionA is invalid!");
			if(!b.Check(BoundsMin,BoundsMax))
				throw new Exception("RegionB is invalid!");

			RegionIterator iterator=new RegionIterator(this);
			RealFactory=new Factory(iterator,a,b);
		}

		/// <summary>
		/// Tests both the region's Min and Max corners against both bound corners, so the box grows
		/// to cover the region.
		/// </summary>
		private void AdjustBoundsByRegion(MyRegion region)
		{
			if(region.Min.x<BoundsMin.x)
				BoundsMin.x=region.Min.x;
			if(region.Min.x>BoundsMax.x)
				BoundsMax.x=region.Min.x;
			if(region.Min.y<BoundsMin.y)
				BoundsMin.y=region.Min.y;
			if(region.Min.y>BoundsMax.y)
				BoundsMax.y=region.Min.y;

			if(region.Max.x<BoundsMin.x)
				BoundsMin.x=region.Max.x;
			if(region.Max.x>BoundsMax.x)
				BoundsMax.x=region.Max.x;
			if(region.Max.y<BoundsMin.y)
				BoundsMin.y=region.Max.y;
			if(region.Max.y>BoundsMax.y)
				BoundsMax.y=region.Max.y;
		}

		/// <summary>
		/// A new builder is made on each call, so each result region is separate. The returned
		/// object is whatever the library's CalculateResult gives back.
		/// </summary>
		public object CalculateResult(Operation operation,bool triangulateResultRegion)
		{
			RegionBuilder builder=new RegionBuilder(this);
			return RealFactory.CalculateResult(operation,builder,triangulateResultRegion);
		}
	}
}
