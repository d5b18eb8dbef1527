/*
 * Lets the user change a gateway's frequency sub band from a dialog. The caller passes the gateway
 * address and current band through SetIPAddress and SetFreqSubband before showing the form. The
 * Set button then logs in over HTTPS, sends the new band with a PUT and posts a save command,
 * reporting each step in the read-only text box. Controls stay disabled while these blocking
 * requests run, and IsFrequencyChanged tells the caller afterwards whether the save step was
 * reached.
 */
using System;
using System.Configuration;
using System.Net;
using System.Net.Http;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Windows.Forms;

namespace LoRa_IND_DeviceImporter
{
    public partial class frmGatewayManager : Form
    {
        private string m_IPAddress = string.Empty;
        /// <summary>
        /// Band number as shown in the combo, where combo index equals band minus 1.
        /// </summary>
        private int m_FreqSubband = 1;
        private Boolean m_FrequencyChanged;

        public frmGatewayManager()
        {
            InitializeComponent();
            m_FrequencyChanged = false;
        }

        public void SetIPAddress(string ipAddress)
        {
            this.m_IPAddress = ipAddress;
        }

        public void SetFreqSubband(string freqSubband)
        {
            // TryParse writes 0 into m_FreqSubband when parsing fails, so a non-numeric string
            // leaves the stored band at 0 and the combo selection untouched; "3" selects index 2.
            if (Int32.TryParse(freqSubband, out m_FreqSubband))
            {
                Manager_Combo_FSB.SelectedIndex = m_FreqSubband - 1;
                return;
            }
        }

        /// <summary>
        /// Becomes true once the Set handler reaches the save step's finally block, even if the
        /// save request failed or threw.
        /// </summary>
        public Boolean IsFrequencyChanged()
        {
            return m_FrequencyChanged;
        }

        private HttpClient NewHttpClient()
        {
            //Added as for some reason, normal HTTP post would keep saying channel closed.
            ServicePointManager.ServerCertificateValidationCallback =
                 (sender, cert, chain, sslPolicyErrors) => true;
            //Adding here as it seems to work
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Ssl3 | SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
            // Each Set click builds one client, which is shared by the login, PUT and save
            // requests and disposed by the using block.
            var httpClient = new HttpClient();
            httpClient.DefaultRequestHeaders.Accept.Clear();
            httpClient.DefaultRequestHeaders.Accept.Add(new System.Net.Http.Headers.MediaTypeWithQualityHeaderValue("application/json"));
            return httpClient;
        }

        private void Manager_OK_Button_Click(object sender, EventArgs e)
        {
            Close();
        }

        private void Manager_Set_FSB_Button_Click(object sender, EventArgs e)
        {
            // Stored band 3 and selected index 2 mean nothing would change, so no request is sent.
            if (Manager_Combo_FSB.SelectedIndex == (m_FreqSubband - 1) )
            {
                tbGateway_Management.Text = "Frequency Sub Band remains unchanged...";
                return;
            }

            // Combo index 0–7 maps to band 1–8.
            int newFreqSubband = Manager_Combo_FSB.SelectedIndex + 1;
            // Disabled so the user cannot click again or close the dialog while the blocking
            // requests run; every exit path below re-enables them.
            Manager_Combo_FSB.Enabled = false;
            Manager_Set_FSB_Button.Enabled = false;
            Manager_OK_Button.Enabled = false;

            string BaseURL = "https://" + m_IPAddress + "/api/";

            string url = string.Empty;
            using (var httpClient = NewHttpClient())
            {
                try
                {
                    // A non-success status here only writes a message; the code still goes on to
                    // the PUT. Only an exception stops the handler.
                    url = BaseURL + "login?username=" + ConfigurationManager.AppSettings.Get("GW_Username") + "&password=" + Utility.Descrypt_AES(ConfigurationManager.AppSettings.Get("GW_Password"));
                    var response1 = httpClient.GetAsync(url).Result;
                    if (response1.IsSuccessStatusCode)
                    {
                        tbGateway_Management.Text = "Connection to the Gateway successful!";
                    }
                    else
                    {
                        tbGateway_Management.Text = "Cannot connect to the Gateway...";
                    }
                }
                catch
                {
                    MessageBox.Show("Connecting to the Gateway failed. Please check the IP address and user credentials.", "Error");
                    Manager_Combo_FSB.Enabled = true;
                    Manager_Set_FSB_Button.Enabled = true;
                    Manager_OK_Button.Enabled = true;
                    Manager_Combo_FSB.Refresh();
                    return;
                }

                try
                {
                    //Setting Frequency
                    url = BaseURL + "loraNetwork/lora";

                    // For selected index 3 the body is {"frequencySubBand":4}.
                    HttpContent jcontent = new StringContent("{\"frequencySubBand\":" + newFreqSubband + "}", Encoding.UTF8, "application/json");
                    var result = httpClient.PutAsync(url, jcontent).Result;
                    if (result.IsSuccessStatusCode)
                    {
                        // The stored band changes only on a success status, so the next unchanged
                        // check compares against the band the gateway accepted.
                        m_FreqSubband = newFreqSubband;
                        tbGateway_Management.Text += Environment.NewLine + "Changing Frequency Sub Band succeeded.";
                    }
                    else
                    {
                        tbGateway_Management.Text += Environment.NewLine + "Changing Frequency Sub Band failed.";
                    }
                    //Now save the changes
                }
                catch
                {
                    MessageBox.Show("Changing Frequency Sub band failed. Please check the connection to the Gateway.", "Error");
                    Manager_Combo_FSB.Enabled = true;
                    Manager_Set_FSB_Button.Enabled = true;
                    Manager_OK_Button.Enabled = true;
                    Manager_Combo_FSB.Refresh();
                    return;
                }
                // Saving runs after the PUT whether or not its status was successful; the finally
                // re-enables the controls and sets the changed flag in every outcome of this step.
                try
                {
                    tbGateway_Management.Text += Environment.NewLine + "Wait...";
                    url = BaseURL + "command/save";
                    HttpContent jcontent = new StringContent(string.Empty, Encoding.UTF8, "application/json");
                    var result = httpClient.PostAsync(url, jcontent).Result;
                    if (result.IsSuccessStatusCode)
                    {
                        tbGateway_Management.Text += Environment.NewLine + "Saving Frequency Sub Band succeeded.";
                    }
                    else
                    {
                        tbGateway_Management.Text += Environment.NewLine + "Saving Frequency Sub Band failed.";
                    }
                    // Moves the caret to the end and scrolls so the latest status line is visible.
                    tbGateway_Management.Focus();
                    tbGateway_Management.Select(tbGateway_Management.Text.Length, 0);
                    tbGateway_Management.ScrollToCaret();
                }
                catch
                {
                    MessageBox.Show("Saving Frequency Sub Band failed. Please check the IP address and user credentials.", "Error");
                }
                finally
                {
                    Manager_Combo_FSB.Enabled = true;
                    Manager_Set_FSB_Button.Enabled = true;
                    Manager_OK_Button.Enabled = true;
                    Manager_Combo_FSB.Refresh();
                    m_FrequencyChanged = true;
                }
            }
        }
    }
}
