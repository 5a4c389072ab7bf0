/*
 * Defines the contract that each raster-format reader implements, and a public GeoImage facade
 * that holds one such reader. GeoImage.LoadFile must come first: it asks Helper.CreateGeoImageFile
 * for a reader matched to the file name, keeps it, and then has it load the file. Until a reader
 * exists, each query and rendering method on GeoImage returns null, 0 or false instead of calling
 * through. After that, each call is passed on with its arguments unchanged.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using MapSuiteGeoRasterPPC;

namespace MapSuiteGeoRaster
{
    /// <summary>
    /// GeoImage reaches a reader only through these members, so a new format needs an
    /// implementation of each one and a matching case in Helper.
    /// </summary>
    abstract class _GeoImage
    {
        abstract public Bitmap GetBitmap(int cx, int cy, int width, int height);
        abstract public Bitmap SaveBitmap(String filename, int cx, int cy, int width, int height);
        abstract public Bitmap GetScaledBitmap(int cx, int cy, int width, int height, int destWidth, int destHeight);
        abstract public Bitmap SaveScaledBitmap(String filename, int cx, int cy, int width, int height, int destWidth, int destHeight);

        /* ------ Access Functions ------ */
        abstract public Boolean LoadFile(String filename);
        abstract public Boolean SetPassword(String pwd);
        abstract public Boolean IsLocked();

        abstract public int GetWidth();
        abstract public int GetHeight();
        abstract public List<float> GetWorldFile();
        abstract public int GetMaxLevel();

        /* ------ Status Checking ------ */
        abstract public Boolean IsFileLoaded();
        abstract public Boolean HasWorldInfo();

        /* ------ Resolution Functions ------ */
        abstract public Boolean GetXResolution(double XResolution);
        abstract public Boolean GetYResolution(double YResolution);
        abstract public Boolean GetXU(double XU);
        abstract public Boolean GetYU(double YU);
        abstract public Boolean GetXRotate(double xRotate);
        abstract public Boolean GetYRotate(double yRotate);    
    }

    public class GeoImage
    {
        /// <summary>
        /// Null until LoadFile receives a reader from Helper; each later LoadFile call that gets a
        /// reader replaces the previous one.
        /// </summary>
        private _GeoImage m_Image;

        public GeoImage()
        {
            m_Image = null;
        }

        public Bitmap GetBitmap(int cx, int cy, int width, int height)
        {
            // Covers the state before any LoadFile call, so callers get null back rather than an
            // exception.
            if(null == m_Image)
            {
                return null;
            }

            return m_Image.GetBitmap(cx, cy, width, height);
        }

        public Bitmap SaveBitmap(String filename, int cx, int cy, int width, int height)
        {
            if(null == m_Image)
            {
                return null;
            }

            return m_Image.SaveBitmap(filename, cx, cy, width, height);
        }

        public Bitmap GetScaledBitmap(int cx, int cy, int width, int height, int destWidth, int destHeight)
        {
            if (null == m_Image)
            {
                return null;
            }
            return m_Image.GetScaledBitmap(cx, cy, width, height, destWidth, destHeight);
        }

        public Bitmap SaveScaledBitmap(String filename, int cx, int cy, int width, int height, int destWidth, int destHeight)
        {
            if (null == m_Image)
            {
                return null;
            }
            return m_Image.SaveScaledBitmap(filename, cx, cy, width, height, destWidth, destHeight);
        }

        public Boolean LoadFile(String filename)
        {
            // If Helper throws for an unsupported extension, the assignment never happens and any
            // earlier reader is kept. Otherwise the new reader is stored before it tries to load,
            // so a failed load leaves an unloaded reader in place.
            m_Image = Helper.CreateGeoImageFile(filename);
            
            if(null == m_Image)
            {
                return false;
            }

            return m_Image.LoadFile(filename);
        }

        public int GetWidth()
        {
            // A width of 0 also means "no reader", so a zero-width image cannot be told apart from
            // having nothing loaded.
            if(null == m_Image)
            {
                return 0;
            }
            return m_Image.GetWidth();
        }

        public int GetHeight()
        {
            if(null == m_Image)
            {
                return 0;
            }
            return m_Image.GetHeight();
        }

        public Boolean IsFileLoaded()
        {
            if(null == m_Image)
            {
                return false;
            }
            return m_Image.IsFileLoaded();
        }

        public List<float> GetWorldFile()
        {
            if(null == m_Image)
            {
                return null;
            }
            return m_Image.GetWorldFile();
        }
    }

}
