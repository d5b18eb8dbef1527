using System.Net;

namespace LoRaDataCollectorService
{
    // What a client of the service's IPC channel (ipc://LoRaDataCollectorService/LoRaDataCollector) calls.
    public interface IDataSender
    {
        void SendMessage(string messageStr, IPEndPoint remoteEndPoint);
    }
}
