using System.Drawing;
using System.IO;

namespace MapSuiteCommon
{
	/// <summary>
	/// Loads a bitmap from a file without keeping the file open: the image is copied into a
	/// bitmap of its own, so the file can be replaced while the bitmap is in use.
	/// </summary>
	public class ImageFast
	{
		public static Bitmap FastFromFile(string FileName)
		{
			using(Stream stream=FileIO.OpenStream(FileName,FileMode.Open,FileAccess.Read))
			using(Image image=Image.FromStream(stream,false,false))
			{
				return new Bitmap(image);
			}
		}
	}
}
