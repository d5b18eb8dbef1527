using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Entity;
using System.Data.Entity.Infrastructure;
using System.Linq;
using System.Net;
using System.Threading.Tasks;
using System.Web.Http;
using System.Web.Http.Description;
using PelvaRen.Dtos;
using PelvaRen.Models;
using System.Net.Http.Headers;
using Newtonsoft.Json;
using System.Net.Http;
using System.Net.NetworkInformation;
using System.ServiceProcess;
using System.Security.Cryptography;
using System.IO;



namespace PelvaRen.Controllers
{
	public partial class TALVITRALoRaNodeDataController : ApiController
	{
		private TALVITRADataContext db = new TALVITRADataContext();

		/// <summary>
		/// Gets the LoRa TALVITRA readings, joined with their diagnostics, ordered by timestamp
		/// </summary>
		/// <param name="startDateTime"> The start date you want to have readings returned </param>
		/// <param name="endDateTime"> The end date you want to have readings returned</param>
		/// <returns> Returns the readings (datetime, nodeid, reading and sequence) within the date range </returns>
		public IQueryable<TALVITRALoRaNodeDataDto> GetTALVITRAReadings_EngValue(DateTime startDateTime, DateTime endDateTime)
		{
			var allTALVITRABasicData = from r in db.Readings_EngValue
														join d in db.Diagnostic
														on new { r.NodeID, r.Timestamp } equals new { d.NodeID, d.Timestamp }
														select new { r, d };

			var allLorawanData = allTALVITRABasicData.Where(c => c.r.NodeDetail.Contains("LoRa") &&
									(c.r.Timestamp >= startDateTime && c.r.Timestamp <= endDateTime)).OrderBy(c => c.r.Timestamp);

			return from o in allLorawanData
						 select new TALVITRALoRaNodeDataDto()
						 {
							 TimeStamp = o.r.Timestamp,
							 NodeID = o.r.NodeID,
							 Reading = o.r.Reading,
							 Sequence = o.d.Sequence,
						 };
		}
		/// <summary>
		/// Class used to return the most recent reading grouped only by NodeID for the Mobile App
		/// </summary>
		/// <param name="node_id"> The Node_ID of the gateway </param>
		/// <param name="group_id">The Part_ID of the gateway,  which corresponds to the group_id of the enterprise </param>
		/// <param name="startDateTime">The startime you want to have reading returned for</param>
		/// <param name="endDateTime">The end timeyou want to have readings returned for</param>
		/// <returns> Node_ID, TimeStamp, ReadingHz </returns>
		[ResponseType(typeof(TALVITRALoRaNodeDataDto))]
		public async Task<IHttpActionResult> GetTALVITRAReadings_EngValue(int node_id, int group_id, DateTime startDateTime, DateTime endDateTime)
		{
      var part_id = group_id;
      var sub_list = await APIController.RecurseSF(part_id);
      sub_list.Add(part_id);

      var all_nodes = db.Nodes;
      var nodes_lorawan = all_nodes.Where(n => n.NodeDetail.Contains("LoRa"));
      var nodes_lorawan_sub = nodes_lorawan.Where(n => sub_list.Contains(n.Part_ID) && n.Node_ID == node_id);

      var readings_all = db.Readings_EngValue;
			var diagnostics_all = db.Diagnostic;
			var readings = readings_all.Where(c => c.Timestamp >= startDateTime && c.Timestamp <= endDateTime);
			var readings_join = from r in readings
													join d in diagnostics_all
													on new { r.NodeID, r.Timestamp } equals new { d.NodeID, d.Timestamp }

													select new { r, d };
			var readings_lorawan = readings_join.Where(c => c.r.NodeDetail.Contains("LoRa"));
      var readings_lorawan_sub = readings_lorawan.Where(c => sub_list.Contains(c.r.Part_ID));
      var readings_node = readings_lorawan_sub.Where(c => c.r.NodeID == node_id);
			var readings_sort = readings_node.OrderByDescending(i => i.r.Timestamp);

			return Ok(await readings_sort.Select( c => new TALVITRALoRaNodeDataDto()
			{
				TimeStamp = c.r.Timestamp,
				NodeID = c.r.NodeID,
				Reading = c.r.Reading,
				Sequence = c.d.Sequence,
			}).ToListAsync());
		}
		/// <summary>
		/// Class used to return the most recent reading grouped only by NodeID for the Mobile App
		/// </summary>
		/// <param name="group_id">The Part_ID of the gateway,  which corresponds to the group_id of the enterprise</param>
		/// <returns> Node_ID, TimeStamp, ReadingHz </returns>
		[ResponseType(typeof(TALVITRALoRaNodeStatusDto))]
		public async Task<IHttpActionResult> GetTALVITRAReadings_EngValue(int group_id, DateTime startDateTime, DateTime endDateTime)
		{
      var part_id = group_id;
      var sub_list = await APIController.RecurseSF(part_id);
      sub_list.Add(part_id);

      var all_nodes = db.Nodes;
			//See what the LOWEST sampling rate assign to this gateway is (for interval to check against to see if a node is "up" or not)
			Func<IEnumerable<short>, short> getLowest = items =>
			{
					using (var enumerator = items.GetEnumerator())
					{
							if (!enumerator.MoveNext())
							{
									throw new ArgumentOutOfRangeException("items", "Sequence is empty: NodeLora.getLowest");
							}
							var lowestSampleRate = enumerator.Current;

							while (enumerator.MoveNext())
							{
									if (enumerator.Current < lowestSampleRate)
									{
											lowestSampleRate = enumerator.Current;
									}
							}

							return lowestSampleRate;
					}
			};
      var nodes_lorawan = all_nodes.Where(n => n.NodeDetail.Contains("LoRa"));

      var gateway = all_nodes.Where(p => p.Part_ID == group_id && p.NodeDetail.ToLower() == "gateway");


      var nodes_lorawan_sub = nodes_lorawan.Where(n => sub_list.Contains(n.Part_ID) && n.NodeDetail.ToLower().Contains("waveguide"));

      var readings_all = db.Readings_EngValue;
			var readings = readings_all.Where(c => c.Timestamp >= startDateTime && c.Timestamp <= endDateTime);

			var readings_lorawan = readings.Where(c => c.NodeDetail.Contains("LoRa"));
      var readings_lorawan_sub = readings_lorawan.Where(c => sub_list.Contains(c.Part_ID));
      var maxTimestamp = readings_lorawan_sub.GroupBy(p => p.NodeID).Select(r => new { NodeID = r.Key, Timestamp = r.Max(rr => rr.Timestamp) });

			var readings_join = from r in readings_all
													join m in maxTimestamp on new { r.NodeID, r.Timestamp } equals new { m.NodeID, m.Timestamp }
													join n in all_nodes on r.NodeID equals n.Node_ID
													select new { r, n };
			var readings_join2 = readings_join.Where(r => r.r.NodeDetail.Contains("LoRa") && r.r.NodeDetail.ToLower().Contains("waveguide"));


			var readings_sort = await readings_join2.OrderByDescending(i => i.r.Timestamp).ToListAsync();


			//if the sheduled reading is past the last received reading by more than 2X the interval, the node is down.

			foreach (var r in readings_sort)
			{
				//get the parentID
				int parent_id = (int)all_nodes.Where(p => p.Node_ID == r.r.NodeID).FirstOrDefault().Parent_ID;
				//get the node's group/enviroment id
				int groupID = all_nodes.Where(p => p.Node_ID == r.r.NodeID).FirstOrDefault().Part_ID;

				//find all the lorawan nodes on this gateway/group
				var lowestSample = nodes_lorawan.Where(p => p.Part_ID == groupID && p.NodeDetail.ToLower().Contains("waveguide") && p.NodeID_Hex != gateway.FirstOrDefault().NodeID_Hex && p.SampleInterval != null).ToList();

				if (lowestSample.Count == 0)
				{
					continue;
				}

				//find the LOWEST samplerate for this GATEWAY - this day represents the maximum interim we will expect to see data from the worst case node on the gateway
				short maxInterim = getLowest(lowestSample.Select(s => (short)s.SampleInterval));

				if (r.r.Timestamp < DateTime.UtcNow.Subtract(new TimeSpan(0, maxInterim * 2, 0)))
				{
					r.n.SampleInterval = (short)r.r.Reading;
				}
				else {
					r.n.SampleInterval = 0;  //0 means up, 1 means down
				}
			}

			return Ok(readings_sort.Select(c => new TALVITRALoRaNodeStatusDto()
			{
				TimeStamp = c.r.Timestamp,
				NodeID = c.r.NodeID,
				Status = c.n.SampleInterval
			}).ToList());
		}

    protected override void Dispose(bool disposing)
    {
      if (disposing)
      {
        db.Dispose();
      }
      base.Dispose(disposing);
    }
    private bool Readings_EngValueExists(int id)
    {
      return db.Readings_EngValue.Count(e => e.NodeID == id) > 0;
    }
    private bool PingCheck(string location)
    {
      bool ping_ok = false;
      try
      {
        System.Net.NetworkInformation.Ping p = new System.Net.NetworkInformation.Ping();
        PingReply r;
        r = p.Send(location, 1000);
        if (r != null && r.Status == IPStatus.Success)
        {
          ping_ok = true;
        }
        else {
          ping_ok = false;
        }
      }
      catch (Exception ex)
      {
        ping_ok = false;
      }
      return ping_ok;
    }
    private bool ServiceCheck(string serviceName)
    {
      bool service_ok = false;
      try
      {
        ServiceController sc;
        sc = new ServiceController(serviceName);
        sc.Refresh();
        if ((sc.Status == ServiceControllerStatus.Running))
        {
          service_ok = true;
        }
        else {
          service_ok = false;
        }
      }
      catch (Exception ex)
      {
        service_ok = false;
      }
      return service_ok;
    }

    private string DecryptStringFromBytes_Aes(byte[] cipherTextCombined, byte[] Key)
    {
      // Declare the string used to hold
      // the decrypted text.
      string plaintext = null;

      // Create an Aes object
      // with the specified key and IV.
      using (Aes aesAlg = Aes.Create())
      {
        aesAlg.Key = Key;

        // Get the initialization vector from the encrypted stream
        byte[] IV = new byte[aesAlg.BlockSize / 8];
        byte[] cipherText = new byte[cipherTextCombined.Length - IV.Length];

        Array.Copy(cipherTextCombined, IV, IV.Length);
        Array.Copy(cipherTextCombined, IV.Length, cipherText, 0, cipherText.Length);

        aesAlg.IV = IV;

        aesAlg.Mode = CipherMode.CBC;

        // Create a decrytor to perform the stream transform.
        ICryptoTransform decryptor = aesAlg.CreateDecryptor(aesAlg.Key, aesAlg.IV);

        // Create the streams used for decryption.
        using (MemoryStream msDecrypt = new MemoryStream(cipherText))
        {
          using (CryptoStream csDecrypt = new CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read))
          {
            using (StreamReader srDecrypt = new StreamReader(csDecrypt))
            {

              // Read the decrypted bytes from the decrypting stream
              // and place them in a string.
              plaintext = srDecrypt.ReadToEnd();
            }
          }
        }
      }
      return plaintext;
    }
    private string Descrypt_AES(string strToDecrypt)
    {
      string strRet = string.Empty;
      using (RNGCryptoServiceProvider csprng = new RNGCryptoServiceProvider())
      {
        byte[] key = Convert.FromBase64String("AESKEYPLACEHOLDERAESKEY0");
        byte[] newKey = new byte[16];
        Array.Copy(key, 0, newKey, 0, newKey.Length);

        var deArray = Convert.FromBase64String(strToDecrypt);
        strRet = DecryptStringFromBytes_Aes(deArray, newKey);

      } 
      return strRet;
    }
    protected HttpClient NewHttpClient()
    {
      ServicePointManager.ServerCertificateValidationCallback = (sender, cert, chain, sslPolicyErrors) => true;
      ServicePointManager.SecurityProtocol = SecurityProtocolType.Ssl3 | SecurityProtocolType.Tls
        | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
      var httpClient = new HttpClient();
      httpClient.DefaultRequestHeaders.Accept.Clear();
      httpClient.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
      return httpClient;
    }
    private void GatewayCheck(ref string IPs, ref byte software_OK, ref byte ping_OK)
    {
      try
      {
        string inputPath = @"C:\Program Files\Northwind Devices\LoRa\LoRaDataCollectorLog.txt";
        string outputPath = @"C:\share\LoRaDataCollectorLog.txt";
        string inputPath2 = @"C:\Program Files\Northwind Devices\LoRa\LoRa_IND_DeviceImporter.exe.config";
        string outputPath2 = @"C:\share\LoRa_IND_DeviceImporter.exe.config";

        //Check to make sure the LOG file exists
        var fi1 = new FileInfo(inputPath);
        var ping_gateways = new Dictionary<string, DateTime>();
        DateTime time_value = DateTime.MinValue;
        string ip = string.Empty;
        string gateway_username_str = string.Empty;
        string gateway_password_str = string.Empty;

        if (fi1.Exists)
        {
          //Copy it over to the WebService
          System.IO.File.Copy(inputPath, outputPath, true);
          var all_lines = System.IO.File.ReadAllLines(outputPath);

          var seek = "Received message from";
          foreach (var line in all_lines)
          {
            if (line.Contains(seek))
            {
              ip = line.Substring(line.IndexOf(seek) + seek.Length).Trim().Split(':').ToList()[0];
              if (DateTime.TryParse(line.Split(',').ToList()[0], out time_value))
              {
                ping_gateways[ip] = time_value;
              }
            }
          }
          //Check the 6700E gateway username and password:
          var fi2 = new FileInfo(inputPath2);
          //Check to make sure the config file exists
          if(fi2.Exists)
          {
            //Copy it over to the WebService
            System.IO.File.Copy(inputPath2, outputPath2, true);
            var all_lines2 = System.IO.File.ReadAllLines(outputPath2);
            foreach (var line in all_lines2)
            {
              if (line.Contains("GW_Username"))
              {
                gateway_username_str = line.Substring(line.IndexOf("value") + 7).Replace("\"/>", "").Trim();
              }
              if(line.Contains("GW_Password"))
              {
                gateway_password_str = line.Substring(line.IndexOf("value") + 7).Replace("\"/>", "").Trim();
              }
            }

          }
        }          

				var ping_gateways_keys = ping_gateways.Keys;
				IPs = String.Join("/", ping_gateways_keys.ToArray());
				byte check;
				int sum = 0;
				foreach (var ii in ping_gateways)
				{
					try
					{
						if(DateTime.Now.AddHours(-6) <= ii.Value)
						{
							check = 1;
						}
						else {
							check = 0;
						}
					} 
					catch
					{
						check = 0;
					}
					sum = sum + check;
				}
				software_OK = (ping_gateways.Count == 0 || sum < ping_gateways.Count) ? (byte)0 : (byte)1;

        //Log in to each gateway that was seen in the log file to check it can be reached

        if (!String.IsNullOrWhiteSpace(gateway_username_str) && !String.IsNullOrWhiteSpace(gateway_password_str))
        {
          byte ok;
          int sumPings = 0;

          foreach (var i in ping_gateways)
          {
            using (var client = NewHttpClient())
            {

              try
              {
                var httpTest = "https://" + i.Key + "/api/";
                var addr = string.Empty;
                var authResult = string.Empty;

                addr = httpTest + "login?username=" + Uri.EscapeDataString(gateway_username_str) + "&password=" + Uri.EscapeDataString(Descrypt_AES(gateway_password_str));              

                if (client.GetAsync(addr).Result.IsSuccessStatusCode)
                {
                  ok = 1;
                }
                else
                {
                  ok = 0;
                }
              }
              catch
              {
                ok = 0;
              }
            }
            sumPings = sumPings + ok;
          }
          ping_OK = (ping_gateways.Count == 0 || sumPings < ping_gateways.Count) ? (byte)0 : (byte)1;
        }        
      }
      catch
      {
        ping_OK = 0;
      }
    }
  }
}
