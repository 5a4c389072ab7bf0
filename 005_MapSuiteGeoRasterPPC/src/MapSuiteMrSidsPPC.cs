using System;
using System.IO;
using System.Drawing;
using System.Diagnostics;
using System.Runtime.InteropServices;

namespace MapSuiteGeoRasterPPC
{
    public class MapSuiteMrSidsPPC : IDisposable
    {
        /// <summary>
        /// Native reader handle from SidsReaderCreate. Every SidsWrapper call takes it until
        /// Dispose destroys it.
        /// </summary>
        private IntPtr m_sids;

        [DllImport("coredll.dll")]
        private static extern bool DeleteObject(IntPtr hObject);

        public IntPtr SidsObject
        {
            get { return m_sids; }
        }

        /// <summary>
        /// Truncates log2(scale) toward zero, so ratios below 1 round up and ratios above 1 round
        /// down: 0.3 gives -1, 5 gives 2 and 1 gives 0. The caller keeps scale above zero.
        /// </summary>
        private int GetLevel(double scale)
        {
            double a = Math.Log10(scale);

            double b = Math.Log10(2);

            int level = (int)(a / b);

            return level;

        }

        //使用构造函数创建实例，销毁实例时调用Dispose函数
        //constructor the class,destroy the instance with Dispose
        public MapSuiteMrSidsPPC()
        {
            m_sids = SidsWrapper.SidsReaderCreate();
        }

        //加载文件
        //load mrsid file
        public bool LoadFile(string fileName)
        {
            bool lRslt;

            // An empty name is rejected with the same exception as null, before the native reader
            // sees it.
            if (string.IsNullOrEmpty(fileName))
            {
                throw new ArgumentNullException(fileName, "param fileName is null");

            }

            if (!File.Exists(fileName))
            {
                throw new FileNotFoundException(fileName + "not found");
            }

            lRslt = SidsWrapper.LoadFile(m_sids, fileName);

            return lRslt;

        }



        //获取Sids文件的高度
        //get height of mrsid file
        public int GetHeight()
        {
            int i = 0;
            // Returns 0 until a file has been loaded.
            if (IsFileLoaded())
            {
                i = SidsWrapper.GetHeight(m_sids);
            }

            return i;
        }

        //获取sids文件的宽度
        //get width of mrsid file
        public int GetWidth()
        {
            int i = 0;
            if (IsFileLoaded())
            {
                i = SidsWrapper.GetWidth(m_sids);
            }

            return i;
        }

        //判断文件是否已调用 SidsWrapper.LoadFile函数加载过
        //check the mrsid file is load or not
        public bool IsFileLoaded()
        {
            return SidsWrapper.IsFileLoaded(m_sids);

        }



        //获取按比例缩放的位图
        //get the scaled bitmap
        public Bitmap GetScaledBitmap(int x, int y, int width, int height, int destWidth, int destHeight)
        {
            //获取宽度和高度缩放比
            // get the radio of width and height scaled
            if (width == 0 || height == 0 || destWidth == 0 || destHeight == 0) return null;

            // The zero checks above keep these divisions and the logarithm in GetLevel finite.
            double ratioW = (double)destWidth / (double)width;
            double ratioH = (double)destHeight / (double)height;

            //取缩放比中较大的一个，获取缩放的级别
            //get the larger value of them,try to get level according to the radio
            double level_ratio = (ratioW > ratioH ? ratioW : ratioH);

            // The larger of the two ratios sets the level, so the axis that is enlarged more, or
            // shrunk less, decides it.
            int level = GetLevel(level_ratio);

            /*
             level_ratio 可能为小于1的分数或者大于1等，
             主要原因是设置图像宽高时不是严格按等比例的，
             不论那种情况，level的计算公式为log"level_ratio", "2"
             这里根据level_ratio获取的level是一个离散值，我们返回的Bitmap的时候
             是按原来准确的比例算出来的，这是皮糙肉厚，也可能汤饼不均的地方
             while level is a discrete value that according to the radio of sacled,
             the size of image is exactly,that can be a problem */

            double mag = 0;


            // mag converts requested coordinates into the level's pixel space. Level -2 gives
            // 0.25, so x 400 becomes 100. Level 1 gives 1 and level 2 gives 2.
            if (level <= 0)
            {
                mag = Math.Pow(2, level);
            }
            else
            {
                mag = Math.Pow(2, level - 1);
            }

            Debug.WriteLine("mag: " + mag.ToString());

            // Only the origin is multiplied by mag. Width and height are passed as requested.
            IntPtr hBitmap = SidsWrapper.GetBitmap(m_sids, (int)(x * mag), (int)(y * mag), width, height, level);

            // A zero handle means the native reader produced no image, so null is returned before
            // any Bitmap is allocated.
            if (IntPtr.Zero == hBitmap) return null;

            Bitmap bitmap = new Bitmap(destWidth, destHeight);
            System.Drawing.Image img = Image.FromHbitmap(hBitmap);

            Graphics g = Graphics.FromImage(bitmap);

            Rectangle destRect = new Rectangle(0, 0, destWidth, destHeight);
            // Only width*mag by height*mag of the returned bitmap is used. It is stretched to
            // exactly destWidth by destHeight, so the output size never depends on the level
            // chosen.
            Rectangle srcRect = new Rectangle(0, 0, (int)(width * mag), (int)(height * mag));

            g.DrawImage(img, destRect, srcRect, GraphicsUnit.Pixel);

            g.Dispose();
            DeleteObject(hBitmap);
            hBitmap = IntPtr.Zero;
            img.Dispose();

            return bitmap;
        }

        public GalriLix.Drawing.BitmapX GetScaledBitmapX(int x, int y, int width, int height, int destWidth, int destHeight)
        {
            Bitmap bmp = GetScaledBitmap(x, y, width, height, destWidth, destHeight);

            if (bmp == null) return null;

            GalriLix.Drawing.BitmapX bitmapx = new GalriLix.Drawing.BitmapX(destWidth, destHeight);

            IntPtr hBitmap = bmp.GetHbitmap();
            bitmapx.FromHBitmap(hBitmap);
            DeleteObject(hBitmap);

            // bmp is no longer needed once FromHBitmap has been called.
            bmp.Dispose();

            return bitmapx;
        }

        #region IDisposable 成员

        public void Dispose()
        {
            Dispose(true);

            GC.SuppressFinalize(this);
        }

        // A reader that is dropped without Dispose, as GeoImage does when it loads another file,
        // is destroyed when it is collected.
        ~MapSuiteMrSidsPPC()
        {
            Dispose(false);
        }

        protected virtual void Dispose(bool disposing)
        {
            SidsWrapper.SidsReaderDestroy(m_sids);
        }

        #endregion
    }

}
