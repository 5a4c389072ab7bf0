/*
 * Opens file streams and tests whether files exist, first letting subscribers of two static events
 * supply the answer and falling back to the file system only when they don't. The events' add and
 * remove accessors run under a lock on the type and combine handlers into the two private delegate
 * fields.
 */
using System.IO;
using System.Runtime.CompilerServices;

namespace MapSuiteCommon
{
    public class FileIO
    {
        private static OverrideStreamHandler OverrideStream;
        private static OverrideFileExistsHandler OverrideExists;

        public static event OverrideStreamHandler OverrideNewFileStream
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                OverrideStream = OverrideStream + value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                OverrideStream = OverrideStream - value;
            }
        }

        public static event OverrideFileExistsHandler OverrideFileExists
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                OverrideExists = OverrideExists + value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                OverrideExists = OverrideExists - value;
            }
        }

        public static Stream OpenStream(string FileName, FileMode FileMode, FileAccess FileAccess)
        {
            Stream Stream = null;
            if (OverrideStream != null)
            {
                // Handlers receive Stream by ref, so any of them can set it; a null left behind
                // means no override.
                OverrideStream(FileName, FileMode, FileAccess, ref Stream);
            }

            if (Stream == null)
            {
                // The share mode follows the access: Read lets other openers only read, Write lets
                // them only write, and ReadWrite lets them do both. The buffer is 8192 bytes.
                FileShare Share = FileShare.ReadWrite;
                if (FileAccess == FileAccess.Read)
                {
                    Share = FileShare.Read;
                }
                else if (FileAccess == FileAccess.ReadWrite)
                {
                    Share = FileShare.ReadWrite;
                }
                else if (FileAccess == FileAccess.Write)
                {
                    Share = FileShare.Write;
                }
                Stream = new FileStream(FileName, FileMode, FileAccess, Share, 8192);
            }

            return Stream;
        }

        public static bool FileExists(string FileName)
        {
            bool Result = false;
            // With any handler subscribed, the file system is not checked. Result starts false, so
            // a handler that leaves it untouched reports the file as missing.
            if (OverrideExists != null)
            {
                OverrideExists(FileName, ref Result);
            }
            else
            {
                Result = System.IO.File.Exists(FileName);
            }
            return Result;
        }
    }
}
