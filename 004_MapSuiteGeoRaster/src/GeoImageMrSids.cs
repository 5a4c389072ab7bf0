/*
 * Adapts a MapSuiteMrSidsPPC decoder to the _GeoImage contract so that GeoImage can drive MrSID
 * images through it. File loading, size queries, load status and scaled rendering are forwarded to
 * the single decoder each instance owns. GetScaledBitmap converts the caller's center-based region
 * into the top-left corner that the decoder is given.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using MapSuiteGeoRasterPPC;

namespace MapSuiteGeoRaster
{
    class GeoImageMrSids : _GeoImage
    {
        /// <summary>
        /// Created in the constructor and never reassigned, so every forwarding member can call it
        /// without a null check.
        /// </summary>
        private MapSuiteMrSidsPPC mSidsPPC;

        public GeoImageMrSids()
        {
            mSidsPPC = new MapSuiteMrSidsPPC();
        }

        override public Bitmap GetBitmap(int cx, int cy, int width, int height)
        {
            return null;
        }

        override public Bitmap SaveBitmap(String filename, int cx, int cy, int width, int height)
        {
            return null;
        }

        /// <summary>
        /// The region is given by its center (cx, cy) and its size in source pixels; destWidth and
        /// destHeight are passed on to the decoder unchanged.
        /// </summary>
        override public Bitmap GetScaledBitmap(int cx, int cy, int width, int height, int destWidth, int destHeight)
        {
            // Integer division moves the center back to the top-left corner. For example, cx = 500
            // and width = 201 give 201 / 2 = 100, so x = 400.
            int x = cx - (width / 2);
            int y = cy - (height / 2);

            return mSidsPPC.GetScaledBitmap(x, y, width, height, destWidth, destHeight);
        }

        override public Bitmap SaveScaledBitmap(String filename, int cx, int cy, int width, int height, int destWidth, int destHeight)
        {
            return null;
        }

        override public Boolean LoadFile(String filename)
        {
            // The decoder's result is returned as is, and GeoImage.LoadFile hands it on to its own
            // caller.
            return mSidsPPC.LoadFile(filename);
        }

        override public Boolean SetPassword(String pwd)
        {
            return false;
        }

        override public Boolean IsLocked()
        {
            return false;
        }

        override public int GetWidth()
        {
            return mSidsPPC.GetWidth();
        }

        override public int GetHeight()
        {
            return mSidsPPC.GetHeight();
        }

        override public List<float> GetWorldFile()
        {
            return null;
        }

        override public int GetMaxLevel()
        {
            return 0;
        }

        override public Boolean IsFileLoaded()
        {
            return mSidsPPC.IsFileLoaded();
        }

        override public Boolean HasWorldInfo()
        {
            return false;
        }

        override public Boolean GetXResolution(double XResolution)
        {
            return false;
        }

        override public Boolean GetYResolution(double YResolution)
        {
            return false;
        }

        override public Boolean GetXU(double XU)
        {
            return false;
        }

        override public Boolean GetYU(double YU)
        {
            return false;
        }

        override public Boolean GetXRotate(double xRotate)
        {
            return false;
        }

        override public Boolean GetYRotate(double yRotate)
        {
            return false;
        }
    }
}
