/*
 * Runs a UDP data collector as a Windows service and opens an IPC remoting endpoint beside it.
 * OnStart first registers the IPC channel and a singleton DataServer type. It then attaches one
 * handler per message kind to a DataCollector before starting it on a UDP port taken from
 * settings. Each handler logs the arrival, reads the diagnostic flag from the registry and writes
 * readings through stored procedures on a new data context, choosing the procedure by message
 * Version; image fragments go to files instead. OnStop stops the collector and then removes the
 * channel.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Diagnostics;
using System.ServiceProcess;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Ipc;
using System.Net;
using System.IO;
using LoRaDataCollector;

namespace LoRaDataCollectorService
{
	/// <summary>
	/// Runs under the service control manager through the ServiceBase overrides, or is started
	/// directly through the public Start method.
	/// </summary>
	public class DataService : System.ServiceProcess.ServiceBase
	{
		/// <summary>
		/// Set in OnStart and passed to UnregisterChannel in OnStop; it stays null until OnStart
		/// runs.
		/// </summary>
		private IpcChannel  m_IpcChannel = null;
		/// <summary>
		/// Created in OnStart, and both SendMessage and OnStop dereference it, so neither may be
		/// called before OnStart.
		/// </summary>
		private DataCollector m_Collector = null;
		/// <summary>
		/// Released only by Dispose; InitializeComponent leaves it null, which is why Dispose
		/// checks it before use.
		/// </summary>
		private System.ComponentModel.IContainer components = null;

		public DataService()
		{
			InitializeComponent();
		}

		/// <summary>
		/// Runs the same startup path the service control manager would, passing null for args,
		/// which OnStart never reads.
		/// </summary>
		public void Start()
		{
			this.OnStart(null);
		}
		
		protected override void OnStart(string[] args)
		{
			// The port name, together with the object URI registered below, forms the address
			// clients connect to; the other two entries set the group allowed to open the port and
			// turn exclusive address use off.
			IDictionary portProperties = new Hashtable();
			portProperties["portName"] = "LoRaDataCollectorService";
			portProperties["authorizedGroup"] = "EVERYONE";
			portProperties["exclusiveAddressUse"] = false;
			
			// Binary formatting is used on both the client and the server sink; on the server side
			// deserialization is limited to TypeFilterLevel.Low, so only the types that level
			// allows cross the channel.
			BinaryClientFormatterSinkProvider inSinkProvider = new BinaryClientFormatterSinkProvider();
			BinaryServerFormatterSinkProvider outSinkProvider = new BinaryServerFormatterSinkProvider();
			outSinkProvider.TypeFilterLevel = 
				System.Runtime.Serialization.Formatters.TypeFilterLevel.Low;
			m_IpcChannel = new IpcChannel(portProperties, inSinkProvider, outSinkProvider);
			// The second argument false registers the channel with ensureSecurity turned off.
			ChannelServices.RegisterChannel(m_IpcChannel, false);
			RemotingConfiguration.ApplicationName = "LoRaDataCollectorService";
			// Singleton mode means every remote client shares one DataServer instance, reached
			// through the object URI given here.
			RemotingConfiguration.RegisterWellKnownServiceType(
				typeof(DataServer), 
				"LoRaDataCollector", 
				WellKnownObjectMode.Singleton);

			// Handlers are attached before Start so that every event the collector raises after it
			// begins listening already has a subscriber; each event goes to the matching method
			// below.
			m_Collector = new DataCollector();
			m_Collector.ReportMessageReceived += new ReportMessageReceivedHandler(m_Collector_ReportMessageReceived);
			m_Collector.WTRReportMessageReceived += new WTRReportMessageReceivedHandler(m_Collector_WTRReportMessageReceived);
			m_Collector.ExtendedReportMessageReceived += new ExtendedReportMessageReceivedHandler(m_Collector_ExtendedReportMessageReceived);
			m_Collector.ImageReportMessageReceived += new ImageReportMessageReceivedHandler(m_Collector_ImageReportMessageReceived);
			m_Collector.ExtendedWTRReportMessageReceived += new ExtendedWTRReportMessageReceivedHandler(m_Collector_ExtendedWTRReportMessageReceived);
			m_Collector.ModbusTransformerDataMessageReceived += new ModbusTransformerDataMessageReceivedHandler(m_Collector_ModbusTransformerDataMessageReceived);
			m_Collector.GroupMessageReceived += new GroupMessageReceivedHandler(m_Collector_GroupMessageReceived);
			m_Collector.GenericMessageReceived += new GenericMessageReceivedHandler(m_Collector_GenericMessageReceived);
			// The UDP port and the wait limit in milliseconds are read from application settings
			// only at this point, so changing them takes a restart.
			m_Collector.Start(Properties.Settings.Default.UDPPort, Properties.Settings.Default.BCDWaitLimitInMilliseconds);
		}

		protected override void OnStop()
		{
			// The collector is stopped before the channel is removed; both fields are set only by
			// OnStart, so calling this without it throws a NullReferenceException.
			m_Collector.Stop();
			ChannelServices.UnregisterChannel(m_IpcChannel);
		}

        /// <summary>
        /// Writes one entry to the Application event log under the service's source name, building
        /// a new EventLog object on each call so no handle is kept between calls.
        /// </summary>
        private void LogEvent(string message, EventLogEntryType entryType)
        {
            EventLog eventLog = new EventLog();
            eventLog = new System.Diagnostics.EventLog();
            eventLog.Source = "LoRaDataCollectorService";
            eventLog.Log = "Application";
            eventLog.WriteEntry(message, entryType);
        }

		/// <summary>
		/// Hands the text and destination straight to the collector, relying on m_Collector having
		/// been created by OnStart.
		/// </summary>
		public void SendMessage(string messageStr, IPEndPoint remoteEndPoint)
		{
			m_Collector.SendMessage(messageStr, remoteEndPoint);
		}

		/// <summary>
		/// Stores one reading per plain report. Below Version 30 the raw Reading is cast to float;
		/// from 30 on, EngReading is stored with its UnitStr. For example, Version 29 calls
		/// sp_InsertTALVITRAData and Version 30 calls sp_InsertTALVITRAData_ENG.
		/// </summary>
		public void m_Collector_ReportMessageReceived(ReportMessage reportMessage)
		{
			try
			{
				Log.Info(string.Format("{0} message from node {1} at {2}.", reportMessage.MessageFormat.ToString(), reportMessage.NodeID, reportMessage.TimeStamp));

				// Read from the registry on every message, so a change to DiagnosticInfo takes
				// effect without a restart; only a value of exactly 1 turns the flag on.
				bool enableDiagnosticFlag = Utility.GetRegistryValue("DiagnosticInfo") == 1;
				// The procedure returns its result through this ref argument, which starts as
				// false. The check below fires only when the value comes back false, not when it
				// is true or null, because a null bool? does not equal false.
				bool? ret = false;
				// A new data context per message means no state carries from one message to the
				// next.
				DataCollectorDataContext context = new DataCollectorDataContext();

				if (reportMessage.Version < 30)
				{
					context.sp_InsertTALVITRAData(reportMessage.TimeStamp,
											 reportMessage.NodeID,
											 (float)reportMessage.Reading,
											 enableDiagnosticFlag,
											 reportMessage.Sequence,
											 reportMessage.RSSI,
											 reportMessage.RXPercent,
                                             ref ret);
				}
				else
				{
					context.sp_InsertTALVITRAData_ENG(reportMessage.TimeStamp,
												 reportMessage.NodeID,
												 reportMessage.EngReading,
												 enableDiagnosticFlag,
												 reportMessage.Sequence,
												 reportMessage.RSSI,
												 reportMessage.RXPercent,
												 reportMessage.UnitStr,
                                                 ref ret);
				}

				// A false result means the node ID matched nothing; the message is logged with
				// both the raw ID and its GetLoRaNodeID_NewScheme form and is otherwise dropped.
				if (ret == false)
				{
					Log.Info(string.Format("Node ID {0}:{1} does not exist in the database.", reportMessage.NodeID, Utility.GetLoRaNodeID_NewScheme(reportMessage.NodeID)));
				}
			}
			catch (Exception ex)
			{
				// Any failure, database errors included, is logged with the message format and the
				// full exception text and then swallowed, so the collector goes on delivering
				// later messages.
				Log.Error(string.Format("Error on {0} Message Receiving: {1}", reportMessage.MessageFormat.ToString(), ex.ToString()));
			}
		}

		/// <summary>
		/// Follows the plain report flow but also stores Battery, Temperature and the three error
		/// values. The Version 30 split chooses between sp_InsertTALVITRADataExtended with a float
		/// Reading and its _ENG form with EngReading and UnitStr.
		/// </summary>
		public void m_Collector_ExtendedReportMessageReceived(ExtendedReportMessage extendedReportMessage)
		{
			try
			{
				Log.Info(string.Format("{0} message from node {1} at {2}.", extendedReportMessage.MessageFormat.ToString(), extendedReportMessage.NodeID, extendedReportMessage.TimeStamp));

				bool enableDiagnosticFlag = Utility.GetRegistryValue("DiagnosticInfo") == 1;
				bool? ret = false;
				DataCollectorDataContext context = new DataCollectorDataContext();

				if (extendedReportMessage.Version < 30)
				{
					context.sp_InsertTALVITRADataExtended(extendedReportMessage.TimeStamp,
													 extendedReportMessage.NodeID,
													 (float)extendedReportMessage.Reading,
													 extendedReportMessage.Battery,
													 extendedReportMessage.Temperature,
													 extendedReportMessage.Error1,
													 extendedReportMessage.Error2,
													 extendedReportMessage.Error3,
													 enableDiagnosticFlag,
													 extendedReportMessage.Sequence,
													 extendedReportMessage.RSSI,
													 extendedReportMessage.RXPercent,
                                                     ref ret);
				}
				else
				{
					context.sp_InsertTALVITRADataExtended_ENG(extendedReportMessage.TimeStamp,
														 extendedReportMessage.NodeID,
														 extendedReportMessage.EngReading,
														 extendedReportMessage.Battery,
														 extendedReportMessage.Temperature,
														 extendedReportMessage.Error1,
														 extendedReportMessage.Error2,
														 extendedReportMessage.Error3,
														 enableDiagnosticFlag,
														 extendedReportMessage.Sequence,
														 extendedReportMessage.RSSI,
														 extendedReportMessage.RXPercent,
														 extendedReportMessage.UnitStr,
                                                         ref ret);
				}

				if (ret == false)
				{
					Log.Info(string.Format("Node ID {0}:{1} does not exist in the database.", extendedReportMessage.NodeID, Utility.GetLoRaNodeID_NewScheme(extendedReportMessage.NodeID)));
				}
			}
			catch (Exception ex)
			{
				Log.Error(string.Format("Error on {0} Message Receiving: {1}", extendedReportMessage.MessageFormat.ToString(), ex.ToString()));
			}
		}

        /// <summary>
        /// Saves an image fragment's bytes to a file in the ImageFolder setting instead of the
        /// database, naming it with Utility.GetFragmentImageFileName.
        /// </summary>
        public void m_Collector_ImageReportMessageReceived(ImageReportMessage imageReportMessage)
        {
            // The setting is read before the try block, so a failure while reading it is not
            // logged by this handler's catch.
            string path = Properties.Settings.Default.ImageFolder;

            try
            {
                Log.Info(string.Format("{0} message from node {1}:{2} at {3}.", imageReportMessage.MessageFormat.ToString(), imageReportMessage.NodeID, Utility.GetLoRaNodeID_NewScheme(imageReportMessage.NodeID), imageReportMessage.TimeStamp));

                // Path.Combine with a single element returns that element, so this checks for and
                // creates the configured folder itself; CreateDirectory also builds any missing
                // parent folders.
                if (!System.IO.Directory.Exists(System.IO.Path.Combine(new string[] { path })))
                {
                    System.IO.Directory.CreateDirectory(System.IO.Path.Combine(new string[] { path }));
                }

                string fileName = Utility.GetFragmentImageFileName(imageReportMessage);
                // A fragment request starts a fresh image for the node, so every file whose name
                // begins with the node ID plus an underscore is deleted first. For node 42 this
                // removes 42_a but keeps 420_a, because the underscore ends the match.
                if (imageReportMessage.MessageFormat == MessageFormat.IMAGE_FRAGMENT_REQUEST)
                {
                    DirectoryInfo dir = new DirectoryInfo(System.IO.Path.Combine(new string[] { path }));
                    // EnumerateFiles lists only the top folder, so files in subfolders are never
                    // deleted.
                    foreach (System.IO.FileInfo file in dir.EnumerateFiles())
                    {
                        if (file.Name.StartsWith(imageReportMessage.NodeID.ToString() + "_"))
                            file.Delete();
                    }
                }
                // WriteAllBytes creates the file or replaces one of the same name, writing only
                // the bytes in PayloadOnly.
                System.IO.File.WriteAllBytes(System.IO.Path.Combine(path, fileName), imageReportMessage.PayloadOnly);
            }
            catch (Exception ex)
            {
                Log.Error(string.Format("Error on {0} Message Receiving: {1}", imageReportMessage.MessageFormat.ToString(), ex.ToString()));
            }
        }

        /// <summary>
        /// Handles a report that can carry up to two channels. The first channel is always stored
        /// under NodeID; when NumOfChannels is 2, the second is stored under Second_NodeID with the
        /// same timestamp, battery, sequence and signal values.
        /// </summary>
        public void m_Collector_WTRReportMessageReceived(WTRReportMessage wtrReportMessage)
        {
            try
            {
                Log.Info(string.Format("{0} message from device {1} and at {2}.", wtrReportMessage.MessageFormat.ToString(), wtrReportMessage.NodeID, wtrReportMessage.TimeStamp));

                bool enableDiagnosticFlag = Utility.GetRegistryValue("DiagnosticInfo") == 1;
                bool? ret = false;
                DataCollectorDataContext context = new DataCollectorDataContext();

                // Below Version 30 the float Reading goes through the basic procedure with no
                // battery value; from 30 on, the extended _ENG procedure gets Battery, and the
                // temperature and three error slots are passed as zero.
                if (wtrReportMessage.Version < 30)
                {
                    context.sp_InsertTALVITRAData(wtrReportMessage.TimeStamp,
                                             wtrReportMessage.NodeID,
                                             (float)wtrReportMessage.Reading,
                                             enableDiagnosticFlag,
                                             wtrReportMessage.Sequence,
                                             wtrReportMessage.RSSI,
                                             wtrReportMessage.RXPercent,
                                             ref ret);
                }
                else
                {
                    context.sp_InsertTALVITRADataExtended_ENG(wtrReportMessage.TimeStamp,
                                                         wtrReportMessage.NodeID,
                                                         wtrReportMessage.EngReading,
                                                         wtrReportMessage.Battery,
                                                         (byte)0,
                                                         (byte)0,
                                                         (byte)0,
                                                         (byte)0,
                                                         enableDiagnosticFlag,
                                                         wtrReportMessage.Sequence,
                                                         wtrReportMessage.RSSI,
                                                         wtrReportMessage.RXPercent,
                                                         wtrReportMessage.UnitStr,
                                                         ref ret);
                }

                if (ret == false)
                {
                    Log.Info(string.Format("Node ID {0}:{1} does not exist in the database.", wtrReportMessage.NodeID, Utility.GetLoRaNodeID_NewScheme(wtrReportMessage.NodeID)));
                }

                // With NumOfChannels below 2 nothing more is stored. With 3 or more, the first
                // channel's row is already written when NotSupportedException is thrown; the catch
                // logs it and no further channels are stored.
                if (wtrReportMessage.NumOfChannels == 2)
                {
                    if (wtrReportMessage.Version < 30)
                    {
                        context.sp_InsertTALVITRAData(wtrReportMessage.TimeStamp,
                                                 wtrReportMessage.Second_NodeID,
                                                 (float)wtrReportMessage.Second_Reading,
                                                 enableDiagnosticFlag,
                                                 wtrReportMessage.Sequence,
                                                 wtrReportMessage.RSSI,
                                                 wtrReportMessage.RXPercent,
                                                 ref ret);
                    }
                    else
                    {
                        context.sp_InsertTALVITRADataExtended_ENG(wtrReportMessage.TimeStamp,
                                                             wtrReportMessage.Second_NodeID,
                                                             wtrReportMessage.Second_EngReading,
                                                             wtrReportMessage.Battery,
                                                             (byte)0,
                                                             (byte)0,
                                                             (byte)0,
                                                             (byte)0,
                                                             enableDiagnosticFlag,
                                                             wtrReportMessage.Sequence,
                                                             wtrReportMessage.RSSI,
                                                             wtrReportMessage.RXPercent,
                                                             wtrReportMessage.UnitStr,
                                                             ref ret);
                    }

                    // ret now holds the value left by the second call, so this check reports on
                    // Second_NodeID only.
                    if (ret == false)
                    {
                        Log.Info(string.Format("Node ID {0}:{1} does not exist in the database.", wtrReportMessage.Second_NodeID, Utility.GetLoRaNodeID_NewScheme(wtrReportMessage.Second_NodeID)));
                    }
                }
                else if (wtrReportMessage.NumOfChannels >= 3)
                {
                    throw new NotSupportedException("More than two channels are not supported.");
                }
            }
            catch (Exception ex)
            {
                Log.Error(string.Format("Error on {0} Message Receiving: {1}", wtrReportMessage.MessageFormat.ToString(), ex.ToString()));
            }
        }

        /// <summary>
        /// Like the channel report handler, but each row also carries Temperature and the three
        /// error values; both channels share those values, and only the node ID and reading differ.
        /// </summary>
        public void m_Collector_ExtendedWTRReportMessageReceived(ExtendedWTRReportMessage extendedWTRReportMessage)
        {
            try
            {
                Log.Info(string.Format("{0} message from device {1} at {2}.", extendedWTRReportMessage.MessageFormat.ToString(), extendedWTRReportMessage.NodeID, extendedWTRReportMessage.TimeStamp));

                bool enableDiagnosticFlag = Utility.GetRegistryValue("DiagnosticInfo") == 1;
                bool? ret = false;
                DataCollectorDataContext context = new DataCollectorDataContext();

                if (extendedWTRReportMessage.Version < 30)
                {
                    context.sp_InsertTALVITRADataExtended(extendedWTRReportMessage.TimeStamp,
                                                     extendedWTRReportMessage.NodeID,
                                                     (float)extendedWTRReportMessage.Reading,
                                                     extendedWTRReportMessage.Battery,
                                                     extendedWTRReportMessage.Temperature,
                                                     extendedWTRReportMessage.Error1,
                                                     extendedWTRReportMessage.Error2,
                                                     extendedWTRReportMessage.Error3,
                                                     enableDiagnosticFlag,
                                                     extendedWTRReportMessage.Sequence,
                                                     extendedWTRReportMessage.RSSI,
                                                     extendedWTRReportMessage.RXPercent,
                                                     ref ret);
                }
                else
                {
                    context.sp_InsertTALVITRADataExtended_ENG(extendedWTRReportMessage.TimeStamp,
                                                         extendedWTRReportMessage.NodeID,
                                                         extendedWTRReportMessage.EngReading,
                                                         extendedWTRReportMessage.Battery,
                                                         extendedWTRReportMessage.Temperature,
                                                         extendedWTRReportMessage.Error1,
                                                         extendedWTRReportMessage.Error2,
                                                         extendedWTRReportMessage.Error3,
                                                         enableDiagnosticFlag,
                                                         extendedWTRReportMessage.Sequence,
                                                         extendedWTRReportMessage.RSSI,
                                                         extendedWTRReportMessage.RXPercent,
                                                         extendedWTRReportMessage.UnitStr,
                                                         ref ret);
                }

                if (ret == false)
                {
                    Log.Info(string.Format("Node ID {0}:{1} does not exist in the database.", extendedWTRReportMessage.NodeID, Utility.GetLoRaNodeID_NewScheme(extendedWTRReportMessage.NodeID)));
                }

                // The channel count rules match the channel report handler: 2 adds a row for
                // Second_NodeID, and 3 or more throws after the first row is stored.
                if (extendedWTRReportMessage.NumOfChannels == 2)
                {
                    if (extendedWTRReportMessage.Version < 30)
                    {
                        context.sp_InsertTALVITRADataExtended(extendedWTRReportMessage.TimeStamp,
                                                         extendedWTRReportMessage.Second_NodeID,
                                                         (float)extendedWTRReportMessage.Second_Reading,
                                                         extendedWTRReportMessage.Battery,
                                                         extendedWTRReportMessage.Temperature,
                                                         extendedWTRReportMessage.Error1,
                                                         extendedWTRReportMessage.Error2,
                                                         extendedWTRReportMessage.Error3,
                                                         enableDiagnosticFlag,
                                                         extendedWTRReportMessage.Sequence,
                                                         extendedWTRReportMessage.RSSI,
                                                         extendedWTRReportMessage.RXPercent,
                                                         ref ret);
                    }
                    else
                    {
                        context.sp_InsertTALVITRADataExtended_ENG(extendedWTRReportMessage.TimeStamp,
                                                             extendedWTRReportMessage.Second_NodeID,
                                                             extendedWTRReportMessage.Second_EngReading,
                                                             extendedWTRReportMessage.Battery,
                                                             extendedWTRReportMessage.Temperature,
                                                             extendedWTRReportMessage.Error1,
                                                             extendedWTRReportMessage.Error2,
                                                             extendedWTRReportMessage.Error3,
                                                             enableDiagnosticFlag,
                                                             extendedWTRReportMessage.Sequence,
                                                             extendedWTRReportMessage.RSSI,
                                                             extendedWTRReportMessage.RXPercent,
                                                             extendedWTRReportMessage.UnitStr,
                                                             ref ret);
                    }

                    if (ret == false)
                    {
                        Log.Info(string.Format("Node ID {0}:{1} does not exist in the database.", extendedWTRReportMessage.Second_NodeID, Utility.GetLoRaNodeID_NewScheme(extendedWTRReportMessage.Second_NodeID)));
                    }
                }
                else if (extendedWTRReportMessage.NumOfChannels >= 3)
                {
                    throw new NotSupportedException("More than two channels are not supported.");
                }
            }
            catch (Exception ex)
            {
                Log.Error(string.Format("Error on {0} Message Receiving: {1}", extendedWTRReportMessage.MessageFormat.ToString(), ex.ToString()));
            }
        }

        /// <summary>
        /// Stores one row per register, and only for the MODBUS_TRANSFORMER_DATA_INT and
        /// MODBUS_TRANSFORMER_DATA_FLOAT formats; any other format is logged and nothing is stored.
        /// </summary>
        public void m_Collector_ModbusTransformerDataMessageReceived(ModbusTransformerDataMessage modbusTransformerDataMessage)
        {
            try
            {
                Log.Info(string.Format("{0} message from device {1} at {2}.", modbusTransformerDataMessage.MessageFormat.ToString(), modbusTransformerDataMessage.NodeID, modbusTransformerDataMessage.TimeStamp));

                bool enableDiagnosticFlag = Utility.GetRegistryValue("DiagnosticInfo") == 1;

                if (modbusTransformerDataMessage.MessageFormat == MessageFormat.MODBUS_TRANSFORMER_DATA_INT)
                {
                    DataCollectorDataContext context = new DataCollectorDataContext();
                    // Register i is stored under NodeID + i. With NodeID 100 and NumOfRegisters 3,
                    // numbers 100, 101 and 102 each become a database ID through
                    // GetLoRaDBNodeID_NewScheme with the fixed leading fields "0","0","1","0","0".
                    // If the value array holds fewer entries, indexing throws, the catch logs it,
                    // and the rows already written stay stored.
                    for (int i = 0; i < modbusTransformerDataMessage.NumOfRegisters; i++)
                    {
                        // ret is reset for each register so that one register's result never
                        // carries over to the next.
                        bool? ret = false;
                        int registerNodeID = modbusTransformerDataMessage.NodeID + i;
                        int dbNodeID = Utility.GetLoRaDBNodeID_NewScheme("0", "0", "1", "0", "0", registerNodeID.ToString());
                        // Integer values are cast to float. Battery, sequence and signal values
                        // repeat on every row, temperature and errors are zero, and no unit string
                        // is passed.
                        context.sp_InsertTALVITRADataExtended_ENG(modbusTransformerDataMessage.TimeStamp,
                                                             dbNodeID,
                                                             (float)modbusTransformerDataMessage.EngReadingIntArray[i],
                                                             modbusTransformerDataMessage.Battery,
                                                             (byte)0,
                                                             (byte)0,
                                                             (byte)0,
                                                             (byte)0,
                                                             enableDiagnosticFlag,
                                                             modbusTransformerDataMessage.Sequence,
                                                             modbusTransformerDataMessage.RSSI,
                                                             modbusTransformerDataMessage.RXPercent,
                                                             null,
                                                             ref ret);

                        if (ret == false)
                        {
                            // The log shows the register's raw number and the scheme form of the
                            // converted database ID.
                            Log.Info(string.Format("Node ID {0}:{1} does not exist in the database.", modbusTransformerDataMessage.NodeID + i, Utility.GetLoRaNodeID_NewScheme(dbNodeID)));
                        }
                    }
                }
                else if (modbusTransformerDataMessage.MessageFormat == MessageFormat.MODBUS_TRANSFORMER_DATA_FLOAT)
                {
                    DataCollectorDataContext context = new DataCollectorDataContext();
                    for (int i = 0; i < modbusTransformerDataMessage.NumOfRegisters; i++)
                    {
                        bool? ret = false;
                        int registerNodeID = modbusTransformerDataMessage.NodeID + i;
                        int dbNodeID = Utility.GetLoRaDBNodeID_NewScheme("0", "0", "1", "0", "0", registerNodeID.ToString());
                        // Differs from the integer branch only in passing EngReadingFloatArray
                        // values directly, with no cast.
                        context.sp_InsertTALVITRADataExtended_ENG(modbusTransformerDataMessage.TimeStamp,
                                                             dbNodeID,
                                                             modbusTransformerDataMessage.EngReadingFloatArray[i],
                                                             modbusTransformerDataMessage.Battery,
                                                             (byte)0,
                                                             (byte)0,
                                                             (byte)0,
                                                             (byte)0,
                                                             enableDiagnosticFlag,
                                                             modbusTransformerDataMessage.Sequence,
                                                             modbusTransformerDataMessage.RSSI,
                                                             modbusTransformerDataMessage.RXPercent,
                                                             null,
                                                             ref ret);

                        if (ret == false)
                        {
                            Log.Info(string.Format("Node ID {0}:{1} does not exist in the database.", modbusTransformerDataMessage.NodeID + i, Utility.GetLoRaNodeID_NewScheme(dbNodeID)));
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Log.Error(string.Format("Error on {0} Message Receiving: {1}", modbusTransformerDataMessage.MessageFormat.ToString(), ex.ToString()));
            }
        }

		/// <summary>
		/// Group messages are only logged; nothing is stored.
		/// </summary>
		public void m_Collector_GroupMessageReceived(GroupMessage groupMessage)
		{
			try
			{
				Log.Info(string.Format("{0} message from {1} at {2}.", groupMessage.MessageFormat.ToString(), groupMessage.NodeID, groupMessage.TimeStamp));
			}
			catch (Exception ex)
			{
				Log.Error(string.Format("Error on {0} Message Receiving: {1}", groupMessage.MessageFormat.ToString(), ex.ToString()));
			}
        }

        /// <summary>
        /// Generic messages are only logged too; the try keeps a failure while building the log
        /// line from escaping into the collector.
        /// </summary>
        public void m_Collector_GenericMessageReceived(GenericMessage genericMessage)
        {
            try
            {
                Log.Info(string.Format("{0} message from {1} at {2}.", genericMessage.MessageFormat.ToString(), genericMessage.NodeID, genericMessage.TimeStamp));
            }
            catch (Exception ex)
            {
                Log.Error(string.Format("Error on {0} Message Receiving: {1}", genericMessage.MessageFormat.ToString(), ex.ToString()));
            }
        }
            /// <summary> 
            /// Clean up any resources being used.
            /// </summary>
            protected override void Dispose(bool disposing)
		{
			// Components are released only on explicit disposal, not when called from a finalizer.
			if (disposing)
			{
				if (components != null)
				{
					components.Dispose();
				}
			}
			// The base call runs in every case so ServiceBase releases its own resources.
			base.Dispose(disposing);
		}

		#region Component Designer generated code
		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			// 
			// DataService
			// 
			this.ServiceName = "LoRaDataCollectorService";
		}
		#endregion
	}
}
