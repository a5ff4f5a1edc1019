// Stand-in for the maker's native image-writing library (VkImageIO.VkImageNative): writes raw, BMP, JPEG, TIFF and PNG files, encoding through System.Drawing.
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;

namespace VkImageIO
{
    public static class VkImageNative
    {
        public enum SAVE_IMAGE_TYPE
        {
            Image_Raw,
            Image_Bmp,
            Image_Jpeg,
            Image_Tif,
            Image_Png,
        }

        /// <summary>
        /// PFNC pixel format codes, the same numbers IMAGEINFO.format carries.
        /// </summary>
        public enum IMAGE_META_FORMAT : uint
        {
            Mono8 = 0x1080001,
            Mono10 = 0x1100003,
            Mono12 = 0x1100005,
            Mono16 = 0x1100007,
            BayerRG8 = 0x1080009,
            RGB8 = 0x2180014,
            BGR8 = 0x2180015,
        }

        public struct IMAGE_META
        {
            public uint nWidth;
            public uint nHeight;
            public IMAGE_META_FORMAT enPixelFormat;
            public IntPtr pImageBuffer;
            public uint nImageBufferLength;
        }

        public struct SAVE_IMAGE_PARAM
        {
            public SAVE_IMAGE_TYPE enImageType;
            public int iMethodValue;
            public int nQuality;
        }

        public const int ERR_NULL_BUFFER = -1;
        public const int ERR_SHORT_BUFFER = -2;
        public const int ERR_FORMAT = -3;
        public const int ERR_WRITE = -4;

        /// <summary>
        /// Writes the image to fileName in the type the parameters ask for; 0 on success.
        /// </summary>
        public static int VkWriteImage(ref IMAGE_META meta, ref SAVE_IMAGE_PARAM param, string fileName)
        {
            if (meta.pImageBuffer == IntPtr.Zero)
                return ERR_NULL_BUFFER;
            if (!Enum.IsDefined(typeof(IMAGE_META_FORMAT), meta.enPixelFormat))
                return ERR_FORMAT;
            int bytesPerPixel = ((int)meta.enPixelFormat >> 16 & 0xff) / 8;
            long need = (long)meta.nWidth * meta.nHeight * bytesPerPixel;
            if (meta.nImageBufferLength < need)
                return ERR_SHORT_BUFFER;
            byte[] data = new byte[need];
            Marshal.Copy(meta.pImageBuffer, data, 0, (int)need);
            try
            {
                if (param.enImageType == SAVE_IMAGE_TYPE.Image_Raw)
                {
                    File.WriteAllBytes(fileName, data);
                    return 0;
                }
                using (Bitmap bitmap = ToBitmap(data, (int)meta.nWidth, (int)meta.nHeight, meta.enPixelFormat))
                {
                    switch (param.enImageType)
                    {
                        case SAVE_IMAGE_TYPE.Image_Bmp: bitmap.Save(fileName, ImageFormat.Bmp); break;
                        case SAVE_IMAGE_TYPE.Image_Tif: bitmap.Save(fileName, ImageFormat.Tiff); break;
                        case SAVE_IMAGE_TYPE.Image_Png: bitmap.Save(fileName, ImageFormat.Png); break;
                        case SAVE_IMAGE_TYPE.Image_Jpeg:
                            ImageCodecInfo codec = ImageCodecInfo.GetImageEncoders().First(c => c.FormatID == ImageFormat.Jpeg.Guid);
                            using (EncoderParameters parameters = new EncoderParameters(1))
                            {
                                parameters.Param[0] = new EncoderParameter(Encoder.Quality, (long)param.nQuality);
                                bitmap.Save(fileName, codec, parameters);
                            }
                            break;
                        default: return ERR_FORMAT;
                    }
                }
                return 0;
            }
            catch (Exception)
            {
                return ERR_WRITE;
            }
        }

        /// <summary>
        /// Converts the pixels to 24-bit BGR: mono formats scaled to 8 bits, BayerRG8 by giving each
        /// 2x2 cell (R G / G B) its colour.
        /// </summary>
        private static Bitmap ToBitmap(byte[] data, int width, int height, IMAGE_META_FORMAT format)
        {
            Bitmap bitmap = new Bitmap(width, height, PixelFormat.Format24bppRgb);
            BitmapData locked = bitmap.LockBits(new Rectangle(0, 0, width, height), ImageLockMode.WriteOnly, bitmap.PixelFormat);
            byte[] row = new byte[locked.Stride];
            for (int y = 0; y < height; y++)
            {
                for (int x = 0; x < width; x++)
                {
                    int i = y * width + x;
                    byte b, g, r;
                    switch (format)
                    {
                        case IMAGE_META_FORMAT.Mono8: b = g = r = data[i]; break;
                        case IMAGE_META_FORMAT.Mono10: b = g = r = (byte)((data[2 * i] | data[2 * i + 1] << 8) >> 2); break;
                        case IMAGE_META_FORMAT.Mono12: b = g = r = (byte)((data[2 * i] | data[2 * i + 1] << 8) >> 4); break;
                        case IMAGE_META_FORMAT.Mono16: b = g = r = data[2 * i + 1]; break;
                        case IMAGE_META_FORMAT.BGR8: b = data[3 * i]; g = data[3 * i + 1]; r = data[3 * i + 2]; break;
                        case IMAGE_META_FORMAT.RGB8: r = data[3 * i]; g = data[3 * i + 1]; b = data[3 * i + 2]; break;
                        default:
                            int x0 = x & ~1, y0 = y & ~1;
                            int x1 = Math.Min(x0 + 1, width - 1), y1 = Math.Min(y0 + 1, height - 1);
                            r = data[y0 * width + x0];
                            g = (byte)((data[y0 * width + x1] + data[y1 * width + x0]) / 2);
                            b = data[y1 * width + x1];
                            break;
                    }
                    row[3 * x] = b;
                    row[3 * x + 1] = g;
                    row[3 * x + 2] = r;
                }
                Marshal.Copy(row, 0, locked.Scan0 + y * locked.Stride, locked.Stride);
            }
            bitmap.UnlockBits(locked);
            return bitmap;
        }
    }
}
