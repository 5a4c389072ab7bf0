using System.Collections;

namespace MapSuiteRTree
{
	/// <summary>
	/// Searches an R-tree index file: Open it, ask which records overlap a rectangle, Close it.
	/// </summary>
	public class RTree
	{
		/// <summary>
		/// Smallest share of a page each half keeps when a full page is split (Node.QuadraticSplit).
		/// </summary>
		internal static double m_FillFactor = 0.4;

		private RTreeFile m_RTreeFile;

		public RTree()
		{
			this.m_RTreeFile = new RTreeFile();
		}

		public bool Open( string fileName, bool isReadOnly )
		{
			return this.m_RTreeFile.Open( fileName, isReadOnly );
		}

		/// <summary>
		/// Returns the record numbers (the Data of each leaf record) whose boxes overlap the
		/// rectangle; the corners may be given in any order.
		/// </summary>
		public int[] Overlap( double x1, double y1, double x2, double y2 )
		{
			RECTANGLE_D rt = new RECTANGLE_D( x1, y1, x2, y2 );
			ArrayList al = new ArrayList();
			Node root = Node.CreateBytype( this.m_RTreeFile.GetRootNodePage() );
			root.Overlaps( rt, ref al );
			return (int[])al.ToArray( typeof(int) );
		}

		public bool Close()
		{
			return this.m_RTreeFile.Close();
		}
	}
}
