/*
 * Finds units on the local network and lets the user inspect and change them from a Windows Forms
 * window: it lists them by MAC, reads and writes their network settings, factory resets and
 * reboots them, uploads firmware, opens SSH sessions and writes label or MAC lists to a temporary
 * text file. Units are found two ways: an "EHLO" UDP broadcast, answered through
 * SvarUDP_MessageReceived, and a CTibboUpdate search, answered through its AnswerArrival and
 * XInfoArrival events. Both paths end in AddListView or UpdateListView, which marshal onto the UI
 * thread. Settings traffic uses a shared handshake: a handler stores the target in sActiveMac,
 * clears bSendACK, bSendNACK and SettingData, sends a command, then pumps Application.DoEvents
 * until a reply sets a flag or a timeout passes. After each search three one-shot timers follow:
 * tmrConfig fills in machine numbers, tmrResetProgress restores the status bar and tmrClean
 * removes rows that never reported details.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Windows.Forms;
using System.Net;
using System.Threading;
using TibboUpdater;
using System.Text;
using System.IO;
using System.Linq;
using System.Net.NetworkInformation;

namespace NC9200Config
{
    /// <summary>
    /// Long operations run on the UI thread and stay responsive only by calling
    /// Application.DoEvents inside their wait loops, so clicks, timer ticks and marshalled
    /// callbacks can run while a handler is still waiting.
    /// </summary>
    public class Form1 : Form
    {
        /// <summary>
        /// This searcher and uploader is closed and rebuilt by btnRefresh_Click, Search1 and
        /// btnUpload_Click. Each rebuild attaches only the event handlers that operation needs, so
        /// after an upload the list gets no search answers until the next refresh.
        /// </summary>
        CTibboUpdate TibboUpdate;
        /// <summary>
        /// The command socket is bound once in the constructor and closed in Form1_FormClosing.
        /// Every send sets RemoteHost and RemotePort first, because different commands go to the
        /// broadcast address or to one unit's IP and to different ports.
        /// </summary>
        cUDPSock.cUDP SvarUDP;
        /// <summary>
        /// This holds whether Shift is down, tracked by Form1_KeyDown and Form1_KeyUp. Holding
        /// Shift during a refresh empties the list instead of marking rows, and holding it during
        /// an upload forces the broadcast address.
        /// </summary>
        bool bShift;
        /// <summary>
        /// TibboUpdate_AnswerArrival adds rows only while this is true. btnRefresh_Click sets it
        /// and btnUpload_Click clears it.
        /// </summary>
        bool bSearch;
        /// <summary>
        /// These hold the values from the last settings dialog closed with OK. btnIP_Click fills
        /// the dialog with them when a unit answers none of its queries; DefProt also supplies the
        /// PR value sent for static addressing.
        /// </summary>
        string DefIp = "";
        string DefNM;
        string DefGW;
        string DefSRV;
        string DefProt;


        /// <summary>
        /// This is the firmware kind that FindFirmwareType finds in a file. btnUpload_Click checks
        /// it against each selected unit's MAC form before anything is sent.
        /// </summary>
        private enum FirmwareEnum
        {
            Unknown = 0,
            Tibbo = 1,
            RaspBerry = 2
        }

        /// <summary>
        /// The column order fixes the SubItems indexes used throughout: 0 is the MAC text, 1
        /// firmware, 2 software, 3 program ID (width 0, so it is hidden), 4 the unit's IP and 5 the
        /// machine number. ImageIndex 0, 1 and 2 select the em1000, em2000 and pi images of
        /// ilSmallIcons.
        /// </summary>
        internal ListView lvUnits;
        internal ColumnHeader ColumnHeader1;
        internal ColumnHeader ColumnHeader2;
        internal ColumnHeader ColumnHeader3;
        internal ColumnHeader ColumnHeader4;
        internal ColumnHeader ColumnHeader5;
        internal Panel Panel3;
        internal Button btnIP;
        internal Button btnUpload;
        internal Button btnRefresh;
        internal Button btnReboot;
        internal Button btnFindIp;
        internal Button btnFactoryRestore;
        private System.Windows.Forms.Timer tmrRefresh;
        internal Button btnPutty;
        internal Button btnSSH;
        internal Button btnConfig;
        private ProgressBar progressBar1;
        internal OpenFileDialog ofdOpenBinDialog;
        private ColumnHeader columnHeader6;
        private ImageList ilIcons;
        private ImageList ilSmallIcons;
        private System.Windows.Forms.Timer tmrConfig;
        private Label lblInfo;
        private System.Windows.Forms.Timer tmrResetProgress;
        private System.ComponentModel.BackgroundWorker bwFirmware;
        private System.Windows.Forms.Timer tmrClean;
        internal Button btnLopNr;
        internal Button btnBlink;
        private ComboBox cmbIp;
        internal Button btnMacAdress;

        /// <summary>
        /// A reply whose MAC matches sActiveMac sets one of these flags. Each wait loop clears both
        /// before it sends and stops as soon as either is true.
        /// </summary>
        bool bSendACK = false;
        bool bSendNACK = false;

        /// <summary>
        /// This is the MAC text that replies must match to set the flags. The comparison is exact
        /// text, so "000.036" does not match "0.36". Some callers store the raw row text and others
        /// the UnLz-normalized form.
        /// </summary>
        string sActiveMac = "";
        /// <summary>
        /// This is the "KEY=VALUE" payload of the last matching kind-5 reply, or empty when that
        /// reply had no closing marker.
        /// </summary>
        string SettingData = "";

        /// <summary>
        /// UploadError, a failed upload in bwFirmware_DoWork and Form1_FormClosing set this. It
        /// ends btnUpload_Click's wait loop, and btnUpload_Click then treats the upload as failed
        /// and reboots the unit.
        /// </summary>
        bool Abort = false;

        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// The CTibboUpdate made here has no event handlers attached, so nothing from its search
        /// reaches the list. btnRefresh_Click and Search1 close it and build a new one that does
        /// have handlers.
        /// </summary>
        public Form1()
        {
            //
            // Required for Windows Form Designer support
            //
            InitializeComponent();

            TibboUpdate = new CTibboUpdate("");
            TibboUpdate.SearchForUnits();

            this.SvarUDP = new cUDPSock.cUDP();


            // Replies to commands sent from this socket come back to this local port. They are
            // raised as MessageReceived events, which is why the handler is attached right after
            // Bind.
            SvarUDP.LocalPort = "17078";
            SvarUDP.ListenOnIP = "";
            SvarUDP.Bind();

            SvarUDP.MessageReceived += SvarUDP_MessageReceived;
            // The first refresh is started by tmrRefresh_Tick after one second, and the timer
            // switches itself off.
            this.tmrRefresh.Enabled = true;
        }

        /// <summary>
        /// This rebuilds the unit list. It sends one UDP "EHLO" broadcast, replaces TibboUpdate
        /// with a searcher that has every handler attached, and asks each listed unit for extended
        /// info three times. Finally it starts the follow-up timers. The progress bar gets Maximum
        /// 3, one step for each round.
        /// </summary>
        private void btnRefresh_Click(object sender, EventArgs e)
        {
            bSearch = true;
            this.Cursor = Cursors.WaitCursor;

            progressBar1.Value = 0;
            progressBar1.Maximum = 3;
            lblInfo.Text = "Letar...";
            lblInfo.BackColor = Color.DarkOrange;
            lblInfo.ForeColor = Color.White;

            // Without Shift, existing rows stay but columns 1 to 5 become "?". A row that answers
            // during the rounds is overwritten by UpdateListView. A row still showing "?" in
            // column 1 is removed by tmrClean_Tick five seconds later.
            if(bShift)
                lvUnits.Items.Clear();
            else
            {
                foreach (ListViewItem lv in lvUnits.Items)
                {
                    lv.SubItems[1].Text = "?";
                    lv.SubItems[2].Text = "?";
                    lv.SubItems[3].Text = "?";
                    lv.SubItems[4].Text = "?";
                    lv.SubItems[5].Text = "?";

                }
            }

            // Units that answer this with a first byte of 6 are added by SvarUDP_MessageReceived,
            // using the sender's address as the IP.
            SvarUDP.RemoteHost = "255.255.255.255";
            SvarUDP.RemotePort = "17079";
            SvarUDP.Send("EHLO");

            // The old instance is closed before its replacement is made, so only one searcher is
            // active at a time.
            TibboUpdate.Close();
            TibboUpdate = new CTibboUpdate("");
            TibboUpdate.XInfoArrival += new CTibboUpdate.XInfoArrivalEventHandler(this.TibboUpdate_XInfoArrival);
            TibboUpdate.AnswerArrival += new CTibboUpdate.AnswerArrivalEventHandler(this.TibboUpdate_AnswerArrival);
            TibboUpdate.UploadProgress += new CTibboUpdate.UploadProgressEventHandler(this.TibboUpdate_UploadProgress);
            TibboUpdate.UploadError += new CTibboUpdate.UploadErrorEventHandler(this.TibboUpdate_UploadError);
            TibboUpdate.UploadFinished += new CTibboUpdate.UploadFinishedEventHandler(this.TibboUpdate_UploadFinished);
            TibboUpdate.UploadTry += new CTibboUpdate.UploadTryEventHandler(this.TibboUpdate_UploadTry);


            TibboUpdate.SearchForUnits();



            // These rounds run three times. Each request sleeps 50 ms and pumps messages, so
            // answers that arrive in between update rows while the loop is still running.
            for(int i = 0; i<3; i++)
            {
                progressBar1.PerformStep();
                foreach (ListViewItem lv in lvUnits.Items)
                {
                    TibboUpdate.TargetMac = lv.Text;
                    TibboUpdate.RequesteXteded("255.255.255.255");

                    Thread.Sleep(50);
                    Application.DoEvents();
                }

                
            }


            this.Cursor = Cursors.Default;
            this.lblInfo.Text = "Klar.";

            // tmrConfig ticks after its default 100 ms, tmrResetProgress after 1500 ms and
            // tmrClean after 5000 ms. Each one switches itself off after a single tick.
            tmrResetProgress.Enabled = true;
            tmrConfig.Enabled = true;
            tmrClean.Enabled = true;
        }

        /// <summary>
        /// An empty message means an ordinary retry, so the attempt number is shown instead. For
        /// example, iTry 2 gives "Laddar upp firmware. Försök 2".
        /// </summary>
        private void TibboUpdate_UploadTry(int iTry, string sMsg)
        {
            if (sMsg == "")
            {
                UpdateLabel("Laddar upp firmware. Försök " + iTry.ToString());
            }
            else
            {
                UpdateLabel(sMsg);
            }
        }

        /// <summary>
        /// This blocks for a fixed time so a unit can restart, advancing the bar once a second
        /// while pumping messages. A dotless NC9300 MAC gets 30 seconds and any other MAC 14
        /// seconds. For example, "0.0.0.0.0.0" waits 14 s.
        /// </summary>
        private void WaitUnit(string mac)
        {
            int iVal = 0;
            if (isNc9300(mac))
                iVal = 30;
            else
                iVal = 14;

            progressBar1.Value = 0;
            progressBar1.Maximum = iVal;
            this.lblInfo.Text = "Väntar på enheten...";
            lblInfo.BackColor = Color.DarkOrange;
            lblInfo.ForeColor = Color.White;

            // The loop relies on the designer's Step of 1. With Maximum 14 the bar steps 14 times,
            // so the wait is about 14 seconds.
            while (progressBar1.Value < progressBar1.Maximum)
            {
                Application.DoEvents();
                Thread.Sleep(1000);
                progressBar1.PerformStep();
            }

            this.lblInfo.Text = "Klar.";

        }

        private void TibboUpdate_UploadFinished(int iResends)
        {
            // Raised on the upload worker; the wait and the refresh below start the window's timers.
            if (this.InvokeRequired)
            {
                this.Invoke(new CTibboUpdate.UploadFinishedEventHandler(this.TibboUpdate_UploadFinished), new object[] { iResends });
                return;
            }
            // The unit waited for is the first selected row, not the upload target recorded in
            // TibboUpdate.
            string currentMac = lvUnits.SelectedItems[0].Text;
            WaitUnit(currentMac);

            this.lblInfo.Text = "Uppladdning av Firmware klar.";
            // The refresh sets bSearch back to true, so search answers add rows again after an
            // upload.
            btnRefresh_Click(null, null);
            
            tmrResetProgress.Enabled = true;




        }

        /// <summary>
        /// Setting Abort ends btnUpload_Click's wait loop, which then reports the upload as aborted
        /// and sends a reboot to the unit.
        /// </summary>
        private void TibboUpdate_UploadError(string sError)
        {
            MessageBox.Show("Fel vid uppladning av firmware: " + sError, "Fel", MessageBoxButtons.OK, MessageBoxIcon.Error);
            Abort = true;
        }

        private void TibboUpdate_UploadProgress(int iPosition)
        {

            // Only positions that are multiples of 2048 update the display. For example, 4096 is
            // shown and 4100 is skipped. The bar's Maximum is the file length, and UpdateProgress
            // caps anything above it.
            if (iPosition % 2048 != 0) return;

            try
            {
                UpdateProgress(iPosition);
                UpdateLabel("Laddar upp firmware: " + iPosition.ToString() + " byte");

            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
            }
        }



        /// <summary>
        /// This fills the details of an existing row. UpdateListView ignores a MAC that has no row.
        /// </summary>
        private void TibboUpdate_XInfoArrival(string MAC, String IP, String Info)
        {
            UpdateListView(MAC, IP, Info);
        }


        /// <summary>
        /// Replies are ignored while bSearch is false. Otherwise the MAC is normalized part by part
        /// before it is added. For example, "000.036.119.001.002.003" becomes "0.36.119.1.2.3", so
        /// the row matches later replies that carry the short form.
        /// </summary>
        private void TibboUpdate_AnswerArrival(string MAC, String IP, String Info)
        {
            if (bSearch)
            {
                string[] sMac = MAC.Split('.');
                MAC = "";
                foreach (string i in sMac)
                {
                    MAC += UnLz(i) + ".";
                }

                if (MAC.EndsWith("."))
                {
                    MAC = MAC.Substring(0, MAC.Length - 1);
                }


                AddListView(MAC, IP);
            }
        }

        private string Lz(string s)
        {
            while (s.Length < 3)
                s = "0" + s;

            return s;
        }

        private string nLz(string s)
        {
            while (s.StartsWith("0") && s.Length > 1)
                s = s.Substring(1);

            return s;
        }

        /// <summary>
        /// This returns true only for non-empty text beginning "0.36". Callers pass normalized
        /// text, because "000.036..." would not match.
        /// </summary>
        private bool isEM1000(string MAC)
        {
            if (String.IsNullOrEmpty(MAC))
                return false;
            else
                if (!MAC.StartsWith("0.36")) return false;
            else
                return true;
        }

        /// <summary>
        /// This is true for every other non-empty MAC, including dotless NC9300 MACs. AddListView
        /// and UpdateListView therefore test isNc9300 last so that its icon wins.
        /// </summary>
        private bool isEM2000(string MAC)
        {
            if (String.IsNullOrEmpty(MAC))
                return false;
            else
                if (MAC.StartsWith("0.36")) return false;
            else
                return true;
        }

        /// <summary>
        /// This treats a MAC with no '.' after its first character as an NC9300 unit, for example
        /// "B827EB010203". Dotted MACs such as "0.36.119.1.2.3" return false.
        /// </summary>
        private bool isNc9300(string MAC)
        {
            if (String.IsNullOrEmpty(MAC))
                return false;
            else
                if (MAC.IndexOf(".") > 0) return false;
            else
                return true;
        }

        /// <summary>
        /// This removes leading zeros from one MAC part by parsing it as an integer. "007" gives
        /// "7" and "000" gives "0". Text longer than three characters, such as a whole dotless MAC,
        /// and non-numeric text come back unchanged.
        /// </summary>
        private string UnLz(string s)
        {
            int value;
            if (s.Length > 3)
                return s;
            else if (int.TryParse(s, out value))
                return value.ToString();
            else
                return s;
        }

        /// <summary>
        /// The MAC's parts as decimal text: the dotted parts of an NC9200 MAC, or the six hex pairs
        /// of an NC9300 MAC, so "B827EB010203" gives "184", "39", "235", "1", "2", "3".
        /// </summary>
        private string[] MacParts(string MAC)
        {
            if (isNc9300(MAC))
                return Enumerable.Range(0, MAC.Length / 2).Select(i => Convert.ToInt32(MAC.Substring(i * 2, 2), 16).ToString()).ToArray();
            return MAC.Split('.');
        }

        private delegate void SetAddListView(string sMac, String sIp);
        /// <summary>
        /// Rows are keyed by exact MAC text, so a second answer with the same text adds nothing.
        /// The new row gets the IP in column 4 and empty text in the other detail columns, which
        /// UpdateListView and tmrConfig_Tick fill in later.
        /// </summary>
        private void AddListView(string sMac, String sIp)
        {
            if (lvUnits.InvokeRequired)
            {
                SetAddListView Setter = new SetAddListView(AddListView);
                lvUnits.Invoke(Setter, new object[] { sMac, sIp });
            }
            else
            {
                foreach (ListViewItem lv in lvUnits.Items)
                {
                    if (lv.Text == sMac)
                        return;
                }

                ListViewItem li = lvUnits.Items.Add(sMac);
                // The three checks overlap, so their order decides the icon. For a dotless MAC
                // isEM2000 sets 1 first, then isNc9300 replaces it with 2.
                if (isEM1000(sMac))
                    li.ImageIndex = 0;
                if (isEM2000(sMac))
                    li.ImageIndex = 1;
                if (isNc9300(sMac))
                    li.ImageIndex = 2;

                li.SubItems.Add("");
                li.SubItems.Add("");
                li.SubItems.Add("");
                li.SubItems.Add(sIp);
                li.SubItems.Add("");



            }
        }

        private delegate void SetUpdateProgress(int iPos);
        /// <summary>
        /// This can be called from any thread and re-invokes itself on the UI thread. A value above
        /// Maximum is capped there, because ProgressBar.Value rejects values outside its range.
        /// </summary>
        private void UpdateProgress(int iPos)
        {
            if (progressBar1.InvokeRequired)
            {
                SetUpdateProgress Setter = new SetUpdateProgress(UpdateProgress);
                this.Invoke(Setter, new object[] { iPos });
            }
            else
            {
                if (iPos > progressBar1.Maximum)
                    progressBar1.Value = progressBar1.Maximum;
                else
                    progressBar1.Value = iPos;
            }

        }

        private delegate void SetUpdateLabel(string sMsg);
        /// <summary>
        /// Upload events may arrive off the UI thread, so the text is set through Invoke when
        /// needed.
        /// </summary>
        private void UpdateLabel(string sMsg)
        {
            if (lblInfo.InvokeRequired)
            {
                SetUpdateLabel Setter = new SetUpdateLabel(UpdateLabel);
                this.Invoke(Setter, new object[] { sMsg });
            }
            else
            {
                lblInfo.Text = sMsg;
            }

        }

        private delegate void SetUpdateListView(string sMac, String sIp, string sData);
        /// <summary>
        /// The reply MAC and each row MAC are both normalized with UnLz before they are compared,
        /// so a row "000.036.119.1.2.3" matches a reply "0.36.119.1.2.3". sData is split on '/':
        /// part 0 goes to Firmware, part 1 to the hidden ID column and part 2, cut at '|', to
        /// Software. For example, "V1/ID7/App 2|x" gives "V1", "ID7" and "App 2". A MAC with no row
        /// only triggers a column resize.
        /// </summary>
        private void UpdateListView(string sMac, String sIp, string sData)
        {
            if (lvUnits.InvokeRequired)
            {
                SetUpdateListView Setter = new SetUpdateListView(UpdateListView);
                lvUnits.Invoke(Setter, new object[] { sMac, sIp, sData });
            }
            else
            {
                Console.WriteLine(sMac);
                string[] sMac1 = sMac.Split('.');
                sMac = "";
                foreach (string i in sMac1)
                {
                    sMac += UnLz(i) + ".";
                }

                if (sMac.EndsWith("."))
                {
                    sMac = sMac.Substring(0, sMac.Length-1);
                }

                foreach (ListViewItem lv in lvUnits.Items)
                {
                    string[] st1 = lv.Text.Split('.');
                    string sms = "";

                    foreach (string i in st1)
                    {
                        sms += UnLz(i) + ".";
                    }

                    if (sms.EndsWith("."))
                    {
                        sms = sms.Substring(0, sms.Length - 1);
                    }


                    if (sMac == sms)
                    {
                        string[] st = sData.Split('/');
                        if (isEM1000(sMac))
                            lv.ImageIndex = 0;
                        if (isEM2000(sMac))
                            lv.ImageIndex = 1;
                        if (isNc9300(sMac))
                            lv.ImageIndex = 2;


                        if (st.Length > 0)
                            lv.SubItems[1].Text = st[0];


                        if (st.Length > 2)
                        {
                            string[] s1 = st[2].Split('|');
                            lv.SubItems[2].Text = s1[0];
                        }

                        if (st.Length > 1)
                            lv.SubItems[3].Text = st[1];

                        lv.SubItems[4].Text = sIp;

                        return;
                    }
                }

                lvUnits.AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent);
            }

        }

        

        /// <summary>
        /// Abort is set first so that a running upload wait loop stops, and then both network
        /// objects are closed.
        /// </summary>
        private void Form1_FormClosing(object sender, System.Windows.Forms.FormClosingEventArgs e)
        {
            Abort = true;
            TibboUpdate.Close();
            SvarUDP.Close();

        }


        private string SuggestIP(string ip)
        {
            string[] s = ip.Split('.');

            if (s.Length == 4)
            {
                return string.Join(".", s, 0, 3);
            }

            return "";
        }

        /// <summary>
        /// The prompt starts with the selected local address's prefix from SuggestIP. Cancel
        /// returns an empty string, and nothing is sent. A unit that answers the single "EHLO" is
        /// added through SvarUDP_MessageReceived like a broadcast answer.
        /// </summary>
        private void btnFindIp_Click(object sender, EventArgs e)
        {


            string ip = Microsoft.VisualBasic.Interaction.InputBox("Ange manuell IP att söka på", "Manuell sökning",SuggestIP(cmbIp.Text));

            if(!string.IsNullOrEmpty(ip))
            {

                // Skicka sökningen.
                SvarUDP.RemoteHost = ip;
                SvarUDP.RemotePort = "17079";
                SvarUDP.Send("EHLO");
            }



        }

        /// <summary>
        /// A reply is read as ASCII. Byte 0 is its kind, the MAC text runs from index 1 up to the
        /// first \x01 character and any payload follows it. A reply that has no \x01 after byte 0
        /// is dropped. Only a reply whose MAC equals sActiveMac touches the flags.
        /// </summary>
        private void SvarUDP_MessageReceived(ref cUDPSock.cUDP Client, byte[] Data)
        {

            if (Data == null || Data.Length == 0)
                return;

            string s = Encoding.ASCII.GetString(Data);
            Console.WriteLine(s);
            // Kind 5 answers a QURY. The payload is kept only when the message ends in \x04;
            // otherwise SettingData stays empty and the waiting query records no result. Either
            // way the ACK flag ends the wait.
            if (Data[0] == 5)
            {

                int idx = s.IndexOf("\x01");
                if (idx < 1)
                    return;
                string ms = s.Substring(1, idx - 1);



                if (ms == this.sActiveMac)
                {
                    

                    if (s.EndsWith("\x04"))
                    {
                        this.SettingData = s.Substring( idx + 1, s.Length - idx - 1 - 1);
                    }
                    else
                    {
                        this.SettingData = "";
                    }

                    bSendACK = true;

                }

            }
            // Kind 6 answers EHLO. The unit is listed under its normalized MAC with the sender's
            // address, and it also acknowledges a pending command.
            if (Data[0] == 0x6)
            {
                int idx = s.IndexOf("\x01");
                if (idx < 1)
                    return;
                string ms = s.Substring(1, idx - 1);
                string m = ms;
                string[] sMac1 = ms.Split('.');
                ms = "";
                foreach (string i in sMac1)
                {
                    ms += UnLz(i) + ".";
                }

                if (ms.EndsWith("."))
                {
                    ms = ms.Substring(0, ms.Length - 1);
                }



                // This compares the raw MAC text rather than the normalized ms. It therefore
                // matches only when the unit's reply uses the same form as sActiveMac.
                if (m == this.sActiveMac)
                    bSendACK = true;

                AddListView(ms, Client.RemoteHost);
            }
            if (Data[0] == 0xd)
            {
                int idx = s.IndexOf((char)0x01);
                if (idx > 1)
                {
                    // The MAC here is taken as idx - 2 characters, so for this kind the character
                    // just before \x01 is not part of it.
                    string ms = s.Substring(1, idx - 2);

                    if (ms == this.sActiveMac)
                        bSendACK = true;
                }
            }
            // Kind 0x15 is a refusal. It sets the NACK flag, which btnIP_Click reports as settings
            // not accepted.
            if (Data[0] == 0x15)
            {
                int idx = s.IndexOf((char)0x01);
                if (idx > 0)
                {
                    string ms = s.Substring(1, idx - 1);

                    if (ms == this.sActiveMac)
                        bSendNACK = true;
                }
            }
        }

        private void btnScan_Click(object sender, EventArgs e)
        {
            for (var i = 1; i < 255; i++)
            {
                SvarUDP.RemoteHost = "192.168.10." + i.ToString();
                SvarUDP.RemotePort = "17079";
                SvarUDP.Send("EHLO");

                Thread.Sleep(100);

            }

        }

        /// <summary>
        /// This reads six settings from the first selected unit, one QURY each, and shows them in
        /// Form2. On OK it broadcasts a STOR with the edited values, reports the reply and waits
        /// for the unit to restart. A refresh follows whether the dialog was accepted or cancelled.
        /// </summary>
        private void btnIP_Click(object sender, EventArgs e)
        {
            if (lvUnits.SelectedItems != null)
                if (lvUnits.SelectedItems.Count > 0)
                {
                    string sMac = lvUnits.SelectedItems[0].Text;
                    sActiveMac = sMac;

                    List<string> commands = new List<string>();
                    List<string> results = new List<string>();

                    commands.AddRange(new string[] { "PR", "SR", "IP", "NM", "GW", "DH" });

                    this.lblInfo.BackColor = Color.DarkOrange;
                    this.lblInfo.ForeColor = Color.White;
                    this.lblInfo.Text = "Läser inställningar...";

                    progressBar1.Value = 0;
                    progressBar1.Maximum = commands.Count;
                    foreach (string c in commands)
                    {
                        // The flags and SettingData are cleared before each send, so a late reply
                        // from the previous query ends the wait for this one.
                        this.bSendACK = false;
                        this.bSendNACK = false;
                        this.SettingData = "";

                        // A query is "QURY", a tab, the MAC text as shown in the row, the
                        // two-letter code and \x1a. For example, the MAC "0.36.119.1.2.3" and the
                        // code "IP" give "QURY\t0.36.119.1.2.3IP\x1a".
                        string s = "QURY\t" + sMac + c + "\x1a";

                        Thread.Sleep(100);
                        SvarUDP.RemoteHost = "255.255.255.255";
                        SvarUDP.RemotePort = "17079";
                        SvarUDP.Send(s);

                        progressBar1.PerformStep();
                        DateTime dt = DateTime.Now;
                        // This busy-waits up to 5 s per setting while pumping messages, so kind-5
                        // replies can set the flags. A timeout leaves SettingData empty.
                        while ((!bSendNACK && !bSendACK) && (DateTime.Now < dt.AddSeconds(5)))
                        {
                            Application.DoEvents();
                        }

                        // Each answered setting is kept as "KEY=VALUE" text for GetSetting.
                        // Settings that did not answer are absent, so GetSetting returns "" for
                        // them.
                        if (this.SettingData != "") results.Add(this.SettingData);

                    }

                    Form2 f = new Form2();
                    f.txtIP.Text = GetSetting(results, "IP");
                    f.txtNetmask.Text = GetSetting(results, "NM");
                    f.txtGateway.Text = GetSetting(results, "GW");
                    f.txtServerIP.Text = GetSetting(results, "SR");

                    if (results.Count == 0)
                    {

                        f.txtIP.Text = SuggestIP(this.DefIp);
                        f.txtNetmask.Text = this.DefNM;
                        f.txtGateway.Text = this.DefGW;
                        f.txtServerIP.Text = this.DefSRV;
                        f.txtProtnum.Text = this.DefProt;
                    }



                    // Only the exact text "1" counts as DHCP on. A missing value leaves the box
                    // unchecked.
                    if (GetSetting(results, "DH") == "1")
                        f.chkDHCP.Checked = true;
                    else
                        f.chkDHCP.Checked = false;


                    if (f.ShowDialog(this) == DialogResult.OK)
                    {

                        this.DefIp = f.txtIP.Text;
                        this.DefNM = f.txtNetmask.Text;
                        this.DefGW = f.txtGateway.Text;
                        this.DefSRV = f.txtServerIP.Text;
                        this.DefProt = f.txtProtnum.Text;

                        string sIp = lvUnits.SelectedItems[0].SubItems[4].Text;

                        // The MAC is normalized before STOR, and sActiveMac is updated to match,
                        // so that the reply check compares the same form that was sent.
                        string[] sMac1 = sMac.Split('.');
                        sMac = "";
                        foreach (string i in sMac1)
                        {
                            sMac += UnLz(i) + ".";
                        }

                        if (sMac.EndsWith("."))
                        {
                            sMac = sMac.Substring(0, sMac.Length - 1);
                        }
                        sActiveMac = sMac;

                        this.bSendACK = false;
                        this.bSendNACK = false;

                        // A store is "STOR", a tab, the MAC, \x02, then "KEY=VALUE\n" lines, ended
                        // by \x1a. With DHCP on, only DH and the unit's current PR are sent.
                        string s = "STOR\t"+sMac+"\x02";

                        if (f.chkDHCP.Checked)
                        {
                            s += "DH=1\n";
                            s += "PR=" + GetSetting(results, "PR") + "\n";
                        }
                        else
                        {
                            s += "DH=0\n";
                            s += "SR=" + f.txtServerIP.Text + "\n";
                            s += "IP=" + f.txtIP.Text + "\n";
                            s += "NM=" + f.txtNetmask.Text + "\n";
                            s += "GW=" + f.txtGateway.Text + "\n";
                            // A protocol read as "1", or not read at all, is replaced by the
                            // dialog's protocol number. Any other value is sent back unchanged.
                            // For example, a read PR of "3" sends "PR=3", and a read "1" with "2"
                            // in the dialog sends "PR=2".
                            if (GetSetting(results, "PR") == "1" || (GetSetting(results, "PR") == ""))
                            {
                                s += "PR=" + this.DefProt + "\n";
                            }
                            else
                            {
                                s += "PR=" + GetSetting(results, "PR") + "\n";
                            }
                        }
                        s += "\x1a";

                        Thread.Sleep(500);
                        SvarUDP.RemoteHost = "255.255.255.255";
                        SvarUDP.RemotePort = "17079";
                        SvarUDP.Send(s);

                        DateTime dt = DateTime.Now;
                        while ((!bSendNACK && !bSendACK) && (DateTime.Now < dt.AddSeconds(5)))
                        {
                            Application.DoEvents();
                        }

                        // NACK is checked first, so a refusal is reported even if an ACK also
                        // arrived during the same wait.
                        if (bSendNACK)
                        {
                            MessageBox.Show("Inställningarna INTE Ok.");
                        }
                        else
                            if (bSendACK)
                        {
                            MessageBox.Show("Inställningarna skickade.");
                        }
                        else
                        {
                            MessageBox.Show("Inget svar.");
                        }
                        // The unit may restart with new addresses, so the list is refreshed only
                        // after this wait.
                        WaitUnit(sActiveMac);

                    }

                    

                    tmrResetProgress.Enabled = true;


                    btnRefresh_Click(null, null);

                }
        }

        private string GetSetting(List<string> result, string v)
        {
            foreach (string s in result)
            {
                string[] s1 = s.Split('=');
                if (s1[0] == v)
                    return s1[1];
            }

            return "";

        }

        /// <summary>
        /// This runs the same search as the refresh button once the window is displayed.
        /// </summary>
        private void Form1_Shown(object sender, EventArgs e)
        {
            btnRefresh_Click(null, null);

        }

        /// <summary>
        /// Only a Yes answer continues. The form is disabled while every selected unit gets an ERAS
        /// command with its normalized MAC. Each unit is given up to 5 s to reply, and then one
        /// shared wait follows.
        /// </summary>
        private void btnFactoryRestore_Click(object sender, EventArgs e)
        {
            if (lvUnits.SelectedItems != null)
            {
                if (MessageBox.Show("Detta vill fabriksåtersälla inställningarna i enheten. \nÄr du säker", "Fabriksåterställning", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Warning) != DialogResult.Yes) return;

                this.Enabled = false;


                foreach (ListViewItem lv in lvUnits.SelectedItems)
                {
                    string sMac = lv.Text;





                    string[] sMac1 = sMac.Split('.');
                    sMac = "";
                    foreach (string i in sMac1)
                    {
                        sMac += UnLz(i) + ".";
                    }

                    if (sMac.EndsWith("."))
                    {
                        sMac = sMac.Substring(0, sMac.Length - 1);
                    }
                    sActiveMac = sMac;

                    this.bSendACK = false;
                    this.bSendNACK = false;

                    // An erase is "ERAS", a tab, the normalized MAC and \x1a. The reply only ends
                    // the wait, and it is not reported to the user.
                    string s = "ERAS\t" + sMac + "\x1a";

                    Thread.Sleep(500);
                    SvarUDP.RemoteHost = "255.255.255.255";
                    SvarUDP.RemotePort = "17079";
                    SvarUDP.Send(s);

                    DateTime dt = DateTime.Now;
                    while ((!bSendNACK && !bSendACK) && (DateTime.Now < dt.AddSeconds(5)))
                    {
                        Application.DoEvents();
                    }
                    this.lblInfo.Text = "Väntar på enheten...";
                    lblInfo.BackColor = Color.DarkOrange;
                    lblInfo.ForeColor = Color.White;
                }

                // A placeholder dotted MAC selects the 14-second wait for the whole batch,
                // whatever kind of units were erased.
                WaitUnit("0.0.0.0.0.0");

                  


                tmrResetProgress.Enabled = true;
                this.Enabled = true;
            }
        }

        /// <summary>
        /// The timer is switched off first so that this refresh runs only once.
        /// </summary>
        private void tmrRefresh_Tick(object sender, EventArgs e)
        {
            tmrRefresh.Enabled = false;
            btnRefresh_Click(null, null);
        }

        /// <summary>
        /// Most actions need a selected row. SSH and putty.exe are offered only for dotless NC9300
        /// MACs, since those commands go to the unit's IP.
        /// </summary>
        private void lvUnits_SelectedIndexChanged(object sender, EventArgs e)
        {


            if (lvUnits.SelectedItems != null)
            {
                if (lvUnits.SelectedItems.Count > 0)
                {
                    string sMac = lvUnits.SelectedItems[0].Text;



                    btnReboot.Enabled = true;
                    btnFactoryRestore.Enabled = true;
                    btnIP.Enabled = true;
                    btnConfig.Enabled = true;
                    btnUpload.Enabled = true;
                    if (isNc9300(sMac))
                    {
                        btnSSH.Enabled = true;
                        btnPutty.Enabled = true;
                    }
                    else
                    {
                        btnSSH.Enabled = false;
                        btnPutty.Enabled = false;
                    }

                    btnBlink.Enabled = true;
                }
                else
                {
                    btnReboot.Enabled = false;
                    btnFactoryRestore.Enabled = false;
                    btnIP.Enabled = false;
                    btnConfig.Enabled = false;
                    btnUpload.Enabled = false;
                    btnSSH.Enabled = false;
                    btnPutty.Enabled = false;
                    btnBlink.Enabled = false;
                }
            }
            else
            {
                btnReboot.Enabled = false;
                btnFactoryRestore.Enabled = false;
                btnIP.Enabled = false;
                btnConfig.Enabled = false;
                btnUpload.Enabled = false;
                btnSSH.Enabled = false;
                btnPutty.Enabled = false;
                btnBlink.Enabled = false;
            }
        }

        /// <summary>
        /// The first selected row is used, which relies on the button being enabled only when a row
        /// is selected. The reboot goes through TibboUpdate with the normalized MAC, and then the
        /// fixed restart wait runs.
        /// </summary>
        private void btnReboot_Click(object sender, EventArgs e)
        {
            if (lvUnits.SelectedItems != null)
            {
                string sMac = lvUnits.SelectedItems[0].Text;

                string[] sMac1 = sMac.Split('.');
                sMac = "";
                foreach (string i in sMac1)
                {
                    sMac += UnLz(i) + ".";
                }

                if (sMac.EndsWith("."))
                {
                    sMac = sMac.Substring(0, sMac.Length - 1);
                }

                sActiveMac = sMac;

                TibboUpdate.TargetMac = sMac;
                TibboUpdate.SendReboot();

                this.lblInfo.Text = "Väntar på enheten...";
                lblInfo.BackColor = Color.DarkOrange;
                lblInfo.ForeColor = Color.White;

                WaitUnit(sMac);
                tmrResetProgress.Enabled = true;

            }
        }

        /// <summary>
        /// "SSHD" is sent straight to the unit's IP in column 4, not broadcast. The handler then
        /// waits up to 5 s for a reply whose MAC matches the normalized sActiveMac, and the result
        /// is not shown.
        /// </summary>
        private void btnSSH_Click(object sender, EventArgs e)
        {
            if (lvUnits.SelectedItems != null)
            {
                string sMac = lvUnits.SelectedItems[0].Text;
                string sIp = lvUnits.SelectedItems[0].SubItems[4].Text;

                string[] sMac1 = sMac.Split('.');
                sMac = "";
                foreach (string i in sMac1)
                {
                    sMac += UnLz(i) + ".";
                }

                if (sMac.EndsWith("."))
                {
                    sMac = sMac.Substring(0, sMac.Length - 1);
                }
                sActiveMac = sMac;


                this.bSendACK = false;
                this.bSendNACK = false;

                string s = "SSHD";

                Thread.Sleep(500);
                SvarUDP.RemoteHost = sIp;
                SvarUDP.RemotePort = "17079";
                SvarUDP.Send(s);

                DateTime dt = DateTime.Now;
                while ((!bSendNACK && !bSendACK) && (DateTime.Now < dt.AddSeconds(5)))
                {
                    Application.DoEvents();
                }
            }

        }

        /// <summary>
        /// This returns the 32-bit program folder. A 64-bit process (pointer size 8) or a 32-bit
        /// process on 64-bit Windows, detected by PROCESSOR_ARCHITEW6432 being set, reads
        /// ProgramFiles(x86). Otherwise it reads ProgramFiles.
        /// </summary>
        private static string ProgramFilesx86()
        {
            if (8 == IntPtr.Size
                || (!String.IsNullOrEmpty(Environment.GetEnvironmentVariable("PROCESSOR_ARCHITEW6432"))))
            {
                return Environment.GetEnvironmentVariable("ProgramFiles(x86)");
            }

            return Environment.GetEnvironmentVariable("ProgramFiles");
        }


        /// <summary>
        /// This looks for PuTTY\putty.exe in four folders in a fixed order and starts the first one
        /// found with "-ssh" and the unit's IP. When none exists, nothing happens.
        /// </summary>
        private void btnPutty_Click(object sender, EventArgs e)
        {
            if (lvUnits.SelectedItems != null)
            {
                string sIp = lvUnits.SelectedItems[0].SubItems[4].Text;

                string programDir;
                string filename;

                filename = "";

                programDir = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles);
                if (System.IO.File.Exists(programDir + @"\PuTTY\putty.exe"))
                {
                    filename = (programDir + @"\PuTTY\putty.exe");
                }
                else
                {
                    programDir = ProgramFilesx86();
                    if (System.IO.File.Exists(programDir + @"\PuTTY\putty.exe"))
                    {
                        filename = (programDir + @"\PuTTY\putty.exe");
                    }
                    else
                    {
                        programDir = Environment.ExpandEnvironmentVariables("%ProgramW6432%");
                        if (System.IO.File.Exists(programDir + @"\PuTTY\putty.exe"))
                        {
                            filename = (programDir + @"\PuTTY\putty.exe");
                        }
                        else
                        {
                            programDir = Environment.ExpandEnvironmentVariables("%ProgramFiles%");
                            if (System.IO.File.Exists(programDir + @"\PuTTY\putty.exe"))
                            {
                                filename = (programDir + @"\PuTTY\putty.exe");
                            }
                        }
                    }
                }





                if (filename != "")
                {

                    string parameters = "-ssh " + sIp;
                    System.Diagnostics.Process.Start(filename, parameters);
                }
            }

        }

        /// <summary>
        /// This queries 24 settings one at a time from the first selected unit, using the same QURY
        /// handshake as btnIP_Click with a 5 s limit for each. It lists every answered "KEY=VALUE"
        /// line in a message box, so a unit that never answers can take up to about two minutes.
        /// </summary>
        private void btnConfig_Click(object sender, EventArgs e)
        {
            if (lvUnits.SelectedItems != null)
            {
                if (lvUnits.SelectedItems.Count > 0)
                {
                    string sMac = lvUnits.SelectedItems[0].Text;


                    string[] sMac1 = sMac.Split('.');
                    sMac = "";
                    foreach (string i in sMac1)
                    {
                        sMac += UnLz(i) + ".";
                    }

                    if (sMac.EndsWith("."))
                    {
                        sMac = sMac.Substring(0, sMac.Length - 1);
                    }

                    sActiveMac = sMac;

                    List<string> commands = new List<string>();
                    List<string> results = new List<string>();


                    commands.AddRange(new string[] { "NR", "SR", "GR", "DH", "IP", "NM", "GW", "BR", "DB", "SB", "PB", "PR", "ST", "RT", "KT", "BS", "WX", "CD", "NB", "RI", "RN", "RG", "WS", "WP" });


                    this.lblInfo.Text = "Hämtar konfiguration";
                    lblInfo.BackColor = Color.DarkOrange;
                    lblInfo.ForeColor = Color.White;

                    progressBar1.Value = 0;
                    progressBar1.Maximum = commands.Count;
                    foreach (string c in commands)
                    {
                        this.bSendACK = false;
                        this.bSendNACK = false;
                        this.SettingData = "";

                        string s = "QURY\t" + sMac + c + "\x1a";

                        Thread.Sleep(100);
                        SvarUDP.RemoteHost = "255.255.255.255";
                        SvarUDP.RemotePort = "17079";
                        SvarUDP.Send(s);

                        progressBar1.PerformStep();
                        DateTime dt = DateTime.Now;
                        while ((!bSendNACK && !bSendACK) && (DateTime.Now < dt.AddSeconds(5)))
                        {
                            Application.DoEvents();
                        }



                        if (this.SettingData != "") results.Add(this.SettingData);

                    }

                    this.lblInfo.Text = "Klar.";

                    // When no setting answered, no box is shown, and only the status text changes
                    // to "Klar.".
                    if (results.Count > 0)
                    {
                        string s1 = string.Join("\r\n", results.ToArray());
                        MessageBox.Show(s1, "Konfiguration", MessageBoxButtons.OK, MessageBoxIcon.Information);


                    }

                    tmrResetProgress.Enabled = true;
                }
            }
        }

        /// <summary>
        /// The whole file is read into memory. A file starting with "MZ" and having the extension
        /// .fw is RaspBerry. A file ending in "TBIN" and having the extension .bin is Tibbo. The
        /// extension test ignores case, so "image.FW" counts. A .bin file without that ending stays
        /// Unknown.
        /// </summary>
        private FirmwareEnum FindFirmwareType(string fw)
        {
            byte[] data = System.IO.File.ReadAllBytes(fw);

            FirmwareEnum retv = FirmwareEnum.Unknown;
            if ((data.Length >= 2) && (data[0] == 'M') && (data[1] == 'Z') && Path.GetExtension(fw).ToUpper() == ".FW")
            {
                retv = FirmwareEnum.RaspBerry;
            }

            // This reads the last four bytes, so a file shorter than four bytes stays Unknown.
            if ((data.Length >= 4) && (data[data.Length - 4] == 'T') && (data[data.Length - 3] == 'B') && (data[data.Length - 2] == 'I') && (data[data.Length - 1] == 'N') && Path.GetExtension(fw).ToUpper() == ".BIN")
            {
                retv = FirmwareEnum.Tibbo;
            }


            return retv;
        }

        public bool CompareSpan(string sIp1, List<string> sIp2)
        {
            string[] s1 = sIp1.Split('.');
            string[] s2;

            foreach(string sip in sIp2)
            {
                s2 = sip.Split('.');


                if ((s1.Length>=3) && (s2.Length >= 3))
                {
                    if ((s1[0] == s2[0]) && (s1[1] == s2[1]) && (s1[2] == s2[2]))
                    {
                        return true;
                    }
                }
            }


            return false;
        }

        /// <summary>
        /// This lists the local host's addresses as text, so that btnUpload_Click can tell whether
        /// a unit is on a directly reachable subnet.
        /// </summary>
        public List<string> IPAddress()
        {
            List<string> sList = new List<string>();

            string strHostName = System.Net.Dns.GetHostName();
            IPHostEntry ipEntry = System.Net.Dns.GetHostByName(strHostName);
            IPAddress[] addr = ipEntry.AddressList;

            foreach (var addr1 in addr)
            {
                sList.Add(addr1.ToString());
            }


            return sList;
        }

        /// <summary>
        /// For each selected unit in turn, this checks the firmware kind, picks a target address,
        /// rebuilds TibboUpdate with only the upload handlers and runs bwFirmware. The form stays
        /// disabled while it polls every 100 ms. A failure or error ends the wait through Abort and
        /// triggers a reboot, and every unit is then given the fixed restart wait.
        /// </summary>
        private void btnUpload_Click(object sender, EventArgs e)
        {
            bSearch = false;
            if (lvUnits.SelectedItems != null)
            {
                if (lvUnits.SelectedItems.Count > 0)
                {
                    MessageBox.Show("Obs! Ladda endast upp ny programvara i enheterna i enighet med Exempelbolaget och om du vet vad du gör.\r\nFelaktig programvara kan skada enheten permanent.", "Varning!", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    if (ofdOpenBinDialog.ShowDialog() == DialogResult.OK)
                    {
                        string sIp;

                        FirmwareEnum fwtype = FindFirmwareType(ofdOpenBinDialog.FileName);


                        if (fwtype == FirmwareEnum.Unknown)
                        {
                            MessageBox.Show("Obs! Firmwaret kunde inte identifieras automatiskt!\r\nKontrollera att du valt rätt fil", "Varning!", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                            return;
                        }

                        foreach (ListViewItem lv in lvUnits.SelectedItems)
                        {
                            // A unit whose kind does not match the file stops the whole run. Units
                            // after it in the selection are not uploaded.
                            if ((isNc9300(lv.Text) && fwtype != FirmwareEnum.RaspBerry) || (!isNc9300(lv.Text) && fwtype != FirmwareEnum.Tibbo))
                            {
                                MessageBox.Show("Obs! Firmwaret stämmer inte överens med enheten!\r\nKontrollera att du valt rätt fil", "Varning!", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                                return;
                            }

                            if (lv.Text != "")
                            {
                                lblInfo.Text = "Laddar upp firmware till " + lv.Text + "...";
                                lblInfo.BackColor = Color.DarkOrange;
                                lblInfo.ForeColor = Color.White;

                                sIp = lv.SubItems[4].Text;


                                // The upload goes to the unit's own IP only when that IP is known,
                                // shares a three-part prefix with a local address and Shift is not
                                // held. Otherwise it is broadcast.
                                if (sIp=="")
                                {
                                    sIp = "255.255.255.255";
                                }
                                else
                                {
                                    if (!CompareSpan(sIp, this.IPAddress()))
                                    {
                                        sIp = "255.255.255.255";
                                    }

                                    if (bShift)
                                    {
                                        sIp = "255.255.255.255";
                                    }
                                }


                                TibboUpdate.Close();
                                TibboUpdate = new CTibboUpdate("");
                                TibboUpdate.UploadProgress += new CTibboUpdate.UploadProgressEventHandler(this.TibboUpdate_UploadProgress);
                                TibboUpdate.UploadError += new CTibboUpdate.UploadErrorEventHandler(this.TibboUpdate_UploadError);
                                TibboUpdate.UploadFinished += new CTibboUpdate.UploadFinishedEventHandler(this.TibboUpdate_UploadFinished);
                                TibboUpdate.UploadTry += new CTibboUpdate.UploadTryEventHandler(this.TibboUpdate_UploadTry);
                                TibboUpdate.TargetMac = lv.Text;

                                progressBar1.Value = 0;
                                // The bar counts bytes, so its Maximum is the file length.
                                // TibboUpdate_UploadProgress then reports positions against it.
                                progressBar1.Maximum = (int)(new FileInfo(ofdOpenBinDialog.FileName)).Length;

                                this.Enabled = false;
                                // The worker receives the target address as its argument. The loop
                                // below keeps the UI pumping until the worker finishes or Abort is
                                // set.
                                bwFirmware.RunWorkerAsync(sIp);

                                Abort = false;
                                while (bwFirmware.IsBusy)
                                {
                                    Thread.Sleep(100);
                                    Application.DoEvents();
                                    if (Abort)
                                    {
                                        break;
                                    }
                                }


                                // After an abort the unit is rebooted through TibboUpdate so that
                                // it restarts before the fixed wait.
                                if (Abort)
                                {
                                    lblInfo.Text = "Uppladdning av firmware avbruten!";
                                    lblInfo.BackColor = Color.Red;
                                    Application.DoEvents();
                                    Thread.Sleep(1000);
                                    TibboUpdate.TargetMac = lv.Text;
                                    TibboUpdate.SendReboot();
                                }
                                else
                                {
                                    lblInfo.Text = "Uppladdning av firmware klar!";
                                    lblInfo.BackColor = Color.Green;
                                    Application.DoEvents();
                                }
                                WaitUnit(lv.Text);
                                lv.ImageIndex = 0;

                                this.Enabled = true;
                                btnRefresh.Enabled = true;
                            }
                        }
                    }
                }

            }

            tmrResetProgress.Enabled = true;


        }

        /// <summary>
        /// KeyPreview is set on the form, so Shift is seen whichever control has focus.
        /// </summary>
        private void Form1_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.ShiftKey)
                bShift = true;

        }

        private void Form1_KeyUp(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.ShiftKey)
                bShift = false;

        }

        /// <summary>
        /// This fills the machine-number column. It stops tmrResetProgress so the orange status is
        /// not reset during the run, then queries NR from each row with a 2 s limit. A reply
        /// "NR=123" writes "123" to column 5.
        /// </summary>
        private void tmrConfig_Tick(object sender, EventArgs e)
        {

            tmrResetProgress.Enabled = false;

            lblInfo.BackColor = Color.DarkOrange;
            lblInfo.ForeColor = Color.White;
            lblInfo.Text = "Hämtar maskinnummer...";

            tmrConfig.Enabled = false;

            foreach(ListViewItem lv in lvUnits.Items)
            {
                
                string sMac = lv.Text;

                sActiveMac = sMac;
                this.bSendACK = false;
                this.bSendNACK = false;
                SettingData = "";

                // The row text is sent as it is, without UnLz, and sActiveMac holds the same text,
                // so the reply has to carry the MAC in that form to be matched.
                string s = "QURY\t" + sMac + "NR" + "\x1a";
                
                Thread.Sleep(100);
                SvarUDP.RemoteHost = "255.255.255.255";
                SvarUDP.RemotePort = "17079";
                SvarUDP.Send(s);

                progressBar1.PerformStep();
                DateTime dt = DateTime.Now;
                while ((!bSendNACK && !bSendACK) && (DateTime.Now < dt.AddSeconds(2)))
                {
                    Application.DoEvents();
                }
                    if (this.SettingData != "") {
                    string []s1 = SettingData.Split('=');
                    if (s1[0] == "NR")
                    {
                        lv.SubItems[5].Text = s1[1];
                    }
                }

            }

            this.lblInfo.Text = "Klar.";

            tmrResetProgress.Enabled = true;

        }

        /// <summary>
        /// This one-shot tick empties the bar and returns the status label to its idle colour.
        /// </summary>
        private void tmrResetProgress_Tick(object sender, EventArgs e)
        {
            tmrResetProgress.Enabled = false;
            progressBar1.Value = 0;
            lblInfo.BackColor = System.Drawing.SystemColors.MenuHighlight;
        }

        private void Panel3_Paint(object sender, PaintEventArgs e)
        {

        }

        /// <summary>
        /// This runs on the worker thread. It chooses the upload call from the target MAC's form,
        /// not from the file, since btnUpload_Click has already matched the two. A false result
        /// sets Abort, which ends the UI wait.
        /// </summary>
        private void bwFirmware_DoWork(object sender, DoWorkEventArgs e)
        {
            string sIp = (string)e.Argument;

            FirmwareEnum identifiedFirmwareType = FirmwareEnum.Tibbo;
            if (isNc9300(TibboUpdate.TargetMac))
            {
                identifiedFirmwareType = FirmwareEnum.RaspBerry;
            }

            if (identifiedFirmwareType == FirmwareEnum.RaspBerry)
            {
                if (TibboUpdate.UploadFirmwareNC9300(ofdOpenBinDialog.FileName, sIp))
                {

                }
                else
                    Abort = true;
            }
            else
            
                if (identifiedFirmwareType == FirmwareEnum.Tibbo)
            {
                    if (TibboUpdate.UploadFirmware(ofdOpenBinDialog.FileName, sIp))
                {

                }
                else
                    Abort = true;


            }

        }

        /// <summary>
        /// This runs once, five seconds after a search, and removes rows whose Firmware column
        /// still shows "?" from btnRefresh_Click. It walks backwards so that removing a row does
        /// not shift rows it has yet to visit.
        /// </summary>
        private void tmrClean_Tick(object sender, EventArgs e)
        {
            tmrClean.Enabled = false;

            for(int l = lvUnits.Items.Count-1; l>=0; l--)
            {
                ListViewItem lv = lvUnits.Items[l];

                if (lv.SubItems[1].Text == "?")
                {
                    lv.Remove();
                }

            }

        }

        private void btnLopNr_Click(object sender, EventArgs e)
        {
            string sInput = Microsoft.VisualBasic.Interaction.InputBox("Ange första löpnr", "Löpnr");
            if (string.IsNullOrEmpty(sInput))
                return;
            // A non-numeric entry, like an empty entry or Cancel, returns.
            int lopnr;
            if (!int.TryParse(sInput, out lopnr))
                return;
            List<string> list = new List<string>();
            foreach (ListViewItem lv in lvUnits.Items)
            {
                string[] split = MacParts(lv.Text);
                string week = "";
                // The year and week come from the current culture's calendar, week rule and first
                // day of week, so the same date can give a different week on another system.
                System.Globalization.DateTimeFormatInfo fi = System.Globalization.DateTimeFormatInfo.CurrentInfo;
                DateTime dt = DateTime.Now;
                System.Globalization.Calendar cal = fi.Calendar;
                week = dt.ToString("yy");
                week += cal.GetWeekOfYear(dt, fi.CalendarWeekRule, fi.FirstDayOfWeek).ToString("00");

                // Columns are MAC parts 4 and 5 as three digits, then two-digit year and week,
                // then a running number. For example, with parts 4,5 = 12,3 in week 7 of 2024 and
                // start 100, the line is "012-003-2407-100". An NC9300 MAC gives its six hex pairs.
                string label = (Convert.ToInt32(split[4])).ToString("000") + "-" + (Convert.ToInt32(split[5])).ToString("000") + "-" + week + "-" + lopnr.ToString();
                lopnr++;

                list.Add(label);
            }
            // The lines go to a new temporary file, which is opened in Notepad for the user to
            // copy or print.
            string fileName = System.IO.Path.GetTempFileName();
            System.IO.File.WriteAllLines(fileName, list);
            System.Diagnostics.Process.Start("notepad.exe", fileName);

        }

        /// <summary>
        /// The first selected unit's IP gets "B0" on port 17072 five times, 1.5 s apart. The window
        /// does not respond for about 7.5 seconds because the sleeps run on the UI thread.
        /// </summary>
        private void btnBlink_Click(object sender, EventArgs e)
        {
            if (lvUnits.SelectedItems != null)
            {

                for (int i = 0; i < 5; i++)
                { 
                    string sIp = lvUnits.SelectedItems[0].SubItems[4].Text;

                    string s = "B0";

                    Thread.Sleep(500);
                    SvarUDP.RemoteHost = sIp;
                    SvarUDP.RemotePort = "17072";
                    SvarUDP.Send(s);

                    Thread.Sleep(1000);

                }
            }
        }

        /// <summary>
        /// The address list starts with an empty entry, followed by every address of this host.
        /// </summary>
        private void Form1_Load(object sender, EventArgs e)
        {
           
            
            IPHostEntry host = Dns.GetHostEntry(Dns.GetHostName());
            cmbIp.Items.Clear();
            cmbIp.Items.Add("");
            // Selecting index 0 raises cmbIp_SelectedIndexChanged, so loading the form already
            // clears the list and runs Search1 with an empty local IP.
            cmbIp.SelectedIndex = 0;

            foreach (IPAddress ip in host.AddressList)
            {
                cmbIp.Items.Add(ip.ToString());
            }
        }

        /// <summary>
        /// This works like btnRefresh_Click, but the searcher is bound to the address chosen in
        /// cmbIp. It first pumps messages for three seconds so that answers can create rows. Each
        /// row is then asked for extended info at its own IP instead of by broadcast.
        /// </summary>
        private void Search1()
        {
            TibboUpdate.Close();
            TibboUpdate = new CTibboUpdate(cmbIp.Text);
            TibboUpdate.XInfoArrival += new CTibboUpdate.XInfoArrivalEventHandler(this.TibboUpdate_XInfoArrival);
            TibboUpdate.AnswerArrival += new CTibboUpdate.AnswerArrivalEventHandler(this.TibboUpdate_AnswerArrival);
            TibboUpdate.UploadProgress += new CTibboUpdate.UploadProgressEventHandler(this.TibboUpdate_UploadProgress);
            TibboUpdate.UploadError += new CTibboUpdate.UploadErrorEventHandler(this.TibboUpdate_UploadError);
            TibboUpdate.UploadFinished += new CTibboUpdate.UploadFinishedEventHandler(this.TibboUpdate_UploadFinished);
            TibboUpdate.UploadTry += new CTibboUpdate.UploadTryEventHandler(this.TibboUpdate_UploadTry);
            TibboUpdate.LocalIp = cmbIp.Text;

            TibboUpdate.SearchForUnits();

            // Environment.TickCount counts milliseconds, so this busy loop runs for about 3000 ms
            // while handling events.
            int t = Environment.TickCount;
            while (Environment.TickCount < (t + 3000))
            {
                Application.DoEvents();
            }


            for (int i = 0; i < 3; i++)
            {
                progressBar1.PerformStep();
                foreach (ListViewItem lv in lvUnits.Items)
                {
                    TibboUpdate.TargetMac = lv.Text;
                    TibboUpdate.RequesteXteded(lv.SubItems[4].Text);

                    Thread.Sleep(50);
                    Application.DoEvents();
                }


            }


            this.Cursor = Cursors.Default;
            this.lblInfo.Text = "Klar.";

            tmrResetProgress.Enabled = true;
            tmrConfig.Enabled = true;
            tmrClean.Enabled = true;
        }

        /// <summary>
        /// Changing the local address starts an empty list, so only units found through that
        /// address appear.
        /// </summary>
        private void cmbIp_SelectedIndexChanged(object sender, EventArgs e)
        {
            lvUnits.Items.Clear();
            Search1();
        }

        /// <summary>
        /// Each row becomes a line with the row text, " : " and the MAC as hex pairs joined by '-'.
        /// The lines are written to a temporary file and opened in Notepad.
        /// </summary>
        private void btnMacAdress_Click(object sender, EventArgs e)
        {
            List<string> list = new List<string>();
            string mac = "";
            foreach (ListViewItem lv in lvUnits.Items)
            {
                string[] split = MacParts(lv.Text);

                mac = lv.Text + " : ";

                bool first = true;
                foreach (string s in split)
                {
                    if (!first)
                        mac += "-";
                    // Each decimal MAC part is written as two hex digits, so "0.36.119" becomes
                    // "00-24-77", and "B827EB" keeps its pairs, "B8-27-EB". A part over 255 gives
                    // more digits.
                    mac += Convert.ToInt32(s).ToString("X2");
                    first = false;
                }

                list.Add(mac);
            }

            string fileName = System.IO.Path.GetTempFileName();
            System.IO.File.WriteAllLines(fileName, list);
            System.Diagnostics.Process.Start("notepad.exe", fileName);

        }

        /// <summary>
        /// The timers and image lists were created with components, so disposing it here releases
        /// them with the form.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// This builds the controls and wires every event handler. tmrRefresh ticks after 1000 ms,
        /// tmrResetProgress after 1500 ms and tmrClean after 5000 ms, and tmrConfig keeps the
        /// default 100 ms. The progress bar's Step of 1 is what WaitUnit counts in seconds. The
        /// order of the small images matches the ImageIndex values 0, 1 and 2 used for the unit
        /// icons.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Form1));
            this.lvUnits = new System.Windows.Forms.ListView();
            this.ColumnHeader1 = new System.Windows.Forms.ColumnHeader();
            this.ColumnHeader2 = new System.Windows.Forms.ColumnHeader();
            this.ColumnHeader3 = new System.Windows.Forms.ColumnHeader();
            this.ColumnHeader4 = new System.Windows.Forms.ColumnHeader();
            this.ColumnHeader5 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader6 = new System.Windows.Forms.ColumnHeader();
            this.ilIcons = new System.Windows.Forms.ImageList(this.components);
            this.ilSmallIcons = new System.Windows.Forms.ImageList(this.components);
            this.Panel3 = new System.Windows.Forms.Panel();
            this.cmbIp = new System.Windows.Forms.ComboBox();
            this.btnBlink = new System.Windows.Forms.Button();
            this.btnLopNr = new System.Windows.Forms.Button();
            this.btnConfig = new System.Windows.Forms.Button();
            this.btnPutty = new System.Windows.Forms.Button();
            this.btnSSH = new System.Windows.Forms.Button();
            this.btnFactoryRestore = new System.Windows.Forms.Button();
            this.btnFindIp = new System.Windows.Forms.Button();
            this.btnIP = new System.Windows.Forms.Button();
            this.btnUpload = new System.Windows.Forms.Button();
            this.btnRefresh = new System.Windows.Forms.Button();
            this.btnReboot = new System.Windows.Forms.Button();
            this.tmrRefresh = new System.Windows.Forms.Timer(this.components);
            this.progressBar1 = new System.Windows.Forms.ProgressBar();
            this.ofdOpenBinDialog = new System.Windows.Forms.OpenFileDialog();
            this.tmrConfig = new System.Windows.Forms.Timer(this.components);
            this.lblInfo = new System.Windows.Forms.Label();
            this.tmrResetProgress = new System.Windows.Forms.Timer(this.components);
            this.bwFirmware = new System.ComponentModel.BackgroundWorker();
            this.tmrClean = new System.Windows.Forms.Timer(this.components);
            this.btnMacAdress = new System.Windows.Forms.Button();
            this.Panel3.SuspendLayout();
            this.SuspendLayout();
            // 
            // lvUnits
            // 
            this.lvUnits.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.ColumnHeader1,
            this.ColumnHeader2,
            this.ColumnHeader3,
            this.ColumnHeader4,
            this.ColumnHeader5,
            this.columnHeader6});
            this.lvUnits.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lvUnits.FullRowSelect = true;
            this.lvUnits.GridLines = true;
            this.lvUnits.HideSelection = false;
            this.lvUnits.LargeImageList = this.ilIcons;
            this.lvUnits.Location = new System.Drawing.Point(0, 0);
            this.lvUnits.Name = "lvUnits";
            this.lvUnits.Size = new System.Drawing.Size(735, 472);
            this.lvUnits.SmallImageList = this.ilSmallIcons;
            this.lvUnits.TabIndex = 5;
            this.lvUnits.UseCompatibleStateImageBehavior = false;
            this.lvUnits.View = System.Windows.Forms.View.Details;
            this.lvUnits.SelectedIndexChanged += new System.EventHandler(this.lvUnits_SelectedIndexChanged);
            // 
            // ColumnHeader1
            // 
            this.ColumnHeader1.Text = "Enhet";
            this.ColumnHeader1.Width = 160;
            // 
            // ColumnHeader2
            // 
            this.ColumnHeader2.Text = "Firmware";
            this.ColumnHeader2.Width = 105;
            // 
            // ColumnHeader3
            // 
            this.ColumnHeader3.Text = "Software";
            this.ColumnHeader3.Width = 175;
            // 
            // ColumnHeader4
            // 
            this.ColumnHeader4.Text = "Programvarans ID";
            this.ColumnHeader4.Width = 0;
            // 
            // ColumnHeader5
            // 
            this.ColumnHeader5.Text = "Enhetens IP";
            this.ColumnHeader5.Width = 150;
            // 
            // columnHeader6
            // 
            this.columnHeader6.Text = "Maskinnr";
            this.columnHeader6.Width = 75;
            // 
            // ilIcons
            // 
            this.ilIcons.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("ilIcons.ImageStream")));
            this.ilIcons.TransparentColor = System.Drawing.Color.Transparent;
            this.ilIcons.Images.SetKeyName(0, "cncnetmon.png");
            // 
            // ilSmallIcons
            // 
            this.ilSmallIcons.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("ilSmallIcons.ImageStream")));
            this.ilSmallIcons.TransparentColor = System.Drawing.Color.Transparent;
            this.ilSmallIcons.Images.SetKeyName(0, "em1000.png");
            this.ilSmallIcons.Images.SetKeyName(1, "em2000.png");
            this.ilSmallIcons.Images.SetKeyName(2, "pi.png");
            // 
            // Panel3
            // 
            this.Panel3.Controls.Add(this.btnMacAdress);
            this.Panel3.Controls.Add(this.cmbIp);
            this.Panel3.Controls.Add(this.btnBlink);
            this.Panel3.Controls.Add(this.btnLopNr);
            this.Panel3.Controls.Add(this.btnConfig);
            this.Panel3.Controls.Add(this.btnPutty);
            this.Panel3.Controls.Add(this.btnSSH);
            this.Panel3.Controls.Add(this.btnFactoryRestore);
            this.Panel3.Controls.Add(this.btnFindIp);
            this.Panel3.Controls.Add(this.btnIP);
            this.Panel3.Controls.Add(this.btnUpload);
            this.Panel3.Controls.Add(this.btnRefresh);
            this.Panel3.Controls.Add(this.btnReboot);
            this.Panel3.Dock = System.Windows.Forms.DockStyle.Right;
            this.Panel3.Location = new System.Drawing.Point(735, 0);
            this.Panel3.Name = "Panel3";
            this.Panel3.Size = new System.Drawing.Size(136, 472);
            this.Panel3.TabIndex = 6;
            this.Panel3.Paint += new System.Windows.Forms.PaintEventHandler(this.Panel3_Paint);
            // 
            // cmbIp
            // 
            this.cmbIp.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbIp.FormattingEnabled = true;
            this.cmbIp.Location = new System.Drawing.Point(4, 12);
            this.cmbIp.Name = "cmbIp";
            this.cmbIp.Size = new System.Drawing.Size(128, 21);
            this.cmbIp.TabIndex = 13;
            this.cmbIp.SelectedIndexChanged += new System.EventHandler(this.cmbIp_SelectedIndexChanged);
            // 
            // btnBlink
            // 
            this.btnBlink.Enabled = false;
            this.btnBlink.Location = new System.Drawing.Point(4, 432);
            this.btnBlink.Name = "btnBlink";
            this.btnBlink.Size = new System.Drawing.Size(129, 23);
            this.btnBlink.TabIndex = 12;
            this.btnBlink.Text = "Blink";
            this.btnBlink.UseVisualStyleBackColor = true;
            this.btnBlink.Click += new System.EventHandler(this.btnBlink_Click);
            // 
            // btnLopNr
            // 
            this.btnLopNr.Location = new System.Drawing.Point(4, 225);
            this.btnLopNr.Name = "btnLopNr";
            this.btnLopNr.Size = new System.Drawing.Size(129, 23);
            this.btnLopNr.TabIndex = 11;
            this.btnLopNr.Text = "Löpnummer";
            this.btnLopNr.UseVisualStyleBackColor = true;
            this.btnLopNr.Click += new System.EventHandler(this.btnLopNr_Click);
            // 
            // btnConfig
            // 
            this.btnConfig.Enabled = false;
            this.btnConfig.Location = new System.Drawing.Point(3, 145);
            this.btnConfig.Name = "btnConfig";
            this.btnConfig.Size = new System.Drawing.Size(129, 23);
            this.btnConfig.TabIndex = 10;
            this.btnConfig.Text = "Visa konfig";
            this.btnConfig.UseVisualStyleBackColor = true;
            this.btnConfig.Click += new System.EventHandler(this.btnConfig_Click);
            // 
            // btnPutty
            // 
            this.btnPutty.Enabled = false;
            this.btnPutty.Location = new System.Drawing.Point(3, 403);
            this.btnPutty.Name = "btnPutty";
            this.btnPutty.Size = new System.Drawing.Size(129, 23);
            this.btnPutty.TabIndex = 9;
            this.btnPutty.Text = "Putty";
            this.btnPutty.UseVisualStyleBackColor = true;
            this.btnPutty.Click += new System.EventHandler(this.btnPutty_Click);
            // 
            // btnSSH
            // 
            this.btnSSH.Enabled = false;
            this.btnSSH.Location = new System.Drawing.Point(3, 374);
            this.btnSSH.Name = "btnSSH";
            this.btnSSH.Size = new System.Drawing.Size(129, 23);
            this.btnSSH.TabIndex = 8;
            this.btnSSH.Text = "En SSH";
            this.btnSSH.UseVisualStyleBackColor = true;
            this.btnSSH.Click += new System.EventHandler(this.btnSSH_Click);
            // 
            // btnFactoryRestore
            // 
            this.btnFactoryRestore.Enabled = false;
            this.btnFactoryRestore.Location = new System.Drawing.Point(3, 185);
            this.btnFactoryRestore.Name = "btnFactoryRestore";
            this.btnFactoryRestore.Size = new System.Drawing.Size(129, 23);
            this.btnFactoryRestore.TabIndex = 7;
            this.btnFactoryRestore.Text = "Fabriksåterställ";
            this.btnFactoryRestore.UseVisualStyleBackColor = true;
            this.btnFactoryRestore.Click += new System.EventHandler(this.btnFactoryRestore_Click);
            // 
            // btnFindIp
            // 
            this.btnFindIp.Location = new System.Drawing.Point(3, 330);
            this.btnFindIp.Name = "btnFindIp";
            this.btnFindIp.Size = new System.Drawing.Size(129, 23);
            this.btnFindIp.TabIndex = 6;
            this.btnFindIp.Text = "Sök på IP";
            this.btnFindIp.UseVisualStyleBackColor = true;
            this.btnFindIp.Click += new System.EventHandler(this.btnFindIp_Click);
            // 
            // btnIP
            // 
            this.btnIP.Enabled = false;
            this.btnIP.Location = new System.Drawing.Point(3, 116);
            this.btnIP.Name = "btnIP";
            this.btnIP.Size = new System.Drawing.Size(129, 23);
            this.btnIP.TabIndex = 4;
            this.btnIP.Text = "Sätt IP";
            this.btnIP.UseVisualStyleBackColor = true;
            this.btnIP.Click += new System.EventHandler(this.btnIP_Click);
            // 
            // btnUpload
            // 
            this.btnUpload.Enabled = false;
            this.btnUpload.Location = new System.Drawing.Point(3, 48);
            this.btnUpload.Name = "btnUpload";
            this.btnUpload.Size = new System.Drawing.Size(129, 23);
            this.btnUpload.TabIndex = 1;
            this.btnUpload.Text = "Ladda programvara";
            this.btnUpload.UseVisualStyleBackColor = true;
            this.btnUpload.Click += new System.EventHandler(this.btnUpload_Click);
            // 
            // btnRefresh
            // 
            this.btnRefresh.Location = new System.Drawing.Point(3, 301);
            this.btnRefresh.Name = "btnRefresh";
            this.btnRefresh.Size = new System.Drawing.Size(129, 23);
            this.btnRefresh.TabIndex = 2;
            this.btnRefresh.Text = "Uppdatera lista";
            this.btnRefresh.UseVisualStyleBackColor = true;
            this.btnRefresh.Click += new System.EventHandler(this.btnRefresh_Click);
            // 
            // btnReboot
            // 
            this.btnReboot.Enabled = false;
            this.btnReboot.Location = new System.Drawing.Point(3, 87);
            this.btnReboot.Name = "btnReboot";
            this.btnReboot.Size = new System.Drawing.Size(129, 23);
            this.btnReboot.TabIndex = 3;
            this.btnReboot.Text = "Starta om enhet";
            this.btnReboot.UseVisualStyleBackColor = true;
            this.btnReboot.Click += new System.EventHandler(this.btnReboot_Click);
            // 
            // tmrRefresh
            // 
            this.tmrRefresh.Interval = 1000;
            this.tmrRefresh.Tick += new System.EventHandler(this.tmrRefresh_Tick);
            // 
            // progressBar1
            // 
            this.progressBar1.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.progressBar1.Location = new System.Drawing.Point(0, 472);
            this.progressBar1.MarqueeAnimationSpeed = 1;
            this.progressBar1.Name = "progressBar1";
            this.progressBar1.Size = new System.Drawing.Size(871, 23);
            this.progressBar1.Step = 1;
            this.progressBar1.TabIndex = 7;
            this.progressBar1.Value = 5;
            // 
            // ofdOpenBinDialog
            // 
            this.ofdOpenBinDialog.DefaultExt = "bin";
            this.ofdOpenBinDialog.FileName = "*.bin;*.fw";
            this.ofdOpenBinDialog.Filter = "Firmware|*.bin;*.fw";
            this.ofdOpenBinDialog.Title = "Välj programvara";
            // 
            // tmrConfig
            // 
            this.tmrConfig.Tick += new System.EventHandler(this.tmrConfig_Tick);
            // 
            // lblInfo
            // 
            this.lblInfo.BackColor = System.Drawing.Color.DarkOrange;
            this.lblInfo.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.lblInfo.ForeColor = System.Drawing.Color.White;
            this.lblInfo.Location = new System.Drawing.Point(0, 495);
            this.lblInfo.Name = "lblInfo";
            this.lblInfo.Size = new System.Drawing.Size(871, 23);
            this.lblInfo.TabIndex = 8;
            this.lblInfo.Text = "Väntar";
            this.lblInfo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // tmrResetProgress
            // 
            this.tmrResetProgress.Interval = 1500;
            this.tmrResetProgress.Tick += new System.EventHandler(this.tmrResetProgress_Tick);
            // 
            // bwFirmware
            // 
            this.bwFirmware.DoWork += new System.ComponentModel.DoWorkEventHandler(this.bwFirmware_DoWork);
            // 
            // tmrClean
            // 
            this.tmrClean.Interval = 5000;
            this.tmrClean.Tick += new System.EventHandler(this.tmrClean_Tick);
            // 
            // btnMacAdress
            // 
            this.btnMacAdress.Location = new System.Drawing.Point(4, 254);
            this.btnMacAdress.Name = "btnMacAdress";
            this.btnMacAdress.Size = new System.Drawing.Size(129, 23);
            this.btnMacAdress.TabIndex = 14;
            this.btnMacAdress.Text = "MAC Lista";
            this.btnMacAdress.UseVisualStyleBackColor = true;
            this.btnMacAdress.Click += new System.EventHandler(this.btnMacAdress_Click);
            // 
            // Form1
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(871, 518);
            this.Controls.Add(this.lvUnits);
            this.Controls.Add(this.Panel3);
            this.Controls.Add(this.progressBar1);
            this.Controls.Add(this.lblInfo);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.KeyPreview = true;
            this.Name = "Form1";
            this.Text = "NC9200 Konfigurerare";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.Form1_FormClosing);
            this.Load += new System.EventHandler(this.Form1_Load);
            this.Shown += new System.EventHandler(this.Form1_Shown);
            this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.Form1_KeyDown);
            this.KeyUp += new System.Windows.Forms.KeyEventHandler(this.Form1_KeyUp);
            this.Panel3.ResumeLayout(false);
            this.ResumeLayout(false);

        }
    }
}
