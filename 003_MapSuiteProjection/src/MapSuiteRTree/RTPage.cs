/*
 * Reads, edits and writes fixed-size pages of an R-tree file through an in-memory page buffer.
 * Each page is loaded whole into a byte array and read and written with a BinaryReader and
 * BinaryWriter over that array. Changes only reach the file when Flush writes the buffer back at
 * PageNo times PageSize. Data pages use a slotted layout: a page header, then a data area that
 * begins with the recordset header, and a slot directory that grows backward from the page end.
 * LeafPage stores records made for the page's extension id, and ChildPage stores Entry records.
 */
using System;
using System.IO;
namespace MapSuiteRTree
{
    public abstract class RTPage
    {
        /// <summary>
        /// Byte sizes of the slotted layout; the data area starts SIZE_OF_PAGEHEADER bytes into the
        /// page, and slot offsets are relative to that point.
        /// </summary>
        internal readonly int SIZE_OF_PAGEHEADER = 16;
        internal readonly int SIZE_OF_RECORDSETHEADER = 8;
        /// <summary>
        /// Each slot holds an offset and a length, both written as UInt16.
        /// </summary>
        internal readonly int SIZE_OF_SLOT = 4;//int
        /// <summary>
        /// Two slots at the end of the page are reserved: the last 4 bytes hold an all-zero slot,
        /// and the 4 before them hold slot 0, which describes the recordset header.
        /// </summary>
        internal const int COUNT_SLOT_ALLIGNED = 2;
        internal const string ERR_OUTOFRANGE = "Index out of range";
        protected MemoryStream m_MemoryStream;
        protected byte[] m_BufferArr;
        protected Stream m_FileStream;
        protected RTreeFile m_RTFile;
        protected uint m_PageNo;
        protected Gist_Ext_Id m_ExtId;
        protected BinaryReader m_Reader;
        protected BinaryWriter m_Writer;
        protected bool m_bIsDirty;
        public int m_PageSize;
        #region statistics
        public static int nFlushCount;
        public static int nLoadCount;
        #endregion
        public RTPage(RTreeFile rtFile, Gist_Ext_Id extId)
        {
            m_RTFile = rtFile;
            m_FileStream = rtFile.GetFileStream();
            m_PageNo = 0;
            m_ExtId = extId;
        }
        public RTPage(RTreeFile rtFile, uint pageNo, Gist_Ext_Id extId)
        {
            m_RTFile = rtFile;
            m_ExtId = extId;
            m_FileStream = rtFile.GetFileStream();
            m_PageNo = pageNo;
            // The buffer, reader and writer exist only after Load, so pages built with the
            // constructors that skip it have no buffer until InitForEmptyPage or Load runs.
            Load();
        }
        public RTPage(RTreeFile rtFile, uint pageNo)
        {
            m_RTFile = rtFile;
            m_FileStream = rtFile.GetFileStream();
            m_PageNo = pageNo;
            Load();
        }
        public RTPage(RTreeFile rtFile)
        {
            m_RTFile = rtFile;
            m_FileStream = rtFile.GetFileStream();
            m_PageNo = 0;
        }
        /// <summary>
        /// Replaces the page buffer with PageSize bytes read at byte position PageNo * PageSize.
        /// When IsLoadOnTheFly is set, it reads from the file's MemoryStreamFromFile copy instead
        /// of the file stream. The offset is cast to long before multiplying so large page numbers
        /// do not overflow int.
        /// </summary>
        internal void Load()
        {
            m_PageSize = m_RTFile.PageSize;
            m_BufferArr = new byte[m_PageSize];
            m_MemoryStream = new MemoryStream(m_BufferArr, true);
            if (!m_RTFile.IsLoadOnTheFly)
            {
                m_FileStream.Seek((long)m_PageNo * m_PageSize, SeekOrigin.Begin);
                m_FileStream.Read(m_BufferArr, 0, m_PageSize);
            }
            else
            {
                m_RTFile.MemoryStreamFromFile.Seek((long)m_PageNo * m_PageSize, SeekOrigin.Begin);
                m_RTFile.MemoryStreamFromFile.Read(m_BufferArr, 0, m_PageSize);
            }

            m_Reader = new BinaryReader(m_MemoryStream);
            m_Writer = new BinaryWriter(m_MemoryStream);
        }

        public abstract string Dump();

        public uint PageNo
        {
            get
            {
                return this.m_PageNo;
            }
            set
            {
                this.m_PageNo = value;
            }
        }
        public void SetModified()
        {
            m_bIsDirty = true;
        }
        public Stream GetFileStream()
        {
            return this.m_FileStream;
        }
        public Gist_Ext_Id GetFileType()
        {
            return this.m_ExtId;
        }

        /// <summary>
        /// Returns false without writing when there is no stream or the page is not dirty.
        /// Otherwise it writes the whole buffer over this page's slot in the file stream and
        /// flushes that stream. The dirty flag is left set.
        /// </summary>
        public virtual bool Flush()
        {
            bool bResult = false;
            if (m_FileStream == null)
            {
                return bResult;
            }
            if (!this.m_bIsDirty)
            {
                return bResult;
            }
            Stream stream = this.GetFileStream();
            stream.Seek(m_PageNo * m_PageSize, SeekOrigin.Begin);
            stream.Write(m_BufferArr, 0, m_PageSize);
            stream.Flush();
            bResult = true;
            return bResult;
        }

        public RTreeFile GetRTreeFile()
        {
            return m_RTFile;
        }
    }

    internal class HeaderPage : RTPage
    {
        private FILE_HEADER m_FileHeader;

        public FILE_HEADER FileHeader
        {
            get
            {
                return this.m_FileHeader;
            }
            set
            {
                this.m_FileHeader = value;
            }
        }
        public HeaderPage(RTreeFile rtFile)
            : base(rtFile)
        {
        }
        public HeaderPage(RTreeFile rtFile, uint pageNo, Gist_Ext_Id extId)
            : base(rtFile, pageNo, extId)
        {
        }
        /// <summary>
        /// Reads the file header straight from byte 0 of the file stream, not from the page buffer,
        /// and points m_Reader at the file stream.
        /// </summary>
        public bool Read()
        {
            bool bResult = true;
            Stream stream = this.GetFileStream();
            stream.Seek(0, SeekOrigin.Begin);
            m_Reader = new BinaryReader(stream);
            bResult = m_FileHeader.Read(m_Reader);
            return bResult;
        }
        /// <summary>
        /// Serializes the header into the start of the page buffer and then flushes that buffer to
        /// page m_PageNo. It needs m_Writer, which only Load creates, so the page must be built
        /// with the page-number constructor.
        /// </summary>
        public bool Write()
        {
            bool bResult = true;
            Stream stream = this.GetFileStream();
            stream.Seek(0, SeekOrigin.Begin);
            this.m_Writer.BaseStream.Seek(0, SeekOrigin.Begin);
            bResult = this.m_FileHeader.Write(this.m_Writer);
            this.m_bIsDirty = true;
            this.Flush();
            return bResult;
        }
        public override string Dump()
        {
            string strDump = m_FileHeader.ToString();
            return strDump;
        }
    }
    internal class DataPage : RTPage
    {
        /// <summary>
        /// Slot 0 holds the recordset header, so record index i is stored in slot i +
        /// RECSETHEADER_CORRECTION.
        /// </summary>
        protected const int RECSETHEADER_CORRECTION = 1;
        protected const string ERR_PAGEHEADER = "Page header can't be read";
        protected PAGE_HEADER m_PageHeader;
        protected RECORDSET_HEADER m_RecSetHeader;
        /// <summary>
        /// Index of the next record returned by GetNextRecord.
        /// </summary>
        protected int m_Cursor;

        internal virtual bool InsertRecord(Record rec)
        {
            return false;
        }

        internal virtual void DeleteRecord(int idx)
        {
        }
        /// <summary>
        /// Refuses page 0, because HeaderPage reads the file header from byte 0 and a data page
        /// written there would overwrite it.
        /// </summary>
        public override bool Flush()
        {
            bool bResult = false;
            if (this.m_PageNo == 0)
            {
                throw new Exception("DataPage's pageNo can't be zero!");
            }
            bResult = base.Flush();
            return bResult;
        }
        public DataPage(RTreeFile rtFile, uint pageNo, Gist_Ext_Id extId)
            : base(rtFile, pageNo, extId)
        {
            this.m_Cursor = 0;
            ReadPageHeader();
            ReadRecordSetHeader();
        }

        public DataPage(RTreeFile rtFile, Gist_Ext_Id extId)
            : base(rtFile, extId)
        {
            this.m_Cursor = 0;
            InitForEmptyPage();
        }
        public PAGE_HEADER PageHeader
        {
            get
            {
                return this.m_PageHeader;
            }
            set
            {
                this.m_PageHeader = value;
            }
        }
        internal UInt16 GetLevel()
        {
            return m_RecSetHeader.level;
        }
        /// <summary>
        /// Writes the level into the buffer at once and marks the page dirty.
        /// </summary>
        internal void SetLevel(UInt16 level)
        {
            m_RecSetHeader.level = level;
            WriteRecordSetHeader();
        }
        /// <summary>
        /// Updates both the header's page id and m_PageNo, so a later Flush writes to the new
        /// position.
        /// </summary>
        internal void SetPageNo(UInt32 pageNo)
        {
            m_PageHeader.pId = pageNo;
            m_PageNo = pageNo;
            WritePageHeader();
        }
        internal RECORDSET_HEADER RecordSetHeader
        {
            get
            {
                return this.m_RecSetHeader;
            }
            set
            {
                this.m_RecSetHeader = value;
            }
        }
        /// <summary>
        /// Builds a blank buffer holding the page header, the recordset header at data offset 0 and
        /// the two reserved end slots. With a 4096-byte page, space = 4096 - 16 - 8 - 8 = 4064 free
        /// bytes. nslots starts at 1 because the recordset header takes slot 0.
        /// </summary>
        internal void InitForEmptyPage()
        {
            m_PageSize = m_RTFile.PageSize;
            m_BufferArr = new byte[m_PageSize];
            m_MemoryStream = new MemoryStream(m_BufferArr, true);
            m_Reader = new BinaryReader(m_MemoryStream);
            m_Writer = new BinaryWriter(m_MemoryStream);
            int slotsize = SIZE_OF_SLOT;
            m_PageHeader.pId = m_PageNo;
            m_RecSetHeader.root = 1;
            m_RecSetHeader.level = 1;
            m_PageHeader.nslots = 1;
            UInt16 end = (UInt16)SIZE_OF_RECORDSETHEADER;
            m_PageHeader.end = end;
            m_PageHeader.space = (UInt16)(m_PageSize - SIZE_OF_PAGEHEADER - m_PageHeader.end - slotsize * COUNT_SLOT_ALLIGNED);
            m_PageHeader.fill1 = 0x0F0F0F0F;
            m_Writer.BaseStream.Seek(0, SeekOrigin.Begin);
            m_PageHeader.Write(m_Writer);
            m_RecSetHeader.Write(m_Writer);
            m_Writer.BaseStream.Seek(-slotsize, SeekOrigin.End);
            SLOT_T slot;
            slot.offset = 0;
            slot.length = 0;
            slot.Write(m_Writer);
            // add the recordset header
            m_Writer.BaseStream.Seek(-(slotsize * COUNT_SLOT_ALLIGNED), SeekOrigin.End);
            slot.offset = 0;
            slot.length = (UInt16)SIZE_OF_RECORDSETHEADER;
            slot.Write(m_Writer);
            m_bIsDirty = true;
        }
        /// <summary>
        /// nslots counts the recordset header slot, so a new page with nslots 1 has 0 records.
        /// </summary>
        public int GetRecordCount()
        {
            int nCount = m_PageHeader.nslots - 1;
            return nCount;
        }
        public bool ReadPageHeader()
        {
            m_Reader.BaseStream.Seek(0, SeekOrigin.Begin);
            bool bResult = m_PageHeader.Read(m_Reader);
            return bResult;
        }
        public bool WritePageHeader()
        {
            m_Writer.BaseStream.Seek(0, SeekOrigin.Begin);
            bool bResult = m_PageHeader.Write(m_Writer);
            this.m_bIsDirty = true;
            return bResult;
        }
        public bool ReadRecordSetHeader()
        {
            m_Reader.BaseStream.Seek(SIZE_OF_PAGEHEADER, SeekOrigin.Begin);
            bool bResult = m_RecSetHeader.Read(m_Reader);
            return bResult;
        }

        public bool WriteRecordSetHeader()
        {
            m_Writer.BaseStream.Seek(SIZE_OF_PAGEHEADER, SeekOrigin.Begin);
            bool bResult = m_RecSetHeader.Write(m_Writer);
            this.m_bIsDirty = true;
            return bResult;
        }
        public virtual Record GetFirstRecord()
        {
            return null;
        }
        public virtual Record GetNextRecord()
        {
            return null;
        }
        /// <summary>
        /// Returns true when the page has no records or the cursor has passed the last record.
        /// </summary>
        public bool IsEof()
        {
            int numOfRecords = GetRecordCount();
            if (numOfRecords == 0)
            {
                return true;
            }
            if (this.m_Cursor == numOfRecords)
            {
                return true;
            }
            return false;
        }
        public virtual Record GetRecord(int idx)
        {
            return null;
        }
        internal virtual int GetMaxRecordCount()
        {
            return 0;
        }
        public override string Dump()
        {
            string strDump = "";
            return strDump;
        }
        public virtual RECTANGLE_D GetMBB()
        {
            RECTANGLE_D mbb = new RECTANGLE_D(0, 0, 0, 0);
            return mbb;
        }
        /// <summary>
        /// Returns the page number just past the end of the file. For example, a file length of
        /// 8192 with 4096-byte pages gives 2.
        /// </summary>
        public uint GetFreePageNo()
        {
            UInt32 freePageNo = (UInt32)(m_FileStream.Length / m_PageSize);
            return freePageNo;
        }

        internal virtual bool UpdateEntry(Entry ent, int idx)
        {
            return false;
        }
    }

    internal class LeafPage : DataPage
    {
        private const int ALIGNED_LENGTH = 4;
        public LeafPage(RTreeFile rtFile, uint pageNo, Gist_Ext_Id extId)
            : base(rtFile, pageNo, extId)
        {
        }

        public LeafPage(RTreeFile rtFile, Gist_Ext_Id extId)
            : base(rtFile, extId)
        {
            InitForEmptyPage();
        }

        internal virtual Record CreateRecordObj()
        {
            Record rec = Record.CreateByType(m_ExtId);
            return rec;
        }
        /// <summary>
        /// Returns null for an index outside 0..count-1. Record i uses slot i+1, which lies (i+3)*4
        /// bytes before the page end, so record 0 is read from the slot 12 bytes before the end.
        /// The slot's offset plus the 16-byte page header gives the record's position in the
        /// buffer.
        /// </summary>
        public override Record GetRecord(int idx)
        {
            int count = GetRecordCount();
            Record rec = CreateRecordObj();
            if (idx < 0)
            {
                return null;
            }
            if (idx >= count)
            {
                return null;
            }
            idx++;
            SLOT_T slotObj = new SLOT_T();
            int offset = (-(idx + COUNT_SLOT_ALLIGNED)) * SIZE_OF_SLOT;
            m_Reader.BaseStream.Seek(offset, SeekOrigin.End);
            slotObj.Read(m_Reader);
            int pos = slotObj.offset + SIZE_OF_PAGEHEADER;
            m_Reader.BaseStream.Seek(pos, SeekOrigin.Begin);
            rec.Read(m_Reader);
            return rec;
        }

        /// <summary>
        /// Resets the cursor, returns record 0 (null on an empty page) and moves the cursor to 1.
        /// </summary>
        public override Record GetFirstRecord()
        {
            this.m_Cursor = 0;
            Record rec = this.GetRecord(this.m_Cursor);
            this.m_Cursor++;
            return rec;
        }
        public override Record GetNextRecord()
        {
            Record rec = null;
            if (!IsEof())
            {
                rec = GetRecord(m_Cursor);
                m_Cursor++;
            }
            return rec;
        }
        /// <summary>
        /// Requires more free space than the record plus one slot. Otherwise it first runs Compress
        /// to reclaim the bytes of deleted records, then inserts anyway.
        /// </summary>
        internal override bool InsertRecord(Record rec)
        {
            bool bResult = false;
            int recSize = rec.GetSize() + SIZE_OF_SLOT;
            if (m_PageHeader.space > recSize)
            {
                bResult = SimpleInsertRecord(rec);
            }
            else
            {
                bResult = Compress();
                if (!bResult)
                {
                    return bResult;
                }
                bResult = SimpleInsertRecord(rec);
            }
            return bResult;
        }

        /// <summary>
        /// Copies every live record out of the page, resets the header to the empty-page state and
        /// reinserts the records in order. This drops the data bytes that DeleteRecord leaves
        /// behind. It stops and returns false at the first insert that fails.
        /// </summary>
        private bool Compress()
        {
            bool bResult = true;
            int nCount = GetRecordCount();
            Record[] arrRecs = new Record[nCount];
            for (int i = 0; i < nCount; i++)
            {
                arrRecs[i] = GetRecord(i);
            }
            m_PageHeader.nslots = 1;
            m_PageHeader.end = (UInt16)SIZE_OF_RECORDSETHEADER;
            m_PageHeader.space = (UInt16)(m_PageSize - SIZE_OF_PAGEHEADER - m_PageHeader.end - SIZE_OF_SLOT * COUNT_SLOT_ALLIGNED);
            WritePageHeader();
            for (int i = 0; i < arrRecs.Length; i++)
            {
                bResult = SimpleInsertRecord(arrRecs[i]);
                if (!bResult)
                {
                    return bResult;
                }
            }
            return bResult;
        }
        /// <summary>
        /// Appends the record at the current data end without checking space. It then updates
        /// nslots, end and space, rewrites the page header and writes the new slot. After the
        /// increment, the new slot sits 4*(nslots+1) bytes before the page end. For example, the
        /// first record makes nslots 2 and writes its slot 12 bytes from the end, which matches
        /// what GetRecord(0) reads.
        /// </summary>
        internal bool SimpleInsertRecord(Record rec)
        {
            bool bResult = true;
            m_Writer.BaseStream.Seek(SIZE_OF_PAGEHEADER + m_PageHeader.end, SeekOrigin.Begin);
            SLOT_T slotObj;
            int recSize = rec.GetSize();
            slotObj.length = (UInt16)recSize;
            slotObj.offset = m_PageHeader.end;
            m_PageHeader.nslots++;
            m_PageHeader.end += (UInt16)recSize;
            m_PageHeader.space -= (UInt16)(recSize + SIZE_OF_SLOT);
            m_Writer.BaseStream.Seek(0, SeekOrigin.Begin);
            m_PageHeader.Write(m_Writer);
            int left = SIZE_OF_SLOT * (m_PageHeader.nslots + 1);
            m_Writer.BaseStream.Seek(-left, SeekOrigin.End);
            bResult = slotObj.Write(m_Writer);
            int offset = slotObj.offset + SIZE_OF_PAGEHEADER;
            m_Writer.BaseStream.Seek(offset, SeekOrigin.Begin);
            rec.Write(m_Writer);
            m_bIsDirty = true;
            return bResult;
        }
        /// <summary>
        /// Removes a record by shifting each later slot one position toward the page end, which
        /// keeps record indexes dense. With count 3 and index 0, the slots of records 1 and 2 move
        /// into positions 0 and 1. Only the slot's 4 bytes are returned to space; the record's data
        /// stays in place until Compress.
        /// </summary>
        internal override void DeleteRecord(int idx)
        {
            int count = GetRecordCount();
            if (idx < 0 || idx > count)
            {
                throw new Exception(ERR_OUTOFRANGE);
            }
            idx++;
            SLOT_T slotObj = new SLOT_T(), slotObjReal = new SLOT_T();
            int offset = (idx + COUNT_SLOT_ALLIGNED) * SIZE_OF_SLOT;
            for (int i = idx; i < count; i++)
            {
                int nextOffset = offset + SIZE_OF_SLOT;
                m_Reader.BaseStream.Seek(-nextOffset, SeekOrigin.End);
                slotObj.Read(m_Reader);
                slotObjReal.length = slotObj.length;
                slotObjReal.offset = slotObj.offset;
                m_Writer.BaseStream.Seek(-offset, SeekOrigin.End);
                slotObjReal.Write(m_Writer);
                offset = nextOffset;
            }
            m_PageHeader.nslots--;
            m_PageHeader.space += (UInt16)SIZE_OF_SLOT;
            WritePageHeader();
            m_bIsDirty = true;
        }
        /// <summary>
        /// Computes how many records of this page's type fit in an empty page. For example, a
        /// 4096-byte page and 36-byte records give (4096-16-8-8)/(36+4) = 101.
        /// </summary>
        internal override int GetMaxRecordCount()
        {
            Record rec = CreateRecordObj();
            int nMaxCount = (m_PageSize - SIZE_OF_PAGEHEADER - SIZE_OF_RECORDSETHEADER - SIZE_OF_SLOT * COUNT_SLOT_ALLIGNED) / (rec.GetSize() + SIZE_OF_SLOT);
            return nMaxCount;
        }
        /// <summary>
        /// Unions the rectangles of all records. An empty page returns a default-constructed
        /// RECTANGLE_D.
        /// </summary>
        public override RECTANGLE_D GetMBB()
        {
            RECTANGLE_D mbb = new RECTANGLE_D();
            int nCount = GetRecordCount();
            Record rec = CreateRecordObj();
            if (nCount > 0)
            {
                rec = GetRecord(0);
                mbb = rec.GetRectangle();
                for (int i = 1; i < nCount; i++)
                {
                    rec = GetRecord(i);
                    mbb = mbb.GetUnionMbb(rec.GetRectangle());
                }
            }

            return mbb;
        }
        /// <summary>
        /// Rereads both headers from the buffer first, so the dump shows what is stored in the
        /// page, not in-memory header edits that were never written.
        /// </summary>
        public override string Dump()
        {
            string strDump = "";
            ReadPageHeader();
            ReadRecordSetHeader();
            int nCount = GetRecordCount();
            Record rec = CreateRecordObj();
            strDump += m_PageHeader.ToString();
            strDump += "\r\n";
            strDump += m_RecSetHeader.ToString();
            strDump += "\r\n";

            for (int i = 0; i < nCount; i++)
            {
                strDump += "[" + i + "]";
                rec = GetRecord(i);
                strDump += rec.ToString();
                strDump += "\r\n";
            }
            return strDump;
        }
    }

    internal class ChildPage : LeafPage
    {
        public ChildPage(RTreeFile rtFile, uint pageNo, Gist_Ext_Id extId)
            : base(rtFile, pageNo, extId)
        {
        }

        public ChildPage(RTreeFile rtFile, Gist_Ext_Id extId)
            : base(rtFile, extId)
        {
            InitForEmptyPage();
        }

        /// <summary>
        /// Records on these pages are always Entry objects, whatever the extension id is.
        /// </summary>
        internal override Record CreateRecordObj()
        {
            Record en = new Entry();
            return en;
        }
        internal override int GetMaxRecordCount()
        {
            Entry entry = new Entry();
            int nMaxCount = (m_PageSize - SIZE_OF_PAGEHEADER - SIZE_OF_RECORDSETHEADER - SIZE_OF_SLOT * COUNT_SLOT_ALLIGNED) / (entry.GetSize() + SIZE_OF_SLOT);
            return nMaxCount;
        }

        /// <summary>
        /// Overwrites the entry in place at its slot's offset. The slot length and page header are
        /// not changed, so the new entry must have the same size as the stored one. Index i maps to
        /// slot i+1, the same as in GetRecord.
        /// </summary>
        internal override bool UpdateEntry(Entry ent, int idx)
        {
            int count = GetRecordCount();
            if (idx < 0 || idx > count)
            {
                throw new Exception("Index is out of range!");
            }
            idx++;
            SLOT_T slotObj = new SLOT_T();
            int offset = (-(idx + COUNT_SLOT_ALLIGNED)) * SIZE_OF_SLOT;
            m_Reader.BaseStream.Seek(offset, SeekOrigin.End);
            slotObj.Read(m_Reader);
            int pos = slotObj.offset + SIZE_OF_PAGEHEADER;
            m_Writer.BaseStream.Seek(pos, SeekOrigin.Begin);
            bool bRes = ent.Write(m_Writer);
            this.m_bIsDirty = true;
            return bRes;
        }
    }
}
