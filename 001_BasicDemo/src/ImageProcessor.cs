using System;
using System.Drawing;
using System.Drawing.Imaging;
using VisionKitApi;

// One file serves the three demo forms (001, 002 and 003): each project names its own namespace.
#if CB2000_1280GE
namespace CB2000_1280GE
#elif CB2000_2560CL
namespace CB2000_2560CL
#else
namespace BasicDemo
#endif
{
    /// <summary>
    /// A processed frame: the picture box takes ownership of the bitmap.
    /// </summary>
    public class ImageReceivedEventArgs : EventArgs
    {
        public Bitmap ProcessedBitmap { get; set; }
        public STATISTICS ImageStats { get; set; }
    }

    /// <summary>
    /// Turns the frames of the SDK's thread into bitmaps for the form, keeps the newest frame in the
    /// form's save buffer and releases every native image it gets or makes.
    /// </summary>
    public class ImageProcessor
    {
        private const long SaveBufferSize = 512L * 1024 * 1024; // 与Form1分配的保存缓冲区一致
        private readonly Form1 form;

        // 图像处理完成事件，在SDK线程上触发，窗体自行切换到主线程
        public event EventHandler<ImageReceivedEventArgs> ImageProcessed;

        public ImageProcessor(Form1 form)
        {
            this.form = form;
        }

        public void ProcessImage(VisionKitApi.Image image)
        {
            IMAGEINFO info = new IMAGEINFO();
            if (image.VkCpGetImageInfo(ref info) != 0)
            {
                image.VkCpImageRelease();
                return;
            }

            // 保存中不覆盖保存缓冲区
            if (!form.m_isSaving)
            {
                int len = image.VkCpGetBuffNeed();
                IntPtr buf = image.VkCpGetImageBuff();
                if (buf != IntPtr.Zero && len > 0 && len <= SaveBufferSize && form.m_saveImageBuf != IntPtr.Zero)
                {
                    unsafe
                    {
                        Buffer.MemoryCopy((void*)buf, (void*)form.m_saveImageBuf, SaveBufferSize, len);
                    }
                    form.m_saveImgInfo = info;
                    form.m_saveImageLen = len;
                }
            }

            Bitmap bitmap = ToBitmap(image, info);

            STATISTICS stats = new STATISTICS();
            form.CurrentCamera?.VkCpGetCameraStatistics(ref stats);

            image.VkCpImageRelease();
            ImageProcessed?.Invoke(this, new ImageReceivedEventArgs { ProcessedBitmap = bitmap, ImageStats = stats });
        }

        /// <summary>
        /// Mono8 as grey, 10/12/16-bit mono unpacked to 8 bits and BayerRG8 decoded to BGR8 by the
        /// SDK, BGR8/RGB8 as colour; null for any other format.
        /// </summary>
        private static Bitmap ToBitmap(VisionKitApi.Image image, IMAGEINFO info)
        {
            switch ((PIXEL_FORMAT)info.format)
            {
                case PIXEL_FORMAT.PIXEL_FORMAT_MONO8:
                case PIXEL_FORMAT.PIXEL_FORMAT_BGR8:
                case PIXEL_FORMAT.PIXEL_FORMAT_RGB8:
                    return CopyToBitmap(image.VkCpGetImageBuff(), info);
                case PIXEL_FORMAT.PIXEL_FORMAT_MONO10:
                case PIXEL_FORMAT.PIXEL_FORMAT_MONO12:
                case (PIXEL_FORMAT)0x1100007: // Mono16
                    return ConvertedBitmap(image.VkCpUnpack2Image8());
                case PIXEL_FORMAT.PIXEL_FORMAT_BAYER_RG8:
                    return ConvertedBitmap(image.VkCpAreaBayerRGDecode());
                default:
                    return null;
            }
        }

        private static Bitmap ConvertedBitmap(VisionKitApi.Image converted)
        {
            if (converted == null)
            {
                return null;
            }
            IMAGEINFO info = new IMAGEINFO();
            Bitmap bitmap = converted.VkCpGetImageInfo(ref info) == 0 ? CopyToBitmap(converted.VkCpGetImageBuff(), info) : null;
            converted.VkCpImageRelease();
            return bitmap;
        }

        private static unsafe Bitmap CopyToBitmap(IntPtr pixels, IMAGEINFO info)
        {
            int width = (int)info.width, height = (int)info.height;
            if (pixels == IntPtr.Zero || width == 0 || height == 0)
            {
                return null;
            }
            bool mono = info.format == (uint)PIXEL_FORMAT.PIXEL_FORMAT_MONO8;
            bool rgb = info.format == (uint)PIXEL_FORMAT.PIXEL_FORMAT_RGB8;
            Bitmap bitmap = new Bitmap(width, height, mono ? PixelFormat.Format8bppIndexed : PixelFormat.Format24bppRgb);
            if (mono)
            {
                ColorPalette palette = bitmap.Palette;
                for (int i = 0; i < 256; i++)
                {
                    palette.Entries[i] = Color.FromArgb(i, i, i);
                }
                bitmap.Palette = palette;
            }

            int rowBytes = mono ? width : width * 3;
            BitmapData data = bitmap.LockBits(new Rectangle(0, 0, width, height), ImageLockMode.WriteOnly, bitmap.PixelFormat);
            for (int y = 0; y < height; y++)
            {
                byte* src = (byte*)pixels + (long)y * rowBytes;
                byte* dst = (byte*)data.Scan0 + (long)y * data.Stride;
                Buffer.MemoryCopy(src, dst, data.Stride, rowBytes);
                if (rgb)
                {
                    // Format24bppRgb holds B, G, R in memory
                    for (int x = 0; x < rowBytes; x += 3)
                    {
                        byte r = dst[x];
                        dst[x] = dst[x + 2];
                        dst[x + 2] = r;
                    }
                }
            }
            bitmap.UnlockBits(data);
            return bitmap;
        }
    }
}
