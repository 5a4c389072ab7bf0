/*
 * An 8-byte binary header holding a 32-bit root value followed by two 16-bit values, level and
 * temp, read and written in that order.
 */
using System;
using System.IO;

namespace MapSuiteRTree
{
    internal struct RECORDSET_HEADER
    {
        public UInt32 root;    /* root node */
        public UInt16 level;    /* number of levels */
        public UInt16 temp;
        public void Init()
        {
            root = 0;
            level = 0;
            temp = 0;
        }
        /// <summary>
        /// 8 bytes: 4 for root plus 2 each for level and temp, matching what Read and Write
        /// transfer.
        /// </summary>
        public static int GetSize()
        {
            int s = 8;
            return s;
        }
        /// <summary>
        /// Read does not call Init, so on a failed read the fields keep their earlier values or
        /// whatever was read before the failure, and the result is false instead of an exception.
        /// </summary>
        public Boolean Read(BinaryReader r)
        {
            Boolean f = true;
            try
            {
                this.root = r.ReadUInt32();
                this.level = r.ReadUInt16();
                this.temp = r.ReadUInt16();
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
                w.Write(this.root);
                w.Write(this.level);
                w.Write(this.temp);
            }
            catch (Exception)
            {
                f = false;
            }
            return f;
        }
        public override string ToString()
        {
            string str = string.Format("root: {0} level: {1}", this.root, this.level);
            return str;
        }
    }
}
