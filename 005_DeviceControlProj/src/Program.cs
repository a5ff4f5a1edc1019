/*
 * Creates a DeviceControl and runs its capture procedure once.
 */
namespace DeviceControlProj
{
    class Program
    {
        static void Main(string[] args)
        {
            DeviceControl device = new DeviceControl();
            device.CaptureProc();
        }
    }
}
