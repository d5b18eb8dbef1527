using System.ServiceProcess;

namespace LoRaDataCollectorService
{
    static class Program
    {
        // The running service; DataServer (the IPC object) hands its calls to it.
        public static DataService DataService;

        static void Main()
        {
            log4net.Config.XmlConfigurator.Configure();
            DataService = new DataService();
            ServiceBase.Run(DataService);
        }
    }
}
