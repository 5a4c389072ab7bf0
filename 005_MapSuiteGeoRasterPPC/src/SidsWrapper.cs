/*
 * Declares the native entry points of the MrSID reader library; every call except creation takes
 * the pointer from SidsReaderCreate, which MapSuiteMrSidsPPC holds, loads a file into, queries and
 * finally passes to SidsReaderDestroy.
 */
using System;
using System.Runtime.InteropServices;

namespace MapSuiteGeoRasterPPC
{
    class SidsWrapper
    {
        [DllImport("SidsWrapper.dll")]
        public static extern IntPtr SidsReaderCreate();

        [DllImport("SidsWrapper.dll")]
        public static extern void SidsReaderDestroy(IntPtr pSidsWrapper);

        [DllImport("SidsWrapper.dll")]
        public static extern bool LoadFile(IntPtr pSidsWrapper, string fileName);

        /// <summary>
        /// The caller owns the returned bitmap handle and frees it with DeleteObject; zero means no
        /// image.
        /// </summary>
        [DllImport("SidsWrapper.dll")]
        public static extern IntPtr GetBitmap(IntPtr pSidsWrapper, int x, int y, int width, int height, int level);

        [DllImport("SidsWrapper.dll")]
        public static extern int GetWidth(IntPtr pSidsWrapper);

        [DllImport("SidsWrapper.dll")]
        public static extern int GetHeight(IntPtr pSidsWrapper);

        [DllImport("SidsWrapper.dll")]
        public static extern bool IsFileLoaded(IntPtr pSidsWrapper);

        [DllImport("coredll.dll")]
        internal static extern IntPtr GetModuleHandle(string lpModuleName);

        public static IntPtr GetHInstance()
        {
            // A null module name gives the handle of the calling process's executable.
            return GetModuleHandle(null);
        }
    }
}
