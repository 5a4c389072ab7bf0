namespace MapSuiteRTree
{
	/// <summary>
	/// Index type stored in the file header: 0 is a point index, any other value a rectangle
	/// index (RTreeFile.GetFileType). ext_btree and NN_EXTENSION are the names Node and Record use
	/// for the point index.
	/// </summary>
	public enum Gist_Ext_Id
	{
		rt_point_ext_id	= 0,
		rt_rect_ext_id	= 1,
		ext_btree		= rt_point_ext_id,
		NN_EXTENSION	= rt_point_ext_id
	}
}
