/*
 * Wraps the CYNOREL server connection, the log file, the INI phonebook and the web number lookup
 * used by the caller-ID loop. Settings are read from the app config when each instance is built,
 * while the server client objects and hs are static and so shared by all instances. HSConnect must
 * succeed first: until then hs holds the object from its field initializer, and DoDevice and
 * ReadPhonebook go through whatever hs holds. FindName fetches a page and cuts the name out
 * between configured markers, returning "ERROR" on a failed request so callers can tell that apart
 * from an unknown number.
 */
using System;
using System.IO;
using System.Net;
using System.Configuration;
using HomeSeerAPI;
using HSCF.Communication.Scs.Communication.EndPoints.Tcp;
using HSCF.Communication.ScsServices.Client;


using HomeSeerAPI;

namespace AZ_CallerID
{
    class Tools
    {
        /// <summary>
        /// Name passed to hs.Connect when the client registers with the server.
        /// </summary>
        const string IFACE_NAME = "AZ_CallerID";

        static Scheduler.clsHSPI _plugin = null;

        /// <summary>
        /// Device address used by DoDevice, e.g. a PhoneDeviceID of 12 gives "ZMC-12".
        /// </summary>
        private string dvPhoneID = "ZMC-" + ConfigurationManager.AppSettings["PhoneDeviceID"];
        private string LogFile = ConfigurationManager.AppSettings["LogFileName"];
        private string PhonebookFilename = ConfigurationManager.AppSettings["PhonebookFileName"];
        private string URLNumberChecker = ConfigurationManager.AppSettings["URLNumberChecker"];
        private string URLSiteMarker = ConfigurationManager.AppSettings["URLSiteMarker"];
        private string Unknown = ConfigurationManager.AppSettings["UnknownCaller"];
        private string StartParsingMarker = ConfigurationManager.AppSettings["StartParsingMarker"];
        private string EndParsingMarker = ConfigurationManager.AppSettings["EndParsingMarker"];
        private string MiddleParsingMarker = ConfigurationManager.AppSettings["MiddleParsingMarker"];



        /// <summary>
        /// Replaced in HSConnect by the server proxy; being static, one connection serves every
        /// Tools instance.
        /// </summary>
        static private HomeSeerAPI.IHSApplication hs = new Scheduler.hsapplication();
        private static IScsServiceClient<HomeSeerAPI.IHSApplication> _client;
        private static IScsServiceClient<IAppCallbackAPI> _clientCallback;


        public Tools()
        {

        }

        /// <summary>
        /// File.AppendText creates the log file if it is missing, and the using block closes it
        /// after each line, so nothing stays open between calls.
        /// </summary>
        public void WriteToLog(string LogText)
        {   using (StreamWriter w = File.AppendText(this.LogFile))
            {
                w.WriteLine(LogText);
            }
        }

        /// <summary>
        /// Two clients open to the same endpoint, one for the application API and one for
        /// callbacks, both with _plugin as the callback target. Any exception from building,
        /// connecting or hs.Connect returns 1 without saying which step failed; 0 means hs is now
        /// the proxy.
        /// </summary>
        public int HSConnect()
        {
            string hs3Address = System.Configuration.ConfigurationManager.AppSettings["HSLocation"];
            int hs3Port = Convert.ToInt32(System.Configuration.ConfigurationManager.AppSettings["HSPort"]);

            try
            {
                _plugin = new Scheduler.clsHSPI();
                _client = ScsServiceClientBuilder.CreateClient<IHSApplication>(new ScsTcpEndPoint(hs3Address, hs3Port), _plugin);
                _clientCallback = ScsServiceClientBuilder.CreateClient<IAppCallbackAPI>(new ScsTcpEndPoint(hs3Address, hs3Port), _plugin);

                _client.Connect();
                _clientCallback.Connect();
                hs = _client.ServiceProxy;
                hs.Connect(IFACE_NAME, "");
                return 0;
            } catch
            {
                return 1;
            }
            
        }

        public void DoDevice(int Value, string strText)
        {
            try
            {
                // The device string and the value both go to the ZMC- device built from
                // PhoneDeviceID.
                int nRef = hs.GetDeviceRef(this.dvPhoneID);
                hs.SetDeviceString(nRef, strText, true);
                hs.SetDeviceValue(this.dvPhoneID, Value);
            } catch
            {
                // Any failure from the lookup or either setter lands here, so a missing device and
                // a lost server connection print the same message.
                System.Console.WriteLine("Device " + this.dvPhoneID + " isn't avaulable in CYNOREL");
                this.WriteToLog("Device " + this.dvPhoneID + " isn't avaulable in CYNOREL");
            }
            
        }

        public string ReadPhonebook(string PhoneNumber)
        {
            // A number "0301234" is looked up as key "Nr0301234" in section PHONEBOOK, and an
            // absent key returns the UnknownCaller text.
            string iniSection = string.Format("Nr{0}", PhoneNumber);
            string Name = hs.GetINISetting("PHONEBOOK", iniSection, this.Unknown, this.PhonebookFilename);

            return Name;
        }

        public void UpdatePhonebook(string PhoneNumber, string Name)
        {
            using (StreamWriter w = File.AppendText(this.PhonebookFilename))
            {
                // Writes a line such as "Nr0301234=Example" at the end of the file, in the key
                // format ReadPhonebook looks up.
                string UpdateString = String.Format("{0}={1}", String.Format("Nr{0}", SingleLine(PhoneNumber)), SingleLine(Name));
                w.WriteLine(UpdateString);
            }
        }

        private static string SingleLine(string value)
        {
            // Removes the characters outright rather than replacing them with spaces, e.g.
            // "A\r\nB" becomes "AB", so a web-page name cannot spill into extra phonebook lines.
            return value.Replace("\r", string.Empty).Replace("\n", string.Empty);
        }

        public string FindName(string PhoneNumber)
        {
            string Name = this.Unknown;
            // EscapeDataString makes the number fit in the URL, e.g. "+31 20" becomes
            // "%2B31%2020".
            string Url = String.Format("{0}{1}", this.URLNumberChecker, Uri.EscapeDataString(PhoneNumber));
         
            string Page = String.Empty;

            try
            {
                WebRequest request = WebRequest.Create(Url);
                using (WebResponse response = request.GetResponse())
                {
                    Stream data = response.GetResponseStream();
                    using (StreamReader reader = new StreamReader(data))
                    {
                        Page = reader.ReadToEnd();
                        reader.Close();
                    }
                    response.Close();
                }
            } catch
            {
                // Any request or read failure returns the "ERROR" sentinel that Program checks
                // before updating the phonebook.
                Name = "ERROR";
                return Name;
            }

            

            string MarkerPattern = this.URLSiteMarker;
            // Without the site marker, the page is treated as having no name and UnknownCaller is
            // returned.
            if(Page.Contains(MarkerPattern))
            {
                // The expression reduces to Substring(IndexOf(marker)): for a 100-character page
                // with the marker at 40, it keeps characters 40 to 99, marker included.
                Page = Page.Substring(Page.Length - (Page.Length - Page.IndexOf(MarkerPattern)));
                //html-doc minus the part before markerPattern is cut of
                MarkerPattern = this.StartParsingMarker;
                // If StartParsingMarker is missing, the UnknownCaller text is returned.
                if (Page.IndexOf(MarkerPattern) < 0)
                    return Name;
                // Because the page now starts at the site marker, the start marker found here is
                // the first one at or after it.
                Page = Page.Substring(Page.Length - (Page.Length - Page.IndexOf(MarkerPattern)));
                //html-doc minus the part before markerPattern is cut of
                MarkerPattern = this.MiddleParsingMarker;
                // Reduces to Substring(IndexOf(middle) + middle.Length), so the name begins right
                // after the middle marker: with a 5-character marker at 10, the page now starts at
                // 15.
                Page = Page.Substring(Page.Length + MarkerPattern.Length - (Page.Length - Page.IndexOf(MarkerPattern)));
                //html-doc minus the part up to and including markerPattern is cut of
                if (Page.IndexOf(this.EndParsingMarker) < 0)
                    return Name;
                // The name is everything before the first end marker after the middle marker, and
                // it is not trimmed, so surrounding whitespace or markup stays in it.
                Name = Page.Substring(0, Page.IndexOf(this.EndParsingMarker));
                //the part before the end marker is the name
            }
            

            return Name;
        }
    }
}
