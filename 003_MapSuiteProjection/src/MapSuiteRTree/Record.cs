/*
 * Defines the on-disk records of an R-tree: an abstract Record holding a RECORD_HEADER and a uint
 * Data value, with point, rectangle and internal-node variants that serialize themselves through
 * BinaryReader and BinaryWriter. CreateByType picks the concrete class from a Gist_Ext_Id, and the
 * caller then fills it with Read. Leaf records write header, geometry, Data and a trailing
 * constant, and GetSize counts exactly those pieces, while Entry writes only header and rectangle.
 * The spatial tests and the bound getters let tree code treat points and rectangles alike, with
 * GetRectangle turning any record into a box.
 */
using System;
using System.IO;

namespace MapSuiteRTree
{
   public abstract class Record
   {
      /// <summary>
      /// Byte counts of the trailing constant and of Data in leaf records, each 4 to match the one
      /// uint that Write emits for each.
      /// </summary>
      internal const int ALIGNED = 4;
      internal const int DATA_LENGTH = 4;

      internal RECORD_HEADER m_RecHeader;

      internal RECORD_HEADER RecordHeader
      {
         get
         {
            return m_RecHeader;
         }
         set
         {
            m_RecHeader = value;
         }
      }

      internal uint m_Data;

      public uint Data
      {
         get
         {
            return m_Data;
         }
         set
         {
            m_Data = value;
         }
      }


      /// <summary>
      /// Returns the header's child field, the same value Entry exposes as Child.
      /// </summary>
      internal uint GetChild()
      {
          return m_RecHeader.child;
      }

      // Factory method
      public static Record CreateByType(Gist_Ext_Id extId)
      {
         Record rec = null;

         // NN_EXTENSION yields a PointRecord; every other id, including unrecognised ones, yields
         // a RectangleRecord.
         switch (extId)
         {
            case Gist_Ext_Id.NN_EXTENSION:
               rec = new PointRecord();
               break;
            default:
               rec = new RectangleRecord();
               break;
         }

         return rec;
      }

      /// <summary>
      /// Builds the box from the four bound getters, so a point at (3, 5) gives Lb (3, 5) and Rt
      /// (3, 5), a zero-size box.
      /// </summary>
      internal RECTANGLE_D GetRectangle()
      {
          RECTANGLE_D rect = new RECTANGLE_D();
          rect.Lb.X = GetMinX();
          rect.Lb.Y = GetMinY();
          rect.Rt.X = GetMaxX();
          rect.Rt.Y = GetMaxY();
          return rect;
      }

      /// <summary>
      /// The base version returns a new default POINT; only PointRecord returns a stored point.
      /// </summary>
      internal virtual POINT GetPoint() { return new POINT() ; }


      #region Abstract Methods
      /// <summary>
      /// Read the record from the file
      /// </summary>
      internal abstract bool Read(System.IO.BinaryReader r);

      /// <summary>
      /// Write the record to the file
      /// </summary>
      internal abstract bool Write(System.IO.BinaryWriter w);

      /// <summary>
      /// Is the current rectangle contained by the passed in rectangle
      /// </summary>
      internal abstract bool IsContained(RECTANGLE_D rect);

      /// <summary>
      /// Does the current rectangle contain the passed in rectangle
      /// </summary>
      internal abstract bool IsContains(RECTANGLE_D rect);

      /// <summary>
      /// Does the current rectangle overlap the passed in rectangle
      /// </summary>
      internal abstract bool IsOverlaps(RECTANGLE_D rect);

      /// <summary>
      /// Get the size of the record
      /// </summary>
      internal abstract int GetSize();

      internal abstract double GetMinX();
      internal abstract double GetMinY();
      internal abstract double GetMaxX();
      internal abstract double GetMaxY();
      internal abstract double GetArea();
      #endregion

   }

	public class PointRecord : Record
	{
      private POINT m_Point;

      public PointRecord()
      {
      }

      internal PointRecord(RECORD_HEADER rh, POINT pt, int idx)
      {
         m_RecHeader = rh;
         m_Point = pt;
         m_Data = (uint) idx;
      }

      public override string ToString()
      {
         // The header line ends with CRLF, but Point and Data are appended with no separator
         // between them.
         string str = String.Format("RECORD_HEADER: {0}", m_RecHeader.ToString()); str += "\r\n";
         str += String.Format("Point: {0}", m_Point.ToString());
         str += String.Format("Data: {0}", m_Data.ToString());

         return str;
      }

      internal POINT Point
      {
         get
         {
            return m_Point;
         }
         set
         {
            m_Point = value;
         }
      }

      internal override POINT GetPoint()
      {
          return m_Point;
      }


      #region Overrides
      internal override bool Read(System.IO.BinaryReader r)
      {
			bool bSuccess = true;

         // Fields are read in the order Write emits them: header, point, Data, then a four-byte
         // trailing value.
         try
         {
				// Read		
				m_RecHeader.Read(r);
				m_Point.Read(r);
				m_Data = r.ReadUInt32();
            // The trailing value is consumed so the next record starts at the right offset; its
            // value is not checked here, unlike in RectangleRecord.Read.
            r.ReadUInt32();
         }
         catch
         {
            // Any exception from the stream, such as reaching end of file, becomes a false result
            // instead of propagating.
            bSuccess = false;
         }
			return bSuccess;
      }

      internal override bool Write(System.IO.BinaryWriter w)
      {
			bool bSuccess = true;

         try
			{
				//Write
				m_RecHeader.Write(w);
				m_Point.Write(w);
				w.Write(m_Data);
            // This is the same constant that RectangleRecord.Read checks for, so both leaf kinds
            // end with one shared tail.
            uint pad = 0xf0f0f0f;
            w.Write(pad);
			}
			catch
			{
				bSuccess = false;
			}
			return bSuccess;
      }

      internal override bool IsContained(RECTANGLE_D rect)
      {
         // The passed rectangle is normalized before the test, and the point is tested as its
         // zero-size box from GetRectangle.
         rect.Normalize();
         RECTANGLE_D rt = GetRectangle();
         bool bRet = rt.IsContained(rect);

         return bRet;
      }

      internal override bool IsContains(RECTANGLE_D rect)
      {
          // A point has no extent, so it is reported as never containing a rectangle.
          return false;
      }

      internal override bool IsOverlaps(RECTANGLE_D rect)
      {
          // For a point, overlapping a rectangle is treated as lying inside it, so this defers to
          // IsContained.
          bool bRet = IsContained(rect);
          return bRet;
      }

      internal override int GetSize()
      {
         // Header plus point plus 4 bytes of Data plus 4 bytes of trailing value, which is 8 bytes
         // beyond header and point and matches Write.
         int iSize = RECORD_HEADER.GetSize() + POINT.GetSize() + DATA_LENGTH + ALIGNED;
         return iSize;
      }

      internal override double GetMinX()
      {
          return m_Point.X;
      }
      internal override double GetMaxX()
      {
          return m_Point.X;
      }
      internal override double GetMinY()
      {
          return m_Point.Y;
      }
      internal override double GetMaxY()
      {
          return m_Point.Y;
      }

      internal override double GetArea()
      {
          return 0.0;
      }
      #endregion
	}

   internal class RectangleRecord : Record
   {
      protected RECTANGLE_D m_Rect;

      public RectangleRecord()
      {
      }

      public RectangleRecord(RECORD_HEADER rh, RECTANGLE_D rt, int idx)
      {
         m_RecHeader = rh;
         m_Rect = rt;
         m_Data = (uint)idx;
      }

      public RECTANGLE_D Rectangle_D
      {
         get
         {
            return m_Rect;
         }
         set
         {
            m_Rect = value;
         }
      }

      #region Overrides
      internal override bool Read(System.IO.BinaryReader r)
      {
         bool bSuccess = true;

         try
         {
            // Read		
            bSuccess = m_RecHeader.Read(r);
            // If the header read returns false, the rectangle read is skipped and the false result
            // is kept, though Data and the trailing value are still read.
            bSuccess = bSuccess ? m_Rect.Read(r) : bSuccess;
            m_Data = r.ReadUInt32();
            uint pad = r.ReadUInt32();

            // A mismatch throws, and the catch below turns that into false, so a misaligned stream
            // is reported as a failed read.
            if (pad != 0xf0f0f0f)
            {
                throw new System.Exception("Read and write not equal!");
            }

         }
         catch
         {
            bSuccess = false;
         }
         return bSuccess;
      }

      internal override bool Write(System.IO.BinaryWriter w)
      {
         bool bSuccess = true;

         try
         {
            //Write
            bSuccess = m_RecHeader.Write(w);
            // This uses the same short-circuit as Read: a false header write skips the rectangle,
            // but Data and the constant are still written.
            bSuccess = bSuccess ? m_Rect.Write(w) : bSuccess;
            w.Write(m_Data);
            uint pad = 0xf0f0f0f;
            w.Write(pad);
         }
         catch
         {
            bSuccess = false;
         }
         return bSuccess;
      }

      internal override bool IsContained(RECTANGLE_D rect)
      {
         return m_Rect.IsContained(rect);
      }

      internal override bool IsContains(RECTANGLE_D rect)
      {
         return m_Rect.IsContains(rect);
      }

      internal override bool IsOverlaps(RECTANGLE_D rect)
      {
         return m_Rect.IsOverlaps(rect);
      }

      internal override int GetSize()
      {
         int iSize = RECORD_HEADER.GetSize() + RECTANGLE_D.GetSize() + DATA_LENGTH + ALIGNED;
         return iSize;
      }

      internal override double GetMinX()
      {
          // Lb supplies the minimum corner and Rt the maximum, returned as stored with no
          // reordering.
          double minX = m_Rect.Lb.X;
          return minX;
      }
      internal override double GetMinY()
      {
          double minY = m_Rect.Lb.Y;
          return minY;
      }
      internal override double GetMaxX()
      {
          double maxX = m_Rect.Rt.X;
          return maxX;
      }
      internal override double GetMaxY()
      {
          double maxY = m_Rect.Rt.Y;
          return maxY;
      }

      internal override double GetArea()
      {
          return m_Rect.GetArea();
      }

      public override string ToString()
      {
         string str = String.Format("RECORD_HEADER: {0}", m_RecHeader.ToString()); str += "\r\n";
         str += String.Format("RECTANGLE_D: {0}", m_Rect.ToString()); str += "\r\n";
         str += String.Format("Data: {0}", m_Data.ToString());

         return str;
      }
      #endregion
   }

   // Entries are used to make up internal nodes
   internal class Entry : RectangleRecord
   {
      public Entry()
      {
      }

      public override string ToString()
      {
         string str = String.Format("RECORD_HEADER: {0} RECTANGLE_D: {1}",
            m_RecHeader.ToString(),
            m_Rect.ToString());
         return str;
      }

      internal override int GetSize()
      {
         // Entries carry no Data or trailing value, so their size is just header plus rectangle,
         // which matches Entry.Write.
         int iSize = RECORD_HEADER.GetSize() + RECTANGLE_D.GetSize();
         return iSize;
      }

      internal Entry(RECORD_HEADER rh, RECTANGLE_D rt)
      {
         m_RecHeader = rh;
         m_Rect = rt;
      }

      public uint Child
      {
         get
         {
            return m_RecHeader.child;
         }
      }

      internal override bool Read(BinaryReader r)
      {
         // There is no try/catch here, so stream exceptions reach the caller instead of becoming
         // false as they do for leaf records.
         bool bSuccess = m_RecHeader.Read(r);
         bSuccess = bSuccess ? m_Rect.Read(r) : bSuccess;
         return bSuccess;
      }

      internal override bool Write(BinaryWriter w)
      {
          bool bSuccess = m_RecHeader.Write(w);
          bSuccess = bSuccess ? m_Rect.Write(w) : bSuccess;
          return bSuccess; ;
      }
   }
}
