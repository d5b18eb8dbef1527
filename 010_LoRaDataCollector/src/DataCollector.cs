/*
 * Receives LoRa messages over UDP, decodes them, raises a typed event for each one and answers
 * acknowledgement requests. Start launches a collector thread, which binds the socket and then
 * blocks until Stop. Receiving runs in asynchronous callbacks: OnReceive copies the bytes and
 * passes them to DecodeMessage, which picks a parser, updates per-node statistics, dispatches to
 * the matching event and sends an ACK when one is requested. After an image finishes arriving, the
 * collector polls the back channel handler and forwards any data it returns to the gateway.
 * m_Socket is replaced only under lock(this), and every receive callback re-arms the next receive.
 */
using LoRaBackChannelHandler;
using log4net;
using log4net.Appender;
using log4net.Layout;
using System;
using System.Collections.Generic;
using System.Collections;
using System.Linq;
using System.Text;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace LoRaDataCollector
{
    public class DataCollector
    {
        /// <summary>
        /// Static, so all collector instances share it. It is keyed by node ID, and DecodeMessage
        /// creates a node's entry the first time that node is seen.
        /// </summary>
        static internal Dictionary<int, NodeStatistcs> m_NodeDiagnostics = new Dictionary<int, NodeStatistcs>();
        private NullMessageReceivedHandler m_NullMessageReceivedEvent = null;
        private ReportMessageReceivedHandler m_ReportMessageReceivedEvent = null;
        private WTRReportMessageReceivedHandler m_WTRReportMessageReceivedEvent = null;
        private ExtendedReportMessageReceivedHandler m_ExtendedReportMessageReceivedEvent = null;
        private ImageReportMessageReceivedHandler m_ImageReportMessageReceivedEvent = null;
        private ExtendedWTRReportMessageReceivedHandler m_ExtendedWTRReportMessageReceivedEvent = null;
        private ModbusTransformerDataMessageReceivedHandler m_ModbusTransformerDataMessageReceivedEvent = null;
        private GroupMessageReceivedHandler m_GroupMessageReceivedEvent = null;
        private GenericMessageReceivedHandler m_GenericMessageReceivedEvent = null;
        /// <summary>
        /// Random.Next is non-negative, and the cast keeps its low 16 bits, so outgoing sequences
        /// start at an arbitrary point in 0..65535.
        /// </summary>
        private ushort m_OutgoingSequenceNumber = (ushort)new Random().Next();
        /// <summary>
        /// Outstanding requests waiting for a ServerAck, matched by format and sequence. The list
        /// object itself serves as the lock for every access.
        /// </summary>
        private List<PendingAcknowledgement> m_PendingAcknowledgements = new List<PendingAcknowledgement>();
        private Thread m_CollectorThread = null;
        private ManualResetEvent m_WaitEvent = null;
        private Socket m_Socket = null;
        private int m_PortNumber = 0;
        /// <summary>
        /// Total time in milliseconds that SendBwdChannelData keeps polling, divided into 50 ms
        /// attempts.
        /// </summary>
        private int m_BCDWaitLimit = 1000;

        /// <summary>
        /// Holds a private copy of the most recent back channel payload and is replaced on every
        /// successful poll.
        /// </summary>
        private byte[] m_dataOutStream;
        /// <summary>
        /// Holds the distinct sender IP address strings. It is created by CollectorThread after the
        /// socket is bound.
        /// </summary>
        private ArrayList m_clientList;

        /// <summary>
        /// Returns as soon as the thread is started, so the socket may not be bound yet when Start
        /// returns. The port reaches CollectorThread as the thread's object parameter.
        /// </summary>
        public void Start(int portNumber, int bcdWaitLimit = 1000)
        {
            // Each call adds another subscription, so calling Start twice logs every unhandled
            // exception twice.
            AppDomain.CurrentDomain.UnhandledException += CurrentDomain_UnhandledException;

            m_BCDWaitLimit = bcdWaitLimit;

            // The event must exist before the thread starts, because CollectorThread blocks on it.
            m_WaitEvent = new ManualResetEvent(false);
            m_CollectorThread = new Thread(CollectorThread);
            m_CollectorThread.Start(portNumber);
            Log.Info(string.Format("LoRaDataCollector started on {0}", portNumber));
        }

        /// <summary>
        /// Only logs the exception; subscribing to this event does not stop the process from
        /// terminating.
        /// </summary>
        private void CurrentDomain_UnhandledException(object sender, UnhandledExceptionEventArgs e)
        {
            Log.Error(string.Format("Unhandled {0}", e.ExceptionObject.ToString()));
        }

        /// <summary>
        /// Setting the event lets CollectorThread return. The socket and its pending receive are
        /// left as they are.
        /// </summary>
        public void Stop()
        {
            Log.Info("LoRaDataCollector stopped");
            m_WaitEvent.Set();
        }

        /// <summary>
        /// Encoding.ASCII produces one byte per character and replaces non-ASCII characters with
        /// '?'. lock(this) keeps ResetSocket from swapping the socket mid-send.
        /// </summary>
        public void SendMessage(string messageStr, IPEndPoint remoteEndPoint)
        {
            Log.Info(string.Format("Sending raw message to {0} length {1}", remoteEndPoint.ToString(), messageStr.Length));
            lock (this) try
                {
                    // Blocking mode is switched on only for this send, and the finally block
                    // restores non-blocking mode even if SendTo throws.
                    m_Socket.Blocking = true;
                    byte[] bytes = Encoding.ASCII.GetBytes(messageStr);
                    int bytes_sent = m_Socket.SendTo(bytes, remoteEndPoint);
                    // A UDP send that writes fewer bytes than requested is treated as a failure.
                    if (bytes_sent != bytes.Length)
                        throw new ApplicationException(string.Format("Message length was {0} bytes but only {1} bytes sent.", bytes.Length, bytes_sent));
                }
                finally
                {
                    m_Socket.Blocking = false;
                }
        }

        /// <summary>
        /// Each On... helper calls its delegate only when something is subscribed. With no
        /// subscribers, the decoded message is simply dropped.
        /// </summary>
        private void OnReportMessageReceived(ReportMessage reportMessage)
        {
            if (null != m_ReportMessageReceivedEvent)
                m_ReportMessageReceivedEvent(reportMessage);
        }

        private void OnExtendedReportMessageReceived(ExtendedReportMessage extendedReportMessage)
        {
            if (null != m_ExtendedReportMessageReceivedEvent)
                m_ExtendedReportMessageReceivedEvent(extendedReportMessage);
        }

        private void OnImageReportMessageReceived(ImageReportMessage imageReportMessage)
        {
            if (null != m_ImageReportMessageReceivedEvent)
                m_ImageReportMessageReceivedEvent(imageReportMessage);
        }

        private void OnWTRReportMessageReceived(WTRReportMessage wtrReportMessage)
        {
            if (null != m_WTRReportMessageReceivedEvent)
                m_WTRReportMessageReceivedEvent(wtrReportMessage);
        }

        private void OnExtendedWTRReportMessageReceived(ExtendedWTRReportMessage extendedWTRReportMessage)
        {
            if (null != m_ExtendedWTRReportMessageReceivedEvent)
                m_ExtendedWTRReportMessageReceivedEvent(extendedWTRReportMessage);
        }

        private void OnModbusTransformerDataMessageReceived(ModbusTransformerDataMessage modbusTransformerDataMessage)
        {
            if (null != m_ModbusTransformerDataMessageReceivedEvent)
                m_ModbusTransformerDataMessageReceivedEvent(modbusTransformerDataMessage);
        }

        private void OnGroupMessageReceived(GroupMessage diagnosticMessage)
        {
            if (null != m_GroupMessageReceivedEvent)
                m_GroupMessageReceivedEvent(diagnosticMessage);
        }

        private void OnGenericMessageReceived(GenericMessage auxMessage)
        {
            if (null != m_GenericMessageReceivedEvent)
                m_GenericMessageReceivedEvent(auxMessage);
        }
        
        /// <summary>
        /// The first byte chooses the parser: 0x03 ENG, 0x10 ODO, 0x11 Modbus, anything else the
        /// generic parser. An empty array throws here, and OnReceive catches and logs it. A null
        /// result from any parser means the packet is rejected, and no statistics or ACK follow.
        /// </summary>
        private BaseMessage DecodeMessage(byte[] rawByteFields, string messageStr, IPEndPoint remoteEndPoint, Socket socket)
        {
            BaseMessage baseMessage = null;

            if (0x0003 == rawByteFields[0])
            {
                baseMessage = MessageParser.ParseENG(rawByteFields, messageStr);
            }
            else if (0x0010 == rawByteFields[0])
            {
                baseMessage = MessageParser.ParseODO(rawByteFields, messageStr);
            }
            else if (0x0011 == rawByteFields[0])
            {
                baseMessage = MessageParser.ParseModbus(rawByteFields, messageStr);
            }
            else
            {
                baseMessage = MessageParser.Parse(rawByteFields, messageStr);
            }

            if (baseMessage == null)
            {
                Log.Info(string.Format("Invalid message from {0}", remoteEndPoint.ToString()));
                return null;
            }

            if (false == m_NodeDiagnostics.ContainsKey(baseMessage.NodeID))
                m_NodeDiagnostics[baseMessage.NodeID] = new NodeStatistcs(baseMessage.NodeID);

            // Order matters here. ReceiveSuccessPercent is read while CurrentSequence holds the
            // new sequence and LastSequenceSeen still holds the previous one. LastSequenceSeen is
            // updated only afterward.
            m_NodeDiagnostics[baseMessage.NodeID].PacketReceivedCount += 1;
            m_NodeDiagnostics[baseMessage.NodeID].CurrentSequence = baseMessage.Sequence;
            baseMessage.RXPercent = m_NodeDiagnostics[baseMessage.NodeID].ReceiveSuccessPercent;

            m_NodeDiagnostics[baseMessage.NodeID].LastSequenceSeen = baseMessage.Sequence;

            // Recording the sender lets subscribers reply to the originating gateway.
            baseMessage.Source = remoteEndPoint;

            switch(baseMessage.MessageFormat)
            {
                // A ServerAck is answered by no event. It only signals the pending request with
                // the same format and sequence, and an unmatched ACK is ignored.
                case MessageFormat.ServerAck:
                    AcknowledgeMessage acknowledgeMessage = baseMessage as AcknowledgeMessage;
                    PendingAcknowledgement pendingAcknowledgement = GetPendingAcknowledgement(acknowledgeMessage.AcknowldegeMessageType, acknowledgeMessage.Sequence);
                    if(null != pendingAcknowledgement)
                    {
                        pendingAcknowledgement.Set();
                    }
                    break;
                case MessageFormat.WTRReport:
                     OnWTRReportMessageReceived(baseMessage as WTRReportMessage);
                    break;
                case MessageFormat.WTRReportExtended:
                    OnExtendedWTRReportMessageReceived(baseMessage as ExtendedWTRReportMessage);
                    break;
                case MessageFormat.Modbus_Transformer_Integer_Data:
                case MessageFormat.Modbus_Transformer_Float_Data:
                    OnModbusTransformerDataMessageReceived(baseMessage as ModbusTransformerDataMessage);
                    break;
                // Example: a Version 24 message goes to the plain report handler even when it is
                // an ExtendedReportMessage. A Version 26 ExtendedReportMessage goes to the
                // extended handler.
                case MessageFormat.TALVITRAReport:
                case MessageFormat.TALVITRAReport_Humidity:
                    if (baseMessage.Version < 25 || !(baseMessage is ExtendedReportMessage)) // an ENG report (Version 30) is a ReportMessage
                        OnReportMessageReceived(baseMessage as ReportMessage);
                    else
                        OnExtendedReportMessageReceived(baseMessage as ExtendedReportMessage);
                    break;
                // These formats always go to the extended handler, whatever the version.
                case MessageFormat.TALVITRAReportExtended:
                case MessageFormat.SmallErrorPacket:
                case MessageFormat.MediumErrorPacket:
                case MessageFormat.LargeErrorPacket:
                case MessageFormat.TALVITRAReportExtended_Humidity:
                case MessageFormat.MediumErrorPacket_Humidity:
                    OnExtendedReportMessageReceived(baseMessage as ExtendedReportMessage);
                    break;

                // Both the first chunk and the later chunks of an image go to the same handler.
                case MessageFormat.Odometer_Image_Start:
                case MessageFormat.Odometer_Image_Continue:
                    OnImageReportMessageReceived(baseMessage as ImageReportMessage);
                    break;

                case MessageFormat.TALVITRAGroup:
                    OnGroupMessageReceived(baseMessage as GroupMessage);
                    break;

                case MessageFormat.Generic:
                    OnGenericMessageReceived(baseMessage as GenericMessage);
                    break;
            }

            // Acknowledge message.
            if (RequestType.Acknowledged == baseMessage.RequestType)
                AcknowledgeMessage(baseMessage, remoteEndPoint, socket);

            // Formats with no case raise no event, but they are still counted in the statistics
            // and still acknowledged.
            return baseMessage;
        }

        /// <summary>
        /// Reuses the received header and rewrites it in place, so the caller's BaseMessage object
        /// is changed. The reply is the serialized header followed by the serialized ACK body. It
        /// is sent synchronously on the socket that received the message.
        /// </summary>
        private void AcknowledgeMessage(BaseMessage baseMessage, IPEndPoint remoteEndPoint, Socket socket)
        {
            Log.Info(string.Format("Sending ACK to {0}", remoteEndPoint.ToString()));

            baseMessage.Header.xsrvc = RequestType.Response;     // Say we've accepted the message.
            baseMessage.Header.msg_format = MessageFormat.ServerAck;

            LORA_TALVITRA_ACK_STRUCT ackStruct = new LORA_TALVITRA_ACK_STRUCT();
            ackStruct.Format = baseMessage.MessageFormat;
            ackStruct.Reason = AcknowledgementType.Success;

            byte[] byteHeader = Utility.RawSerialize(baseMessage.Header);
            byte[] byteAck = Utility.RawSerialize(ackStruct);
            // With a header of H bytes and an ACK body of A bytes, the buffer is H+A bytes: the
            // header fills offsets 0..H-1 and the body starts at offset H.
            byte[] byteMessage = new byte[byteHeader.Length + byteAck.Length];

            Array.Copy(byteHeader, byteMessage, byteHeader.Length);
            Array.Copy(byteAck, 0, byteMessage, byteHeader.Length, byteAck.Length);

            socket.SendTo(byteMessage, remoteEndPoint);
        }

        /// <summary>
        /// Arms exactly one asynchronous receive into the packet's buffer. epSender is only a
        /// placeholder, because the real sender comes back from EndReceiveFrom. If arming throws,
        /// ResetSocket rebuilds the socket and arms a receive on a new packet.
        /// </summary>
        private void BeginReceiveFrom(SocketPacket socketPacket)
        {
            try
            {
                EndPoint epSender = new IPEndPoint(IPAddress.Any, 0);
                socketPacket.Socket.BeginReceiveFrom(socketPacket.Buffer, 0, socketPacket.Buffer.Length, SocketFlags.None, ref epSender, new AsyncCallback(this.OnReceive), socketPacket);
            }
            catch (Exception ex)
            {
                Log.Error(ex.Message);
                ResetSocket();
            }
        }

        /// <summary>
        /// Returns the current value and then increments it. Example: 65535 is returned and the
        /// field wraps to 0, so the next call bumps it to 1 and returns 1. Zero is therefore never
        /// handed out.
        /// </summary>
        private ushort GetNextSequenceNumber()
        {
            ushort sequenceNumber;
            lock (this)
            {
                // Guerentee non-zero.
                if (0 == m_OutgoingSequenceNumber)
                    m_OutgoingSequenceNumber = 1;
                sequenceNumber = m_OutgoingSequenceNumber++;
            }

            return sequenceNumber;
        }

        private void AddPendingAcknowledgement(PendingAcknowledgement pendingAcknowledgement)
        {
            lock(m_PendingAcknowledgements) m_PendingAcknowledgements.Add(pendingAcknowledgement);
        }

        private void RemovePendingAcknowledgement(PendingAcknowledgement pendingAcknowledgement)
        {
            lock (m_PendingAcknowledgements) m_PendingAcknowledgements.Remove(pendingAcknowledgement);
        }

        /// <summary>
        /// Scans the whole list, so with duplicate entries the last match wins. It returns null
        /// when nothing matches.
        /// </summary>
        private PendingAcknowledgement GetPendingAcknowledgement(MessageFormat messageFormat, short sequenceNumber)
        {
            lock (m_PendingAcknowledgements)
            {
                PendingAcknowledgement pendingAcknowledgement = null;
                foreach (PendingAcknowledgement pending in m_PendingAcknowledgements)
                {
                    if (pending.MessageFormat == messageFormat && pending.SequenceNumber == sequenceNumber)
                    {
                        pendingAcknowledgement = pending;
                    }
                }
                return pendingAcknowledgement;
            }
        }

        /// <summary>
        /// Runs on a thread-pool I/O thread. The finally block re-arms the receive on every path,
        /// including exceptions and the early return below, so a bad packet never stops reception.
        /// </summary>
        private void OnReceive(IAsyncResult ar)
        {
            SocketPacket receivePacket = (SocketPacket)ar.AsyncState;
            try
            {
                EndPoint epSender = new IPEndPoint(IPAddress.Any, 0);
                int BytesReceived = receivePacket.Socket.EndReceiveFrom(ar, ref epSender);
                Log.Info(string.Format("Received message from {0}", epSender.ToString()));

                // The buffer is reused for each receive, so only the first BytesReceived bytes
                // belong to this datagram.
                byte[] byteData = new byte[BytesReceived];
                Array.Copy(receivePacket.Buffer, byteData, BytesReceived);

                receivePacket.Message = Utility.ByteToHex(byteData);
                Log.Debug("Raw data: " + receivePacket.Message);

                // A null result still reaches the client-list update below.
                BaseMessage DecodedMessage = DecodeMessage(byteData, receivePacket.Message, (IPEndPoint)epSender, receivePacket.Socket);

                // Update clientList
                string ClinetIPaddress = ((IPEndPoint)epSender).Address.ToString();
                // Clients are keyed by IP address only, so senders on the same host with different
                // ports count once.
                if (m_clientList.Contains(ClinetIPaddress) == false)
                {
                    m_clientList.Add(ClinetIPaddress);
                    Log.Info(string.Format("-- {0} is online --", ClinetIPaddress));
                }
                
                // for now BCD works only with Image
                if (DecodedMessage != null && 
                    DecodedMessage.MessageFormat == MessageFormat.Odometer_Image_Continue)
                {
                    // Returning here still runs the finally block, so the next receive is armed.
                    if (0 == m_clientList.Count)
                    {
                        return;
                    }

                    // Back channel data is requested only once the received image size reaches the
                    // total length. The request runs inside this callback, so the next receive is
                    // armed up to bcdWaitLimit milliseconds later.
                    if (((ImageReportMessage)DecodedMessage).TotalImageLength == ((ImageReportMessage)DecodedMessage).ReceivedImageSize)
                    {
                        SendBwdChannelData(DecodedMessage.NodeID, DecodedMessage.TimeStamp, m_BCDWaitLimit);
                    }
                }
            }
            catch (Exception ex)
            {
                Log.Error(ex.ToString());
            }
            finally
            {
                BeginReceiveFrom(receivePacket);
            }
        }

        /// <summary>
        /// Disposes any existing socket, creates a new UDP socket bound to all local addresses on
        /// m_PortNumber, and starts receiving on a new SocketPacket. Holding lock(this) keeps
        /// SendMessage from using a socket that is being replaced.
        /// </summary>
        private void ResetSocket()
        {
            lock (this)
            {
                if (null != m_Socket)
                {
                    m_Socket.Dispose();
                    m_Socket = null;
                }

                m_Socket = new Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp);

                // Disabling this option stops an ICMP port-unreachable reply to an earlier send
                // from making the next receive fail with a connection reset.
                const int SIO_UDP_CONNRESET = -1744830452; //IOC_IN | IOC_VENDOR | 12
                if (Environment.OSVersion.Platform == PlatformID.Win32NT) // SIO_UDP_CONNRESET is Windows only; Mono throws
                    m_Socket.IOControl(SIO_UDP_CONNRESET, new byte[] { System.Convert.ToByte(false) }, null);

                IPEndPoint ipEndPoint = new IPEndPoint(IPAddress.Any, m_PortNumber);

                // Throws if the port is already in use. When called from CollectorThread, that
                // exception is logged and rethrown.
                m_Socket.Bind(ipEndPoint);

                SocketPacket theSocPkt = new SocketPacket(m_Socket);
                BeginReceiveFrom(theSocPkt);
            }
        }

        /// <summary>
        /// Polls every 50 ms, up to bcdWaitLimit/50 times, using integer division. Example: 1000
        /// gives 20 polls and 1020 also gives 20, while anything below 50 gives 0 polls and goes
        /// straight to the "No BCD Data" log. The first non-null payload ends the loop whether or
        /// not it is sent.
        /// </summary>
        private void SendBwdChannelData(int nodeID, System.DateTime refTime, int bcdWaitLimit = 1000)
        {
            try
            {
                LoRaBackChannelHandler.LoRaBackChannelHandler lbch = new LoRaBackChannelHandler.LoRaBackChannelHandler();

                bool IsUpperNode = false;
                string gatewayIP = string.Empty;

                var SleepTime = 50;
                var NumberOfSend = bcdWaitLimit/SleepTime;
                var Sent = false;

                // try to get backward channel data for bcdWaitLimit ms at 50 ms intervals
                for (int i = 0; i < NumberOfSend; i++)
                {
                    // The sleep comes before the first poll, so data is never fetched sooner than
                    // 50 ms after the image completes.
                    System.Threading.Thread.Sleep(SleepTime);

                    // gatewayIP and IsUpperNode are filled in through the ref parameters by the
                    // handler along with the payload.
                    byte[] dataOutStream = lbch.GetLoRaBackChannelData(nodeID, refTime, ref gatewayIP, ref IsUpperNode);

                    if (dataOutStream != null)
                    {
                        // set output buffer
                        if (m_dataOutStream != null)
                        {
                            m_dataOutStream = null;
                        }
                        m_dataOutStream = new byte[dataOutStream.Length];
                        Array.Copy(dataOutStream, m_dataOutStream, dataOutStream.Length);

                        var bcdType = m_dataOutStream[1]; // bcdType: not used, just for debugging

                        // Data is forwarded only when the handler marks the node as an upper node.
                        // Otherwise polling stops without sending.
                        if (IsUpperNode == true)
                        {
                            if (SendBwdOutStream(gatewayIP, ref m_dataOutStream) == true)
                            {
                                Sent = true;
                                Log.Debug(string.Format("BCD Sent Successfully after {0} ms", SleepTime * i));
                                break;
                            }
                            else
                            {
                                Log.Debug("Failed to Sent BCD");
                                break;
                            }
                        }
                        else
                        {
                            Log.Debug("Node DEV_EUI Not Correctly Set");
                            break;
                        }
                    }
                }
                if (!Sent)
                {
                    Log.Debug(string.Format("No BCD Data after {0} ms", SleepTime * NumberOfSend));
                }
            }
            catch (Exception ex)
            {
                Log.Fatal(string.Format("Exception in writing BCD {0}", ex.Message));
            }
        }

        /// <summary>
        /// Returns true as soon as the send is queued, not when it is delivered. A gateway string
        /// that IPAddress.Parse rejects, or a BeginSendTo failure, makes it return false. The
        /// destination port is the same port the collector listens on.
        /// </summary>
        private bool SendBwdOutStream(string gatewayIP, ref byte[] data)
        {
            bool success = false;

            try
            {
                Log.Info(string.Format("Data Sent to GW: {0}", gatewayIP));
                Log.Info(string.Format("Output Buffer:  {0}", Utility.ByteToHex(data)));
                
                IPEndPoint ep = new IPEndPoint(IPAddress.Parse(gatewayIP), m_PortNumber);
                m_Socket.BeginSendTo(data, 0, data.Length, SocketFlags.None, ep, new AsyncCallback(SendData), null);

                success = true;

            }
            catch
            {
                success = false;
            }

            return success;
        }

        /// <summary>
        /// Completion callback for the asynchronous send. Failures are only logged and never reach
        /// SendBwdChannelData.
        /// </summary>
        private void SendData(IAsyncResult asyncResult)
        {
            try
            {
                m_Socket.EndSend(asyncResult);
            }
            catch (Exception ex)
            {
                Log.Error(string.Format("SendData Error: {0}", ex.Message));
            }
        }

        /// <summary>
        /// Sets the port and binds the socket, then creates the client list, then parks until Stop.
        /// Any failure is logged and rethrown; because it is unhandled on this thread, it also
        /// reaches CurrentDomain_UnhandledException.
        /// </summary>
        private void CollectorThread(object portNumber)
        {
            try
            {
                Thread.CurrentThread.Name = "CollectorThread";

                m_PortNumber = (int)portNumber;

                ResetSocket();

                m_clientList = new ArrayList();

                // All receiving happens in socket callbacks, so after this point the thread only
                // waits.
                m_WaitEvent.WaitOne();
            }
            catch (Exception x)
            {
                Log.Error(x.ToString());
                throw;
            }
        }

        /// <summary>
        /// Each event accessor combines or removes delegates on the private field that the matching
        /// On... helper invokes.
        /// </summary>
        public event NullMessageReceivedHandler NullMessageReceived
        {
            add
            {
                m_NullMessageReceivedEvent += value;
            }
            remove
            {
                m_NullMessageReceivedEvent -= value;
            }
        }

        public event ReportMessageReceivedHandler ReportMessageReceived
        {
            add
            {
                m_ReportMessageReceivedEvent += value;
            }
            remove
            {
                m_ReportMessageReceivedEvent -= value;
            }
        }

        public event WTRReportMessageReceivedHandler WTRReportMessageReceived
        {
            add
            {
                m_WTRReportMessageReceivedEvent += value;
            }
            remove
            {
                m_WTRReportMessageReceivedEvent -= value;
            }
        }

        public event ExtendedReportMessageReceivedHandler ExtendedReportMessageReceived
        {
            add
            {
                m_ExtendedReportMessageReceivedEvent += value;
            }
            remove
            {
                m_ExtendedReportMessageReceivedEvent -= value;
            }
        }

        public event ImageReportMessageReceivedHandler ImageReportMessageReceived
        {
            add
            {
                m_ImageReportMessageReceivedEvent += value;
            }
            remove
            {
                m_ImageReportMessageReceivedEvent -= value;
            }
        }

        public event ExtendedWTRReportMessageReceivedHandler ExtendedWTRReportMessageReceived
        {
            add
            {
                m_ExtendedWTRReportMessageReceivedEvent += value;
            }
            remove
            {
                m_ExtendedWTRReportMessageReceivedEvent -= value;
            }
        }

        public event ModbusTransformerDataMessageReceivedHandler ModbusTransformerDataMessageReceived
        {
            add
            {
                m_ModbusTransformerDataMessageReceivedEvent += value;
            }
            remove
            {
                m_ModbusTransformerDataMessageReceivedEvent -= value;
            }
        }

        public event GroupMessageReceivedHandler GroupMessageReceived
        {
            add
            {
                m_GroupMessageReceivedEvent += value;
            }
            remove
            {
                m_GroupMessageReceivedEvent -= value;
            }
        }

        public event GenericMessageReceivedHandler GenericMessageReceived
        {
            add
            {
                m_GenericMessageReceivedEvent += value;
            }
            remove
            {
                m_GenericMessageReceivedEvent -= value;
            }
        }
    }
}
