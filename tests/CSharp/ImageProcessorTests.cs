/*
 * Feeds frames from GigE camera 0 into the BasicDemo form's imageProcessor and checks the bitmap
 * raised with ImageProcessed, the form's save-buffer length and the release of each frame. Process
 * sets the pixel format, snaps one frame and processes it. The tests read received straight
 * afterwards, so they depend on the event being raised during ProcessImage.
 */
using System;
using System.Drawing.Imaging;
using BasicDemo;
using Xunit;

namespace VisionKitDemos.Tests
{
    public class ImageProcessorTests : IDisposable
    {
        private readonly Form1 form = new Form1();
        private readonly Device device = new Device();
        private ImageReceivedEventArgs received;

        public ImageProcessorTests()
        {
            form.imageProcessor.ImageProcessed += (s, e) => received = e;
        }

        public void Dispose()
        {
            device.Dispose();
            form.Dispose();
        }

        private VisionKitApi.Image Process(string pixelFormat)
        {
            device.Camera.VkCpSetFeatureEnum("PixelFormat", pixelFormat);
            VisionKitApi.Image frame = device.Camera.VkCpSnapImage(0, 1000);
            form.imageProcessor.ProcessImage(frame);
            return frame;
        }

        [Theory]
        [InlineData("Mono8", PixelFormat.Format8bppIndexed, 640 * 480)]
        [InlineData("Mono12", PixelFormat.Format8bppIndexed, 640 * 480 * 2)]
        [InlineData("BayerRG8", PixelFormat.Format24bppRgb, 640 * 480)]
        public void EachFormatBecomesABitmapAndTheFrameIsKeptAndReleased(string pixelFormat, PixelFormat bitmapFormat, int bytes)
        {
            VisionKitApi.Image frame = Process(pixelFormat);
            Assert.Equal(bitmapFormat, received.ProcessedBitmap.PixelFormat);
            Assert.Equal(640, received.ProcessedBitmap.Width);
            Assert.Equal(bytes, form.m_saveImageLen);
            // A needed-buffer size of 0 shows the frame was released after processing.
            Assert.Equal(0, frame.VkCpGetBuffNeed());
        }

        [Fact]
        public void TheSaveBufferIsLeftAloneWhileSaving()
        {
            form.m_isSaving = true;
            VisionKitApi.Image frame = Process("Mono8");
            // While m_isSaving is set the save buffer is left alone, yet a bitmap is still
            // produced.
            Assert.Equal(0, form.m_saveImageLen);
            Assert.NotNull(received.ProcessedBitmap);
            Assert.Equal(0, frame.VkCpGetBuffNeed());
        }
    }
}
