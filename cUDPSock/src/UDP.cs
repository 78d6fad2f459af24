/*
 * Wraps a UdpClient that sends strings or byte arrays to a configured host and port, and receives
 * datagrams on a background polling thread. Connect, Listen or Bind opens the socket on LocalPort
 * and starts the StateChecker thread if it is not running. That loop receives each waiting
 * datagram, writes its sender into RemoteHost and RemotePort, and raises MessageReceived and then
 * Received. So a later Send with no new target replies to the last sender. Most failures go to the
 * Err event as messages, not exceptions. Close sets the stop flag, waits briefly for the loop to
 * end, then drops the thread and closes the socket.
 */
using System;
using System.Configuration;
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace cUDPSock
{

    public class UDPState
    {
        public IPEndPoint e;
        public UdpClient u;
    }

    public class cUDP
    {
        /// <summary>
        /// Raisers pass a local copy of this by ref, so a handler that reassigns Client changes
        /// nothing in this object.
        /// </summary>
        public delegate void ErrEventHandler(ref cUDP Client, string s);
        public delegate void MessageReceivedEventHandler(ref cUDP Client, byte[] Data);
        public delegate void ReceivedEventHandler(string sData);

        /// <summary>
        /// A LocalPort of 0 lets the OS pick a port; every open method then writes the real bound
        /// port back here.
        /// </summary>
        int iLocalPort, iRemotePort;
        /// <summary>
        /// An empty sListenIp means IPAddress.Any in Listen and Bind; Connect does not read it.
        /// </summary>
        string sRemoteHost, sListenIp = "";
        /// <summary>
        /// Read by both the caller's thread and the receive thread, and replaced by each successful
        /// open.
        /// </summary>
        UdpClient sSock;

        System.Threading.Thread thRec;
        Socket serverSocket;
        AsyncCallback acb;
        public bool bRec = false;
        /// <summary>
        /// Close sets bTerminate to stop the receive loop, and the loop sets bTerminated as it
        /// exits so Close can stop waiting.
        /// </summary>
        bool bTerminate = false, bTerminated = false; System.Threading.Thread tState;

        /// <summary>
        /// Convert.ToInt32 turns null into 0 and throws FormatException on non-numeric text; ports
        /// outside 0..65535 fail later, when the socket opens.
        /// </summary>
        public string LocalPort
        {
            get
            {
                return iLocalPort.ToString();
            }
            set
            {
                this.iLocalPort = Convert.ToInt32(value);
            }
        }

        /// <summary>
        /// The receive thread also sets this, to the source port of each datagram it receives.
        /// </summary>
        public string RemotePort
        {
            get
            {
                return iRemotePort.ToString();
            }
            set
            {
                this.iRemotePort = Convert.ToInt32(value);
            }
        }

        /// <summary>
        /// Send parses this with IPAddress.Parse, so it must be an IP literal; the receive thread
        /// overwrites it with each sender's address.
        /// </summary>
        public string RemoteHost
        {
            get
            {
                return sRemoteHost;
            }
            set
            {
                this.sRemoteHost = value;
            }
        }

        public string ListenOnIP
        {
            get
            {
                return sListenIp;
            }
            set
            {
                this.sListenIp = value;
            }
        }
        public event MessageReceivedEventHandler MessageReceived;
        public event ReceivedEventHandler Received;
        public event ErrEventHandler Err;
        //---------------------------------------------------------------------------
        public cUDP()
        {
        }
        /// <summary>
        /// Opens on iLocalPort for any local address and returns a boxed bool: true once the socket
        /// is open, false after reporting an error through Err.
        /// </summary>
        public object Connect()
        {
            try
            {

                sSock = new UdpClient(iLocalPort);
                sSock.EnableBroadcast = true;

                sSock.Ttl = 127;

                // Reading the port back turns a requested port 0 into the actual assigned port,
                // e.g. LocalPort "0" later reads as the OS-chosen number.
                iLocalPort = ((IPEndPoint)sSock.Client.LocalEndPoint).Port;

                // The receive thread is created once until Close. A second Connect, Listen or Bind
                // replaces sSock, and the same thread picks up the new socket.
                if (tState == null)
                {
                    tState = new System.Threading.Thread(new System.Threading.ThreadStart(StateChecker));
                    // Event handlers run on this thread, so culture-sensitive formatting inside
                    // them uses en-US.
                    System.Globalization.CultureInfo ci = new System.Globalization.CultureInfo("en-US");
                    tState.CurrentCulture = ci;
                    tState.CurrentUICulture = ci;

                    // Close leaves bTerminate true, so it must be reset here or a reopened loop
                    // would exit at once.
                    bTerminate = false;
                    tState.Start();
                }

                return true;
            }
            catch (Exception ex)
            {
                // Copying the event into a local before the null check keeps a handler removed on
                // another thread from causing a null call.
                ErrEventHandler Event = Err;
                if (Event != null)
                {
                    cUDP argClient = this;
                    Event(ref argClient, ex.Message + " - " + ex.StackTrace);
                }
                System.Diagnostics.Debug.Print("(20)\r\n");
                return false;
            }

        }

        /// <summary>
        /// Opens like Connect but leaves TTL at the default; an invalid ListenOnIP makes
        /// IPAddress.Parse throw, which is reported through Err and returns false.
        /// </summary>
        public object Listen()
        {
            try
            {
                IPAddress ip;
                if (string.IsNullOrEmpty(sListenIp))
                {
                    ip = IPAddress.Any;
                }
                else
                {
                    ip = IPAddress.Parse(sListenIp);
                }

                sSock = new UdpClient(iLocalPort);
                sSock.EnableBroadcast = true;
                IPEndPoint RemoteIpEndPoint = new IPEndPoint(ip, 0);
                iLocalPort = ((IPEndPoint)sSock.Client.LocalEndPoint).Port;

                if (tState == null)
                {
                    tState = new System.Threading.Thread(new System.Threading.ThreadStart(StateChecker));
                    System.Globalization.CultureInfo ci = new System.Globalization.CultureInfo("en-US");
                    tState.CurrentCulture = ci;
                    tState.CurrentUICulture = ci;

                    bTerminate = false;
                    tState.Start();
                }

                return true;
            }
            catch (Exception ex)
            {
                ErrEventHandler Event = Err;
                if (Event != null)
                {
                    cUDP argClient = this;
                    Event(ref argClient, ex.Message + " - " + ex.StackTrace);
                }
                return false;
            }
        }

        /// <summary>
        /// Binds to the exact ListenOnIP address and port, so a port already in use or an address
        /// not on this host fails here and returns false.
        /// </summary>
        public bool Bind()
        {
            try
            {
                IPEndPoint RemoteIpEndPoint;
                IPAddress ip;
                if (string.IsNullOrEmpty(sListenIp))
                {
                    ip = IPAddress.Any;
                }
                else
                {
                    ip = IPAddress.Parse(sListenIp);
                }

                RemoteIpEndPoint = new IPEndPoint(ip, iLocalPort);
                sSock = new UdpClient(RemoteIpEndPoint);
                sSock.EnableBroadcast = true;

                // DontRoute asks the stack to send directly on the interface without consulting
                // routing tables.
                sSock.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.DontRoute, 1);

                iLocalPort = ((IPEndPoint)sSock.Client.LocalEndPoint).Port;

                if (tState == null)
                {
                    tState = new System.Threading.Thread(new System.Threading.ThreadStart(StateChecker));
                    System.Globalization.CultureInfo ci = new System.Globalization.CultureInfo("en-US");
                    tState.CurrentCulture = ci;
                    tState.CurrentUICulture = ci;

                    bTerminate = false;
                    tState.Start();
                }

                return true;
            }
            catch (Exception ex)
            {
                ErrEventHandler Event = Err;
                if (Event != null)
                {
                    cUDP argClient = this;
                    Event(ref argClient, ex.Message + " - " + ex.StackTrace);
                }
                return false;
            }

        }

        /// <summary>
        /// Waits up to 100 sleeps of at least 1 ms each for the loop to finish, then stops the
        /// thread and closes the socket; returns false on every path.
        /// </summary>
        public bool Close()
        {
            try
            {
                bTerminate = true;

                for (int i = 1; i <= 100; i++)
                {
                    System.Threading.Thread.Sleep(1);
                    if (bTerminated)
                    {
                        break;
                    }
                }
                if (tState != null)
                    tState.Abort();
                tState = null;
                if (sSock != null)
                    sSock.Close();
            }
            catch (Exception ex)
            {
                Console.WriteLine("UDP Close: " + ex.Message);
            }
            return false;

        }

        /// <summary>
        /// Returns -1 after a send attempt, including a short send, and 0 when there is no socket
        /// or an error occurs.
        /// </summary>
        public int Send(string s)
        {
            try
            {
                if (sSock != null)
                {
                    // Reading Available throws on a closed socket, which makes Send return 0 at
                    // once without raising Err.
                    int available = sSock.Available;
                }
            }
            catch (Exception)
            {
                return 0;
            }

            try
            {
                if (sSock != null)
                {
                    // Code page 1252 gives one byte per character, and the receive loop decodes
                    // with the same page.
                    Byte[] sendBytes = Encoding.GetEncoding(1252).GetBytes(s);
                                       
                    Int32 r = 0;

                    IPEndPoint endPoint;

                    // Only this exact string selects the broadcast address, the appSettings key
                    // BroadcastAddress (255.255.255.255 when unset). Any other value goes to
                    // IPAddress.Parse, so a host name throws, is reported through Err, and Send
                    // returns 0.
                    if (RemoteHost == "255.255.255.255")
                    {
                        endPoint = new IPEndPoint(IPAddress.Parse(ConfigurationManager.AppSettings["BroadcastAddress"] ?? "255.255.255.255"), iRemotePort);
                    }
                    else
                    {
                        endPoint = new IPEndPoint(IPAddress.Parse(sRemoteHost), iRemotePort);
                    }

                    if (sSock != null)
                        r = sSock.Send(sendBytes, sendBytes.Length, endPoint);
                    // UdpClient.Send returns the byte count sent; a mismatch is only reported as a
                    // notice, and the result is still -1.
                    if (r != sendBytes.Length)
                    {
                        ErrEventHandler Event = Err;
                        if (Event != null)
                        {
                            cUDP argClient = this;
                            Event(ref argClient, "UDP SEND Notice: " + r.ToString() + " - " + sendBytes.Length.ToString());
                        }
                    }
                    return -1;
                }
                else
                {
                    return 0;
                }

            }
            catch (Exception ex)
            {
                ErrEventHandler Event = Err;
                if (Event != null)
                {
                    cUDP argClient = this;
                    Event(ref argClient, ex.Message + " - " + ex.StackTrace);
                }
                return 0;
            }

        }

        /// <summary>
        /// Sends the array as given; a null array throws at Length inside the try, is reported
        /// through Err, and returns 0.
        /// </summary>
        public int Send(Byte[] sendBytes)
        {
            try
            {
                if (sSock != null)
                {
                    int available = sSock.Available;
                }
            }
            catch (Exception)
            {
                return 0;
            }

            try
            {
                if (sSock != null)
                {
                    Int32 r = 0;

                    IPEndPoint endPoint;

                    // Same broadcast rule as the string overload: only this exact text uses the
                    // configured broadcast address.
                    if (RemoteHost == "255.255.255.255")
                    {
                        endPoint = new IPEndPoint(IPAddress.Parse(ConfigurationManager.AppSettings["BroadcastAddress"] ?? "255.255.255.255"), iRemotePort);
                    }
                    else
                    {
                        endPoint = new IPEndPoint(IPAddress.Parse(sRemoteHost), iRemotePort);
                    }

                    if (sSock != null)
                        r = sSock.Send(sendBytes, sendBytes.Length, endPoint);
                    if (r != sendBytes.Length)
                    {
                        ErrEventHandler Event = Err;
                        if (Event != null)
                        {
                            cUDP argClient = this;
                            Event(ref argClient, "UDP SEND Notice: " + r.ToString() + " - " + sendBytes.Length.ToString());
                        }
                    }
                    return -1;
                }
                else
                {
                    return 0;
                }
            }
            catch (Exception ex)
            {
                ErrEventHandler Event = Err;
                if (Event != null)
                {
                    cUDP argClient = this;
                    Event(ref argClient, ex.Message + " - " + ex.StackTrace);
                }
                return 0;
            }

        }

        /// <summary>
        /// Polls rather than blocking in Receive, and rereads sSock on every pass, so a socket
        /// replaced by a later open is used without restarting the thread.
        /// </summary>
        private void StateChecker()
        {
            string RecS;
            Byte[] RecByteA = new Byte[8192 + 1];

            // Receive fills this with the sender's address and port, and the loop reuses it for
            // each datagram.
            IPEndPoint RemoteIpEndPoint = new IPEndPoint(IPAddress.Any, 0);

            bTerminated = false;


            //Receive bytes...
            while (!bTerminate)
            {
                //receive from socket
                if (sSock != null)
                {
                    if (sSock.Client != null)
                    {
                        // Receiving only when Available is above zero keeps the call from
                        // blocking, so the loop can still see bTerminate; otherwise it sleeps 1
                        // ms.
                        if (sSock.Available > 0)
                        {
                            Console.WriteLine("ip:" + ((IPEndPoint)sSock.Client.LocalEndPoint).Address.ToString());
                            Console.WriteLine("port:" + ((IPEndPoint)sSock.Client.LocalEndPoint).Port.ToString());
                            try
                            {
                                // Receive returns a new array sized to exactly one datagram, so
                                // the decode below covers only that datagram's bytes.
                                RecByteA = sSock.Receive(ref RemoteIpEndPoint);

                                RecS = Encoding.GetEncoding(1252).GetString(RecByteA, 0, RecByteA.Length);
                                // Storing the sender here is what makes a following Send with no
                                // new target reply to it; RemotePort goes through its string
                                // setter.
                                RemoteHost = RemoteIpEndPoint.Address.ToString();
                                RemotePort = RemoteIpEndPoint.Port.ToString();

                                // Both events run on this thread, so a slow handler delays the
                                // next datagram.
                                MessageReceivedEventHandler Event = MessageReceived;
                                if (Event != null)
                                {
                                    cUDP argClient = this;
                                    Event(ref argClient, RecByteA);
                                }
                                ReceivedEventHandler Event1 = Received;
                                if (Event1 != null)
                                    Event1(RecS);
                            }
                            catch (Exception ex)
                            {
                                // Handlers get only the fixed text "Read error"; the exception
                                // message goes to the console, and the loop keeps running.
                                ErrEventHandler Event = Err;
                                if (Event != null)
                                {
                                    cUDP argClient = this;
                                    Event(ref argClient, "Read error");
                                }
                                Console.WriteLine("UDP exception: " + ex.Message);
                                System.Diagnostics.Debug.Print("oops");
                            }
                        }
                        else
                        {
                            System.Threading.Thread.Sleep(1);
                        }
                    }
                }
                else
                {
                    System.Threading.Thread.Sleep(1);
                }

            }
            // Close's wait loop watches this flag to learn the loop has ended.
            bTerminated = true;
            Console.WriteLine("UDP Statechecker exitted normally");
        }


    }
}
