using System.ServiceProcess;

namespace DirectoryMonitorService
{
    static class Program
    {
        // Runs the service (under mono-service, or the Windows service control manager).
        static void Main()
        {
            ServiceBase.Run(new ServiceBase[] { new DirectoryMonitorService() });
        }
    }
}
