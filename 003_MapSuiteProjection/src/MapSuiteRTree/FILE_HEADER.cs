/*
 * Reads and writes a fixed-order R-tree file header through BinaryReader and BinaryWriter. The
 * order is a 15-byte magic string, extId, freeList, an extension name, then pageSize. Read resets
 * all fields with Init first and reports any exception as false; Write emits the fields in the
 * same order.
 */
namespace MapSuiteRTree {
    public struct FILE_HEADER {

        const int MAGICSTR_LENTH = 15;

        const int POINT_EXT_LENGTH = 13;

        const int RECT_EXT_LENGTH = 12;



        public string magicStr;							// magic code

        public uint extId;								// rtree type

        public uint freeList;							// free page link

        public string extName;							// rtree type 

        public uint pageSize;							// page size (bytes)

        public void Init() {

            magicStr = "";

            extId = 0;

            freeList = 0;

            extName = "";

            pageSize = 0;

        }

        public bool Read(System.IO.BinaryReader r) {

            Init();

            bool b = true;

            try {

                var bb = r.ReadBytes(MAGICSTR_LENTH);

                for (var index = 0; index < MAGICSTR_LENTH; index++) {

                    // Each byte is cast straight to char, so no text encoding is applied.
                    magicStr += (char)bb[index];

                }

                extId = r.ReadUInt32();

                freeList = r.ReadUInt32();

                // extId picks the name length: 13 chars when zero, 12 otherwise. Write emits all
                // of extName, so read-back stays aligned only when extName has exactly that
                // length.
                if (extId == 0) {

                    extName = new string(r.ReadChars(POINT_EXT_LENGTH));

                }

                else {

                    extName = new string(r.ReadChars(RECT_EXT_LENGTH));

                }

                pageSize = r.ReadUInt32();

            }

            catch {

                // Fields read before the failure, such as at end of stream, keep their values.
                b = false;

            }



            return b;

        }



        public bool Write(System.IO.BinaryWriter w) {

            bool b = true;



            try {

                var ss = magicStr.ToCharArray();

                // A magicStr shorter than 15 chars makes this call throw, so Write returns false.
                w.Write(ss, 0, MAGICSTR_LENTH);

                w.Write(extId);

                w.Write(freeList);

                var ee = extName.ToCharArray();

                for (var index = 0; index < extName.Length; index++) {

                    w.Write(ee[index]);

                }

                w.Write(pageSize);

            }

            catch {

                b = false;

            }



            return b;

        }

        public override string ToString() {

            var s = string.Format("magicStr: {0} extId: {1} freeList: " +

                "{2} extName: {3} pageSize: {4}", magicStr, extId,

                freeList, extName, pageSize);

            return s;

        }





    };

}
