/*
 * Bridges a router's call monitor to the CYNOREL server. It reads router and server settings from
 * the app config, opens both connections and exits with a distinct code if either fails. While the
 * router socket stays open, it reads each text chunk, splits it on semicolons and reacts to RING,
 * CALL, CONNECT and DISCONNECT lines. Caller names come first from the INI phonebook through
 * Tools.ReadPhonebook, then from a web lookup through Tools.FindName, and a resolved name may be
 * appended to the phonebook. Inbound calls and disconnects are pushed to a server device through
 * Tools.DoDevice, and each event is written to the log file.
 */
using System;
using System.Configuration;

namespace AZ_CallerID
{
    class Program
    {
        static int Main(string[] args)
        {

            string HOST = ConfigurationManager.AppSettings["HOST"];
            int PORT = Convert.ToInt32(ConfigurationManager.AppSettings["PORT"]);
            bool autoUpdate = Convert.ToBoolean(ConfigurationManager.AppSettings["AutoUpdatePhonebook"]);
            string Unknown = ConfigurationManager.AppSettings["UnknownCaller"];
            string unknownCaller = Unknown;
            string ErrorMsg = string.Empty;
            string Tel;
            // A SocketException from an unreachable router leaves tel null, but that failure is
            // reported only after the server check below, as exit code 2.
            TelnetConnection tel = null;
            try
            {
                tel = new TelnetConnection(HOST, PORT);
            }
            catch (System.Net.Sockets.SocketException)
            {
                tel = null;
            }
            Tools T = new Tools();
            // HSConnect must run before any ReadPhonebook or DoDevice call, because it replaces
            // the static hs object in Tools with the server proxy; it returns 1 on any failure.
            int HScon = T.HSConnect();

            if(HScon == 1)
            {
                string addr = System.Configuration.ConfigurationManager.AppSettings["HSLocation"];
                int port = System.Convert.ToInt32(System.Configuration.ConfigurationManager.AppSettings["HSPort"]);
                ErrorMsg = "Can not reach CYNOREL server at " + addr + ":" + port.ToString();
                System.Console.WriteLine(ErrorMsg);
                T.WriteToLog(ErrorMsg);
                // Exit codes: 1 for the CYNOREL server, 2 for the router connection, 3 once the
                // monitor connection drops.
                return 1;
            }


            if (tel != null && tel.IsConnected)
            {
                Console.WriteLine("AZ_CallerID for CYNOREL v1.0");
                Console.WriteLine("Now connected to {0}:{1}", HOST, PORT);
                Console.WriteLine("Listening for calls...");
                T.WriteToLog(string.Format("{0} - AZ_CallerID started.", DateTime.Now));
            }
            else
            {
                ErrorMsg = "Can not connect to the Fritz!Box at " + HOST + ":" + PORT.ToString();
                System.Console.WriteLine(ErrorMsg);
                T.WriteToLog(ErrorMsg);
                return 2;
            }

            string[] items;
            // Read returns an empty string when nothing arrived, so the loop keeps polling; when
            // the router closes the socket, Read closes it too and IsConnected ends the loop.
            while (tel.IsConnected)
            {
                Tel = tel.Read();
                // Filling an empty field with 0 keeps the field count unchanged, so the indexes
                // below still line up, e.g. "a;;b" becomes "a;0;b" and still splits into three
                // items.
                Tel = Tel.Replace(";;", ";0;");
                if (Tel.Contains(";"))
                {
                    Console.WriteLine("{0} - {1}", DateTime.Now, Tel);
                }

                if (Tel.Contains("DISCONNECT"))
                {
                    T.WriteToLog(string.Format("{0} - Disconnect", DateTime.Now));
                    // The device is set to value 0 with a fixed text whenever DISCONNECT appears
                    // anywhere in the chunk.
                    T.DoDevice(0, "Verbinding verbroken");
                    
                };

                items = Tel.Split(';');

                // For a chunk such as "t;RING;1;0301234;555;SIP0;" the caller number is items[3],
                // "0301234"; the length check skips chunks too short to hold it.
                if (Tel.Contains("RING") && items.Length > 3)
                {
                    
                    string number = items[3];
                    unknownCaller = Unknown;

                    string calleName = T.ReadPhonebook(number);
                    T.WriteToLog(String.Format("{0}", calleName));

                    
                    // ReadPhonebook returns the UnknownCaller text only when the number has no
                    // entry, which is what triggers the web lookup; "ERROR" means the request
                    // failed, and a name still equal to UnknownCaller is not stored.
                    if (calleName == unknownCaller)
                    {
                        calleName = T.FindName(number);

                        if(calleName == "ERROR")
                        {
                            string url = ConfigurationManager.AppSettings["URLNumberChecker"];
                            ErrorMsg = "Can't reach number resolving URL at " + url + number;
                            System.Console.WriteLine(ErrorMsg);
                            T.WriteToLog(ErrorMsg);
                        }
                        else
                        {
                            if (calleName != unknownCaller && autoUpdate)
                            {
                                T.UpdatePhonebook(number, calleName);
                            }
                        }
                        
                    }
                    
                    T.WriteToLog(string.Format("{0} - Inbound: Caller {1} - {2}", DateTime.Now, number, calleName));
                    // A number with letters, a leading + or more than ten digits does not fit an
                    // int; the device then gets the caller's name with the value 0.
                    int deviceNumber;
                    // Leading zeros are lost in the parse, so "0301234" reaches the device as
                    // 301234.
                    int.TryParse(number, out deviceNumber);
                    T.DoDevice(deviceNumber, calleName);
                }

                // Outbound calls take the dialled number from items[5] and run the same lookup,
                // but they only log the result and never touch the device.
                if (Tel.Contains("CALL") && items.Length > 5)
                {
                    string number = items[5];
                    unknownCaller = Unknown;
                    string calleName = T.ReadPhonebook(number);

                    if (calleName == unknownCaller)
                    {
                        calleName = T.FindName(number);

                        if (calleName == "ERROR")
                        {
                            string url = ConfigurationManager.AppSettings["URLNumberChecker"];
                            ErrorMsg = "Can't reach number resolving URL at " + url + number;
                            System.Console.WriteLine(ErrorMsg);
                            T.WriteToLog(ErrorMsg);
                        }
                        else
                        {
                            if (calleName != unknownCaller && autoUpdate)
                            {
                                T.UpdatePhonebook(number, calleName);
                            }
                        }

                    }
                    T.WriteToLog(string.Format("{0} - Outbound: Calling to number {1} - {2}", DateTime.Now, number, calleName));
                }

                // The leading semicolon keeps DISCONNECT lines out of this branch, since
                // ";DISCONNECT" does not contain ";CONNECT"; items[4] is logged as given.
                if (Tel.Contains(";CONNECT") && items.Length > 4)
                {
                    T.WriteToLog(string.Format("{0} - Connected with {1}", DateTime.Now, items[4]));
                }
            }
            return 3;
        }
    }
}
