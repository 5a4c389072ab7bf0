/*
 * Two fixed-size binary records: RECORD_HEADER with klen, elen and a 32-bit child value in 8
 * bytes, and SLOT_T with offset and length in 4 bytes. Each offers Init to zero its fields,
 * GetSize giving its byte size, and Read and Write that move the fields in declaration order
 * through BinaryReader and BinaryWriter, catching any exception and returning false.
 */
using System;
using System.IO;

namespace MapSuiteRTree
{
    internal struct RECORD_HEADER
    {
        public UInt16 klen; 
        public UInt16  elen;  
        public UInt32  child;   
        public void Init()
        {
            klen  = 0;
            elen  = 0;
            child = 0;
        }
        /// <summary>
        /// 2 + 2 + 4 bytes; any change to the fields must keep this value, Read and Write in step.
        /// </summary>
        public static int GetSize()
        {
            int s = 8;
            return s;
        }
        
        /// <summary>
        /// On failure returns false; fields read before the failure keep their new values.
        /// </summary>
        public Boolean Read(BinaryReader r)
        {
            Boolean f = true;
            try
            {
               this.klen  = r.ReadUInt16  (); 
               this.elen  = r.ReadUInt16  ();
               this.child = r.ReadUInt32  (); 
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
                w.Write(this.klen);
                w.Write(this.elen);
                w.Write(this.child);
            }
            catch (Exception)
            {
                f = false;
            }
            return f;
        }
        public override string ToString()
        {
            string str = string.Format("klen: {0} elen: {1} child: {2}", this.klen, this.elen, this.child);
            return str;
        }
    }

    internal struct SLOT_T  
    {
        public UInt16 offset;
        public UInt16 length;
        public void Init()
        {
            offset = 0;
            length = 0;
        }
        /// <summary>
        /// 4 bytes, two UInt16 values, the space one slot takes in the stream.
        /// </summary>
        public static int GetSize()
        {
            int s = 4;
            return s;
        }
        public Boolean Read(BinaryReader r)
        {
            Boolean f = true;
            try
            {
                this.offset = r.ReadUInt16();
                this.length = r.ReadUInt16();
            }
            catch (Exception)
            {
                f = false;
            }
            return f;
        }
        /// <summary>
        /// Returns false when the writer throws, for example on a closed stream.
        /// </summary>
        public Boolean Write(BinaryWriter w)
        {
            Boolean f = true;
            try
            {
                w.Write(this.offset);
                w.Write(this.length);
            }
            catch (Exception)
            {
                f = false;
            }
            return f;
        }
        public override string ToString()
        {
            string str = string.Format("offset: {0}, length: {1}", this.offset, this.length);
            return str;
        }
    }
    
}
