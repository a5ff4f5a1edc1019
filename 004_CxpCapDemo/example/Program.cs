/*
 * Opens camera 0 and starts free-run capture with a callback that reads each buffer's info and
 * queues a small record. The main thread polls that queue until five records arrive. It then
 * stops, empties the queue, switches to software trigger, fires one trigger and waits for that
 * single frame before closing. The static queue is the only state the callback and Main share.
 */
using System;
using System.Threading;
using CxpCapDemo;

namespace CxpCapExample
{
    /// <summary>
    /// Uses CxpCapClass and CArrayQueue as a host program would: free-run capture whose callback
    /// queues frame records for the main thread, then one software-triggered frame.
    /// </summary>
    static class Program
    {
        struct FrameRecord
        {
            public ulong FrameId;
            public ulong Width;
            public ulong Height;
            public ulong Size;
        }

        static readonly CArrayQueue<FrameRecord> frames = new CArrayQueue<FrameRecord>(16);

        static void OnFrame(IntPtr context, IntPtr buffer, IntPtr data, ulong size)
        {
            LibScap.cxp_buf_info info = new LibScap.cxp_buf_info();
            LibScap.scap_get_buf_info(context, buffer, ref info, true);
            frames.Enqueue(new FrameRecord { FrameId = info.frame_id, Width = info.width, Height = info.height, Size = size });
        }

        static void Take(int count)
        {
            for (int taken = 0; taken < count;)
            {
                // A result of 0 means a record was taken. Any other result sleeps 10 ms and
                // retries, so the loop returns only after count records have been dequeued.
                if (frames.Dequeue(out FrameRecord frame) == 0)
                {
                    Console.WriteLine("frame {0}: {1} x {2}, {3} bytes", frame.FrameId, frame.Width, frame.Height, frame.Size);
                    taken++;
                }
                else
                {
                    Thread.Sleep(10);
                }
            }
        }

        static void Main()
        {
            CxpCapClass camera = new CxpCapClass();
            if (!camera.OpenCam(0, 0))
                return;
            camera.SetFreerun();
            camera.SetExposureTime(2000);
            camera.SetGain(2);
            double gain = 0;
            camera.GetGain(ref gain);
            Console.WriteLine("gain {0}", gain);

            // The same delegate instance is passed to both start calls below.
            LibScap.scap_callback callback = OnFrame;
            Console.WriteLine("free run: {0}", camera.start_run_param(callback, 8));
            Take(5);
            camera.StopGrabbing();
            // Grabbing has stopped by now, so clearing drops leftover free-run records and the
            // Take(1) below sees only the triggered frame.
            frames.ClearQueue();

            camera.SetSoftwareTrigger();
            Console.WriteLine("TriggerSource {0}", camera.GetCameraFeature("TriggerSource"));
            Console.WriteLine("software trigger: {0}", camera.start_click_param(callback, 8));
            // Sent after start_click_param, so acquisition is already running when the trigger
            // arrives.
            camera.SendSoftwareExecute();
            Take(1);
            camera.StopGrabbing();
            camera.CloseCam();
        }
    }
}
