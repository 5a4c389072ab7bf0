using MapSuiteRTree;

namespace MapSuiteProjection.Tests
{
	/// <summary>
	/// Test helper: writes an .idx file with the project's own RTreeFile and Node insert code
	/// (nothing in the project writes one). Record i gets box (x1, y1, x2, y2) = boxes[4i..4i+3]
	/// and Data recordNumbers[i]; a point index takes (x1, y1) as the point.
	/// </summary>
	public static class RTreeIndexBuilder
	{
		public static void Build(string fileName, bool pointIndex, int[] recordNumbers, double[] boxes, int pageSize)
		{
			RTreeFile file = new RTreeFile();
			file.PageSize = pageSize;
			file.Create(fileName, pointIndex ? Gist_Ext_Id.rt_point_ext_id : Gist_Ext_Id.rt_rect_ext_id);
			for (int i = 0; i < recordNumbers.Length; i++)
			{
				RECORD_HEADER rh = new RECORD_HEADER();
				rh.klen = (ushort)(pointIndex ? 16 : 32);
				rh.elen = 4;
				Record rec;
				if (pointIndex)
					rec = new PointRecord(rh, new POINT(boxes[4 * i], boxes[4 * i + 1]), recordNumbers[i]);
				else
					rec = new RectangleRecord(rh, new RECTANGLE_D(boxes[4 * i], boxes[4 * i + 1], boxes[4 * i + 2], boxes[4 * i + 3]), recordNumbers[i]);
				// The root is read again for every record: a split rewrites page 1.
				Node root = Node.CreateBytype(file.GetRootNodePage());
				Node[] split = new Node[0];
				root.InsertRecord(rec, ref split);
			}
			file.Close();
		}
	}
}
