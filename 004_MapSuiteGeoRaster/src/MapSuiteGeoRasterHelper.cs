/*
 * Picks the reader class for a raster file from its extension, compared after lowering the name so
 * case does not matter. Only .sid files produce a reader. TIFF and ECW/JPEG 2000 extensions throw
 * while the type is being detected, and any other extension becomes enum_OTHER_TYPE, which
 * CreateGeoImageFile rejects with an exception.
 */
using System;

namespace MapSuiteGeoRaster
{
    enum FILETYPE
    {
        enum_MRSID,
        enum_TIFF,
        enum_ECW_JPEG2000,
        enum_OTHER_TYPE
    }

    static class Helper
    {
        static public _GeoImage CreateGeoImageFile(String filename)
        {
            FILETYPE ImageType = GetFileTypeByFilename(filename);

            _GeoImage pGeoImage = null;

            switch(ImageType)
            {
                case FILETYPE.enum_MRSID:
                    {
                        pGeoImage = new GeoImageMrSids();
                        break;
                    }
                case FILETYPE.enum_TIFF:
                    throw new Exception("There are no this type!");
                case FILETYPE.enum_ECW_JPEG2000:
                    throw new Exception("There are no this type!");
                case FILETYPE.enum_OTHER_TYPE:
                    throw new Exception("There are no this type!");
                default:
                    pGeoImage = null;
                    break;
            }

            return pGeoImage;
        }

        static private FILETYPE GetFileTypeByFilename(String filename)
        {
            // Stays enum_OTHER_TYPE for names such as "a.png" or names with no extension, since no
            // branch below changes it.
            FILETYPE type = FILETYPE.enum_OTHER_TYPE;

            // A null filename throws here; lowering first lets "MAP.SID" match ".sid".
            String s = filename.ToLower();

            if(s.EndsWith(".sid"))
            {
                type = FILETYPE.enum_MRSID;
            }
            else if(s.EndsWith(".tif") || s.EndsWith(".tiff"))
            {
                throw new Exception("There are no this type now");
            }
            else if(s.EndsWith(".ecw") || s.EndsWith(".jp2") || s.EndsWith(".j2k"))
            {
                throw new Exception("There are no this type now");
            }

            return type;
        }
    }
}
