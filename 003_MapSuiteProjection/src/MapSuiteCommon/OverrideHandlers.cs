using System.IO;

namespace MapSuiteCommon
{
	/// <summary>
	/// Hooks that FileIO.OpenStream calls before opening a file: a handler that sets Stream
	/// supplies the stream to use instead of a FileStream.
	/// </summary>
	public delegate void OverrideStreamHandler(string FileName,FileMode FileMode,FileAccess FileAccess,ref Stream Stream);

	/// <summary>
	/// Hooks that FileIO.FileExists asks instead of File.Exists.
	/// </summary>
	public delegate void OverrideFileExistsHandler(string FileName,ref bool Result);
}
