/*
 * Relays each message sent through IDataSender to the shared Program.DataService, passing the text
 * and the remote endpoint on unchanged.
 */
using System;
using System.Collections;
using System.Net;

namespace LoRaDataCollectorService
{
    /// <summary>
    /// Deriving from MarshalByRefObject gives callers in other application domains a proxy, so
    /// SendMessage runs in this domain.
    /// </summary>
    public class DataServer : MarshalByRefObject, IDataSender
    {
        static private Hashtable m_Clients = new Hashtable();

        private DataServer()
        {
        }

        public void SendMessage(string messageStr, IPEndPoint remoteEndPoint)
        {
            Program.DataService.SendMessage(messageStr, remoteEndPoint);
        }
    }
}
