/*
 * Tests three parts of the CxpCap demo: the fixed-size CArrayQueue and its return codes, the
 * CxpCapClass wrapper opened on card 0 and camera 0, and the DeviceControl console program run end
 * to end. The queue refuses with -1 when it is full or empty, returns -2 from both ends while
 * NeedCapacity differs from its built capacity, and blocks ClearQueue on a static mutex. The
 * camera tests collect boxes through Boxes, and Dispose stops grabbing and closes the camera. The
 * console test runs the program under script so that its key prompts read from a terminal.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using CxpCapDemo;
using Xunit;
using static VisionKitDemos.Tests.Ui;

namespace VisionKitDemos.Tests
{
    public class CArrayQueueTests
    {
        [Fact]
        public void FullAndEmptyQueuesRefuseAndOrderSurvivesTheWrap()
        {
            CArrayQueue<int> queue = new CArrayQueue<int>(3);
            Assert.Equal(-1, queue.Dequeue(out _));
            // Assert.Throws needs exactly System.Exception, not a subclass of it.
            Assert.Throws<Exception>(() => queue.Peek());
            for (int i = 1; i <= 3; i++)
                Assert.Equal(0, queue.Enqueue(i));
            // With capacity 3 the fourth item is refused, and the queue keeps holding 1, 2, 3.
            Assert.Equal(-1, queue.Enqueue(4));
            queue.Dequeue(out int first);
            queue.Dequeue(out int second);
            // After two dequeues these writes wrap past the end of the array; the dequeue order
            // must still be 3, 4, 5.
            queue.Enqueue(4);
            queue.Enqueue(5);
            Assert.Equal(new[] { 1, 2 }, new[] { first, second });
            Assert.Equal(3, queue.Peek());
            Assert.Equal(new[] { 3, 4, 5 }, Enumerable.Range(0, 3).Select(_ => { queue.Dequeue(out int n); return n; }));
        }

        [Fact]
        public void CapacityMismatchAndClear()
        {
            CArrayQueue<int> queue = new CArrayQueue<int>(2);
            queue.Enqueue(7);
            queue.NeedCapacity = 5;
            // NeedCapacity 5 against a built capacity of 2 makes both Enqueue and Dequeue return
            // -2, and the out value stays at its default of 0.
            Assert.Equal(-2, queue.Enqueue(8));
            Assert.Equal(-2, queue.Dequeue(out int n));
            Assert.Equal(0, n);
            queue.NeedCapacity = 2;
            // The capacities agree again, so ClearQueue empties the queue, including the 7 that
            // could not be dequeued before.
            queue.ClearQueue();
            Assert.Equal(0, queue.Count);
            Assert.Equal(-1, queue.Dequeue(out _));
        }

        [Fact]
        public void ClearWaitsForAnEnqueueOrDequeueInProgress()
        {
            CArrayQueue<int> queue = new CArrayQueue<int>(2);
            queue.Enqueue(7);
            // The mutex is a static field, shared by every CArrayQueue<int>, and is taken here
            // from the outside.
            Mutex mutex = (Mutex)typeof(CArrayQueue<int>).GetField("mutex", System.Reflection.BindingFlags.Static | System.Reflection.BindingFlags.NonPublic).GetValue(null);
            mutex.WaitOne();
            Thread clear = new Thread(queue.ClearQueue);
            clear.Start();
            // While the mutex is held, Clear stays blocked and the item remains.
            Assert.False(clear.Join(200));
            Assert.Equal(1, queue.Count);
            mutex.ReleaseMutex();
            Assert.True(clear.Join(2000));
            Assert.Equal(0, queue.Count);
        }
    }

    public class CxpCapClassTests : IDisposable
    {
        private readonly CxpCapClass camera = new CxpCapClass();
        /// <summary>
        /// Frame callbacks arrive off the test thread, so OnFrame counts them with Interlocked.
        /// </summary>
        private int frames;

        public void Dispose()
        {
            camera.StopGrabbing();
            camera.CloseCam();
        }

        private void OnFrame(IntPtr context, IntPtr buffer, IntPtr data, ulong size) => Interlocked.Increment(ref frames);

        [Fact]
        public void OpeningAMissingCardOrCameraFails()
        {
            bool opened = true;
            // The first argument selects the card and the second the camera. A missing card and a
            // missing camera each show their own box and make OpenCam return false.
            Assert.Equal(new[] { "打开采集卡失败" }, Boxes(() => opened = camera.OpenCam(1, 0)));
            Assert.False(opened);
            opened = true;
            Assert.Equal(new[] { "打开相机失败,可尝试切换链接速率" }, Boxes(() => opened = camera.OpenCam(0, 1)));
            Assert.False(opened);
            // Loading a file while no camera is open shows at least one box.
            Assert.False(Boxes(() => camera.SetCameraByFile("any.cfg")).Count == 0);
        }

        [Fact]
        public void FeaturesReadBackAndFailedReadsGiveNull()
        {
            Assert.True(camera.OpenCam(0, 0));
            camera.SetGain(3.5);
            double gain = 0;
            Assert.True(camera.GetGain(ref gain));
            Assert.Equal(3.5, gain);
            // An unknown feature reads as null, not as an exception.
            Assert.Null(camera.GetCameraFeature("NoSuchFeature"));
            camera.SetSoftwareTrigger();
            // A software trigger is set up as TriggerMode On with TriggerSource CXPin.
            Assert.Equal("CXPin", camera.GetCameraFeature("TriggerSource"));
            Assert.Equal("On", camera.GetCameraFeature("TriggerMode"));

            string file = Path.GetTempFileName();
            File.WriteAllText(file, "Width=1024\nHeight=768\n");
            Assert.True(camera.SetCameraByFile(file));
            camera.GetRoi();
            Assert.Equal(1024, camera.m_width);
            File.WriteAllText(file, "Width=5\n");
            // A file asking for Width=5 is rejected.
            Assert.False(camera.SetCameraByFile(file));
            camera.SetRoi();
            File.Delete(file);

            LibScap.SequencerControlParam sequence = new LibScap.SequencerControlParam { SequencerMode = "On" };
            camera.MultiSetCameraFeature(sequence);
            // MultiSetCameraFeature writes SequencerSetCount back into the object passed in.
            Assert.Equal(3, sequence.SequencerSetCount);
        }

        [Fact]
        public void FreeRunDeliversFramesAndSoftwareTriggerOnePerCommand()
        {
            Assert.True(camera.OpenCam(0, 0));
            camera.SetFreerun();
            Assert.True(camera.start_run_param(OnFrame, 4));
            Assert.True(WaitFor(() => frames >= 3));
            camera.StopGrabbing();

            frames = 0;
            Assert.True(camera.start_click_param(OnFrame, 4));
            Thread.Sleep(100);
            // Trigger mode: no frame arrives in 100 ms without a command.
            Assert.Equal(0, frames);
            camera.SendSoftwareExecute();
            Assert.True(WaitFor(() => frames == 1));
            Thread.Sleep(100);
            // Exactly one frame per command; a second wait checks that no extra frame follows.
            Assert.Equal(1, frames);
        }
    }

    public class DeviceControlTests
    {
        [Fact]
        public void CaptureProcRunsItsRoundsAndWritesTheFilesOnce()
        {
            // Used as a fresh working directory, so the files the program writes can be counted.
            string folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(folder);
            string program = typeof(DeviceControlProj.DeviceControl).Assembly.Location;
            // script gives the program a terminal, so each Console.ReadKey waits for its key
            ProcessStartInfo start = new ProcessStartInfo("script", $"-qfc \"mono '{program}'\" /dev/null")
            {
                WorkingDirectory = folder,
                UseShellExecute = false,
                RedirectStandardInput = true,
                RedirectStandardOutput = true,
            };
            using (Process process = Process.Start(start))
            {
                // Output is read while input is being written, so a full stdout pipe cannot stall
                // the program.
                System.Threading.Tasks.Task<string> read = process.StandardOutput.ReadToEndAsync();
                // Ten keys, 400 ms apart, one for each "Press any key" prompt counted at 327.
                for (int round = 0; round < 10; round++)
                {
                    Thread.Sleep(400);
                    process.StandardInput.Write("x");
                }
                Assert.True(process.WaitForExit(30000));
                string output = read.Result;
                Assert.Contains("Interface[\"CxpLinkConfiguration\"] value : Auto", output);
                Assert.Equal(10, output.Split('\n').Count(line => line.Contains("Press any key")));
                Assert.Contains("frame id:1", output);
                Assert.Contains("my.tiff exist", output);
            }
            // The run must leave exactly three files in the folder.
            Assert.Equal(3, Directory.GetFiles(folder).Length);
            Directory.Delete(folder, true);
        }
    }
}
