using System;
using System.IO;

namespace MapSuiteRTree
{
    /// <summary>
    /// On-disk header of 16 bytes, matching GetSize: a UInt32, four UInt16 and a UInt32,
    /// little-endian through BinaryReader and BinaryWriter. Read and Write must keep the same field
    /// order.
    /// </summary>
    internal struct PAGE_HEADER
    {
        public UInt32 pId;    /* should always be the page number 'n' in the file */
        public UInt16 space;    /* start of free space */
        public UInt16 end;    /* length of data allocated in pages file (>=slot_space) */
        public UInt16 nslots;    /* number of slots in array (maximum size including the vacant bit) */
        public UInt16 nvacant;    /* number of slots marked vacant */
        public UInt32 fill1;

        /// <summary>
        /// Initialize data structure field as default.
        /// </summary>
        public void Init()
        {
            pId = 0;
            space = 0;
            end = 0;
            nslots = 0;
            nvacant = 0;
            // Filler for the trailing four bytes; Read replaces it with whatever the file holds.
            fill1 = 0x0F0F0F0F;
        }

        /// <summary>
        /// Get size of struct PAGE_HEADER
        /// </summary>
        public static int GetSize()
        {
            int s = 16;
            return s;
        }

        public Boolean Read(BinaryReader r)
        {
            // Reset first so fields not reached before a failed read hold defaults instead of
            // stale values.
            Init();
            Boolean f = true;
            try
            {
                this.pId = r.ReadUInt32();
                this.space = r.ReadUInt16();
                this.end = r.ReadUInt16();
                this.nslots = r.ReadUInt16();
                this.nvacant = r.ReadUInt16();
                this.fill1 = r.ReadUInt32();
            }
            catch (Exception)
            {
                f = false;
            }
            return f;
        }

        public Boolean Write(BinaryWriter w)
        {
            Boolean f = true;
            try
            {
                w.Write(this.pId);
                w.Write(this.space);
                w.Write(this.end);
                w.Write(this.nslots);
                w.Write(this.nvacant);
                w.Write(this.fill1);
            }
            catch (Exception)
            {
                f = false;
            }
            return f;
        }

        public override string ToString()
        {
            // nslots − 1 is computed as int, so a header with zero slots shows -1 rather than
            // wrapping.
            string str = string.Format("pId: {0} space: {1} end {2} RecordCount: {3} vacant: {4} fill1: {5}",
                this.pId, this.space, this.end, (this.nslots - 1), this.nvacant, this.fill1);
            return str;
        }
    }
}
