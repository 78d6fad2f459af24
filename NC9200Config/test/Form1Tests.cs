/*
 * Drives the configurator through the Configurator fixture. Tests select rows and click buttons by
 * field name on the UI thread, and answer each dialog through an Answer task started before the
 * click. They check rows, label texts, dialog texts, and the lines the units print after a noted
 * line count. Form1Tests share one running program and one set of units, so several tests refill
 * the list before they end, and later tests then find all three units. Private members are reached
 * by reflection, and ClosingTests start programs of their own.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Diagnostics;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using cUDPSock;
using NC9200Config;
using TibboUpdater;
using Xunit;

public class Form1Tests : IClassFixture<Configurator>
{
    readonly Configurator app;

    public Form1Tests(Configurator app)
    {
        this.app = app;
    }

    /// <summary>A program of the test's own in a folder of its own, run by the shell; what it was given lands in "given".</summary>
    static string HostProgram(string folder, string name, string body)
    {
        Directory.CreateDirectory(folder);
        string file = Path.Combine(folder, name);
        // The script is made executable, and chmod is awaited so the program can start the script
        // at once. Only the script writes "given", so the file exists only once the script has
        // run.
        File.WriteAllText(file, "#!/bin/sh\n" + body + "\n");
        Process.Start("chmod", "+x " + file).WaitForExit();
        return Path.Combine(folder, "given");
    }

    static string FirmwareFile(string extension, string start, string end)
    {
        string file = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + extension);
        // The content is start, then 290 'x' bytes, then end. For example, ("", "TBIN") gives 294
        // bytes ending in TBIN, and ("MZ", "") gives 292 bytes starting with MZ.
        File.WriteAllBytes(file, Encoding.ASCII.GetBytes(start + new string('x', 290) + end));
        return file;
    }

    [Fact]
    public void StartListsEveryUnitWithItsInfoIconAndMachineNumberBesideTheInterfacesAndButtons()
    {
        // Rows are sorted because answers arrive in any order. Cells follow the column headers
        // below, then comes the icon index.
        Assert.Equal(new[] {
            Configurator.Em2000 + "|1.0|NC9200 stand-in|1|127.0.0.3|102|1",
            Configurator.Em1000 + "|1.0|NC9200 stand-in|1|127.0.0.2|101|0",
            Configurator.Nc9300 + "|1.0|NC9300 stand-in|1|127.0.0.4|103|2" }, app.Rows().OrderBy(r => r));
        Assert.Equal(new[] { "Enhet", "Firmware", "Software", "Programvarans ID", "Enhetens IP", "Maskinnr" },
            app.Run(() => app.List.Columns.Cast<ColumnHeader>().Select(c => c.Text).ToArray()));
        Assert.Equal(new[] { "" }.Concat(Dns.GetHostEntry(Dns.GetHostName()).AddressList.Select(a => a.ToString())),
            app.Run(() => app.Get<ComboBox>("cmbIp").Items.Cast<string>().ToArray()));
        Assert.Equal(12, app.Run(() => app.Form.Controls.OfType<Panel>().Single().Controls.OfType<Button>().Count()));
    }

    [Fact]
    public void RefreshRefillsTheRowsDropsUnitsThatDoNotAnswerAndWithShiftClearsFirst()
    {
        app.SelectAbsentUnit();
        app.Click("btnRefresh");
        // Right after the click each row shows '?' until its unit answers again. The absent unit
        // never answers, so Complete, which needs exactly three rows, holds only once the refresh
        // has dropped that row.
        Assert.Contains(app.Rows(), r => r.StartsWith(Configurator.Absent + "|?|?|?|?|?"));
        Assert.True(Configurator.Until(() => app.Complete(), 8000), string.Join(" / ", app.Rows()));

        app.SelectAbsentUnit();
        // Holds Shift by calling OnKeyDown directly. While Shift is held, the refresh clears the
        // list at once, so the absent row is gone without waiting for answers.
        app.Run(() => app.Form.GetType().GetMethod("OnKeyDown", BindingFlags.NonPublic | BindingFlags.Instance)
            .Invoke(app.Form, new object[] { new KeyEventArgs(Keys.ShiftKey) }));
        app.Click("btnRefresh");
        Assert.DoesNotContain(app.Rows(), r => r.StartsWith(Configurator.Absent));
        app.Run(() => app.Form.GetType().GetMethod("OnKeyUp", BindingFlags.NonPublic | BindingFlags.Instance)
            .Invoke(app.Form, new object[] { new KeyEventArgs(Keys.ShiftKey) }));
        Assert.True(Configurator.Until(() => app.Rows().Length == 3, 2000));
        app.Refill();
    }

    /// <summary>Chooses this machine's first address in the interface list, anew if it was chosen.</summary>
    string ChooseInterface()
    {
        return app.Run(() =>
        {
            ComboBox interfaces = app.Get<ComboBox>("cmbIp");
            // Index 0 is the empty entry. Choosing an index that is already selected raises no
            // SelectedIndexChanged, so index 0 is chosen first to make choosing 1 start a new
            // search.
            if (interfaces.SelectedIndex == 1) interfaces.SelectedIndex = 0;
            interfaces.SelectedIndex = 1;
            return interfaces.Text;
        });
    }

    [Fact]
    public void ChoosingAnInterfaceClearsTheListAndSearchesFromThatAddress()
    {
        // Answers add rows while a search is on: a refresh starts one, an upload ends it.
        app.Refill();
        app.SelectAbsentUnit();
        string address = ChooseInterface();
        Assert.Equal(address, app.Run(() => app.Get<CTibboUpdate>("TibboUpdate").LocalIp));
        Assert.DoesNotContain(app.Rows(), r => r.StartsWith(Configurator.Absent));
        Assert.True(Configurator.Until(() => app.Complete(), 8000), string.Join(" / ", app.Rows()));
    }

    [Fact]
    public void FindIpSuggestsTheInterfacesNetworkAndAsksOnlyTheAddressTyped()
    {
        string address = ChooseInterface();
        app.Run(() => app.List.Items.Clear());
        // Click returns only when the modal dialog it opens is closed. The Answer task must
        // therefore start before the click, or the test would wait forever.
        var cancelled = app.Answer(Configurator.Press("Cancel"));
        app.Click("btnFindIp");
        Assert.Contains("\n" + address.Substring(0, address.LastIndexOf('.')) + "\n", cancelled.Result[0]);
        var typed = app.Answer(Configurator.Type("127.0.0.4"));
        app.Click("btnFindIp");
        typed.Wait();
        Assert.True(Configurator.Until(() => app.Rows().Length > 0, 2000));
        // After the first row appears, the extra wait gives other units time to answer. Only the
        // typed address may be listed, with empty firmware, software and ID cells.
        Thread.Sleep(300);
        Assert.Single(app.Rows(), r => r.StartsWith(Configurator.Nc9300 + "||||127.0.0.4|"));
        Assert.Single(app.Rows());
        app.Refill();
    }

    [Fact]
    public void SelectingAUnitEnablesItsCommandsAndSshAndPuttyOnlyForNC9300()
    {
        string[] commands = { "btnReboot", "btnFactoryRestore", "btnIP", "btnConfig", "btnUpload", "btnBlink" };
        // Enabled buttons come in a fixed order, so the comparisons check the order too.
        Func<string[]> enabled = () => app.Run(() => commands.Concat(new[] { "btnSSH", "btnPutty" }).Where(b => app.Get<Button>(b).Enabled).ToArray());
        app.Select(Configurator.Nc9300);
        Assert.Equal(commands.Concat(new[] { "btnSSH", "btnPutty" }), enabled());
        app.Select(Configurator.Em1000);
        Assert.Equal(commands, enabled());
        app.Select();
        Assert.Empty(enabled());
    }

    public static string[] Fields(Form dialog)
    {
        // Returns the four address boxes and the DHCP state. The protocol number box is left out,
        // to match the five-item arrays the tests expect.
        return new[] { "txtIP", "txtNetmask", "txtGateway", "txtServerIP" }.Select(f => Configurator.Get<TextBox>(dialog, f).Text)
            .Concat(new[] { Configurator.Get<CheckBox>(dialog, "chkDHCP").Checked.ToString() }).ToArray();
    }

    [Fact]
    public void SetIpPrefillsTheUnitsSettingsStoresWhatIsAcceptedSaysWhenTheUnitRefusesAndWithNoAnswersPrefillsWhatWasAccepted()
    {
        app.Select(Configurator.Em2000);
        // Printed and Since skip the lines before this count, so only lines this test caused are
        // checked.
        int before = app.Count;
        string[] prefilled = null;
        // First step: the IP dialog, with the IP, gateway and protocol number changed before OK.
        // Second step: the message box that follows.
        var accepted = app.Answer(d =>
        {
            prefilled = Fields(d);
            Configurator.Get<TextBox>(d, "txtIP").Text = "127.0.0.33";
            Configurator.Get<TextBox>(d, "txtGateway").Text = "127.0.0.254";
            Configurator.Get<TextBox>(d, "txtProtnum").Text = "7";
            Configurator.Accept(d);
        }, Configurator.Accept);
        app.Click("btnIP");
        Assert.Equal(new[] { "127.0.0.3", "255.0.0.0", "127.0.0.1", "127.0.0.1", "False" }, prefilled);
        Assert.Contains("Inställningarna skickade.", accepted.Result[1]);
        // The unit stored the typed values and kept the prefilled netmask and server address, and
        // no later line may carry PR=10.
        Assert.True(app.Printed(Configurator.Em2000 + " (127.0.0.3): stored DH=0 SR=127.0.0.1 IP=127.0.0.33 NM=255.0.0.0 GW=127.0.0.254 PR=7", before));
        Assert.DoesNotContain(app.Since(before), l => l.Contains("PR=10"));

        app.Select(Configurator.Em2000);
        var refused = app.Answer(d =>
        {
            prefilled = Fields(d);
            Configurator.Get<TextBox>(d, "txtNetmask").Text = "no address";
            Configurator.Accept(d);
        }, Configurator.Accept);
        app.Click("btnIP");
        // The dialog now opens with the IP stored in the first round. A netmask that is no address
        // makes the unit refuse.
        Assert.Equal("127.0.0.33", prefilled[0]);
        Assert.Contains("Inställningarna INTE Ok.", refused.Result[1]);

        // A unit that answers no query, after the machine numbers were read.
        Assert.True(Configurator.Until(app.Settled, 30000));
        app.SelectAbsentUnit();
        var unanswered = app.Answer(d => { prefilled = Fields(d); Configurator.Press("Avbryt")(d); });
        app.Click("btnIP");
        unanswered.Wait();
        // With no answers, the boxes keep the values accepted earlier in the session, including
        // the refused netmask, while the IP box holds 127.0.0. Avbryt closes the dialog, so
        // nothing is sent.
        Assert.Equal(new[] { "127.0.0", "no address", "127.0.0.254", "127.0.0.1", "False" }, prefilled);
    }

    [Fact]
    public void SetIpWithDhcpStoresOnlyDhcpAndTheProtocolNumberRead()
    {
        app.Select(Configurator.Em1000);
        int before = app.Count;
        var answered = app.Answer(d =>
        {
            Configurator.Get<CheckBox>(d, "chkDHCP").Checked = true;
            Configurator.Accept(d);
        }, Configurator.Accept);
        app.Click("btnIP");
        Assert.Contains("Inställningarna skickade.", answered.Result[1]);
        // Nothing was typed into the protocol box, so PR=1 comes from what was read from the unit.
        Assert.True(app.Printed(Configurator.Em1000 + " (127.0.0.2): stored DH=1 PR=1", before));
    }

    [Fact]
    public void ShowConfigListsTheSettingsTheUnitAnswered()
    {
        app.Select(Configurator.Nc9300);
        var shown = app.Answer(Configurator.Accept);
        app.Click("btnConfig");
        // Answer joins the dialog's texts with "\n", and the settings are joined with "\r\n". The
        // outer "\n" show that the settings list, in this order, is one whole text of the dialog.
        Assert.Contains("\nNR=103\r\nSR=127.0.0.1\r\nDH=0\r\nIP=127.0.0.4\r\nNM=255.0.0.0\r\nGW=127.0.0.1\r\nPR=1\n", shown.Result[0]);
    }

    [Fact]
    public void FactoryRestoreErasesTheSelectedUnitOnlyAfterYes()
    {
        app.Select(Configurator.Em2000);
        int before = app.Count;
        var no = app.Answer(Configurator.Press("No"));
        app.Click("btnFactoryRestore");
        Assert.Contains("Fabriksåterställning", no.Result[0]);
        var yes = app.Answer(Configurator.Press("Yes"));
        app.Click("btnFactoryRestore");
        yes.Wait();
        Assert.True(app.Printed(Configurator.Em2000 + " (127.0.0.3): settings erased to factory values", before));
        // Exactly one erase line since the count shows that the No answer sent nothing.
        Assert.Single(app.Since(before), l => l.Contains("erased"));
    }

    [Fact]
    public void RebootAsksTheUnitToRestartThroughTheUpdater()
    {
        app.Select(Configurator.Em1000);
        int before = app.Count;
        app.Click("btnReboot");
        Assert.True(app.Printed(Configurator.Em1000 + " (127.0.0.2): reboots", before));
    }

    [Fact]
    public void UploadSendsTibboFirmwareToTheUnitAndSaysItIsDone()
    {
        string file = FirmwareFile(".bin", "", "TBIN");
        app.Select(Configurator.Em1000);
        // First the shown notice is accepted, then the path is typed into the file dialog. Texts
        // records each text lblInfo shows during the upload.
        var answered = app.Answer(Configurator.Accept, Configurator.Type(file));
        var label = app.Texts("lblInfo", () => app.Click("btnUpload"));
        Assert.Contains("Obs! Ladda endast upp", answered.Result[0]);
        Assert.True(label.Contains("Uppladdning av firmware klar!"), string.Join(" / ", label));
        // The unit writes the received image into the fixture's folder, and it must equal the file
        // byte for byte.
        Assert.Equal(File.ReadAllBytes(file), app.Image(Configurator.Em1000));
        // The refresh after the upload reads the machine numbers again by itself.
        Assert.True(Configurator.Until(app.Complete, 20000), string.Join(" / ", app.Rows()));
    }

    [Fact]
    public void UploadToAUnitThatNeverAnswersIsNotSaidToBeDone()
    {
        Assert.True(Configurator.Until(app.Complete, 10000));
        app.SelectAbsentUnit();
        // A third step accepts the timeout message box.
        var answered = app.Answer(Configurator.Accept, Configurator.Type(FirmwareFile(".bin", "", "TBIN")), Configurator.Accept);
        var label = app.Texts("lblInfo", () => app.Click("btnUpload"));
        Assert.Contains("Timeout vid kommunikation. Försök igen.", answered.Result[2]);
        Assert.Contains("Uppladdning av firmware avbruten!", label);
        Assert.DoesNotContain("Uppladdning av firmware klar!", label);
        app.Refill();
    }

    [Fact]
    public void UploadSendsNC9300FirmwareToTheUnitAndSaysItIsDone()
    {
        string file = FirmwareFile(".fw", "MZ", "");
        app.Select(Configurator.Nc9300);
        var answered = app.Answer(Configurator.Accept, Configurator.Type(file));
        var label = app.Texts("lblInfo", () => app.Click("btnUpload"));
        answered.Wait();
        Assert.True(label.Contains("Uppladdning av firmware klar!"), string.Join(" / ", label));
        Assert.Equal(File.ReadAllBytes(file), app.Image(Configurator.Nc9300));
        app.Refill();
    }

    [Fact]
    public void UploadStoppedByTheUnitSaysSoAndRebootsIt()
    {
        // A unit of the test's own hears the broadcasts beside the stand-ins and stops the upload at its first packet.
        const string mac = "0.36.119.0.0.15";
        List<string> requests = new List<string>();
        Encoding encoding = Encoding.GetEncoding(1252);
        using (UdpClient broadcasts = new UdpClient())
        using (UdpClient unit = new UdpClient(new IPEndPoint(IPAddress.Parse("127.0.0.15"), 0)))
        {
            // ReuseAddress lets this socket share the broadcast address and port with the
            // fixture's units, so it receives the same broadcasts.
            broadcasts.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, true);
            broadcasts.Client.Bind(new IPEndPoint(IPAddress.Parse("127.255.255.255"), 65535));
            new Thread(() =>
            {
                try
                {
                    for (IPEndPoint from = null; ; )
                    {
                        string s = encoding.GetString(broadcasts.Receive(ref from));
                        if (!s.Contains("[" + mac + "]")) continue;
                        // The kind is the text after ']' up to '|', or one character when there is
                        // no '|'. For example, "…]QF|…" gives "QF" and "…]D…" gives "D".
                        lock (requests) requests.Add(s.Substring(s.IndexOf(']') + 1, s.Contains("|") ? s.IndexOf('|') - s.IndexOf(']') - 1 : 1));
                        // A request holding "]D" gets C, and any other request gets A.
                        byte[] answer = encoding.GetBytes("_[" + mac + "]" + (s.Contains("]D") ? "C" : "A"));
                        unit.Send(answer, answer.Length, from);
                    }
                }
                catch (Exception)
                {
                    // Closed at the end of the test.
                }
            }) { IsBackground = true }.Start();
            Assert.True(Configurator.Until(app.Complete, 10000));
            app.Run(() => app.List.Items.Add(mac).SubItems.AddRange(new[] { "1.0", "", "", "127.0.0.15", "" }));
            app.Run(() => { foreach (ListViewItem item in app.List.Items) item.Selected = item.Text == mac; });
            var answered = app.Answer(Configurator.Accept, Configurator.Type(FirmwareFile(".bin", "", "TBIN")), Configurator.Accept);
            var label = app.Texts("lblInfo", () => app.Click("btnUpload"));
            Assert.Contains("Fel vid uppladning av firmware: Enheten avbröt uppdateringen. (", answered.Result[2]);
            Assert.Contains("Uppladdning av firmware avbruten!", label);
            // The updater asked QF, then D, which was answered C, then sent EC twice.
            lock (requests) Assert.Equal(new[] { "QF", "D", "EC", "EC" }, requests);
        }
        app.Refill();
    }

    [Fact]
    public void UploadRefusesFirmwareOfNoKnownKindAndFirmwareOfTheOtherKindOfUnit()
    {
        app.Select(Configurator.Em1000);
        // A .bin file that starts with MZ matches no kind. A .fw file that starts with MZ matches
        // a kind, but not the selected unit's, so a different message appears.
        var unknown = app.Answer(Configurator.Accept, Configurator.Type(FirmwareFile(".bin", "MZ", "")), Configurator.Accept);
        app.Click("btnUpload");
        Assert.Contains("Firmwaret kunde inte identifieras automatiskt!", unknown.Result[2]);
        var other = app.Answer(Configurator.Accept, Configurator.Type(FirmwareFile(".fw", "MZ", "")), Configurator.Accept);
        app.Click("btnUpload");
        Assert.Contains("Firmwaret stämmer inte överens med enheten!\r\nKontrollera att du valt rätt fil", other.Result[2]);
    }

    [Fact]
    public void FirmwareKindNeedsBothItsMarkAndItsExtension()
    {
        // Calls the private FindFirmwareType directly. A kind needs both its mark and its
        // extension: ".FW" with a leading MZ counts, so case is ignored. MZ in a .bin file, TBIN
        // in a .fw file, or a one-byte file gives Unknown.
        Func<string, string> kind = file => app.Run(() => typeof(Form1).GetMethod("FindFirmwareType", BindingFlags.NonPublic | BindingFlags.Instance)
            .Invoke(app.Form, new object[] { file }).ToString());
        Assert.Equal("RaspBerry", kind(FirmwareFile(".FW", "MZ", "")));
        Assert.Equal("Tibbo", kind(FirmwareFile(".bin", "", "TBIN")));
        Assert.Equal("Unknown", kind(FirmwareFile(".bin", "MZ", "")));
        Assert.Equal("Unknown", kind(FirmwareFile(".fw", "", "TBIN")));
        string tiny = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".fw");
        File.WriteAllText(tiny, "M");
        Assert.Equal("Unknown", kind(tiny));
    }

    [Fact]
    public void SshIsTurnedOnAtTheUnitsAddressOnly()
    {
        app.Select(Configurator.Nc9300);
        int before = app.Count;
        app.Click("btnSSH");
        Assert.True(app.Printed(Configurator.Nc9300 + " (127.0.0.4): SSH on", before));
        // A single SSH line since the count shows that only the selected unit was told.
        Assert.Single(app.Since(before), l => l.Contains("SSH on"));
    }

    [Fact]
    public void PuttyStartsWithSshToTheUnitsAddress()
    {
        string folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
        // A putty.exe script in a PuTTY folder under ProgramFiles writes its arguments to "given".
        // The program runs in this process, so it sees the changed variable. echo adds the
        // trailing newline.
        string given = HostProgram(Path.Combine(folder, "PuTTY"), "putty.exe", "echo \"$@\" > \"$(dirname \"$0\")/given\"");
        Environment.SetEnvironmentVariable("ProgramFiles", folder);
        app.Select(Configurator.Nc9300);
        app.Click("btnPutty");
        Assert.True(Configurator.Until(() => File.Exists(given) && File.ReadAllText(given) != "", 5000));
        Assert.Equal("-ssh 127.0.0.4\n", File.ReadAllText(given));
    }

    [Fact]
    public void BlinkSendsB0FiveTimesToTheUnitsAddress()
    {
        app.Select(Configurator.Em2000);
        int before = app.Count;
        app.Click("btnBlink");
        // Exactly five blink lines must appear within a second, each from the unit at 127.0.0.3.
        Assert.True(Configurator.Until(() => app.Since(before).Count(l => l.Contains("blinks")) == 5, 1000));
        Assert.All(app.Since(before).Where(l => l.Contains("blinks")), l => Assert.StartsWith(Configurator.Em2000 + " (127.0.0.3)", l));
    }

    /// <summary>Puts a Notepad of the test's own first on the PATH.</summary>
    static string Notepad()
    {
        string folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
        string given = HostProgram(folder, "notepad.exe", "cp \"$1\" \"$(dirname \"$0\")/given\"");
        // The folder goes first on a ':'-separated PATH, so this script is found before any other
        // notepad.exe. It copies the file it is given to "given".
        Environment.SetEnvironmentVariable("PATH", folder + ":" + Environment.GetEnvironmentVariable("PATH"));
        return given;
    }

    [Fact]
    public void SerialNumberLabelsGoToNotepadOneLinePerUnitFromTheNumberTyped()
    {
        string given = Notepad();
        foreach (Action<Form> answer in new[] { Configurator.Press("Cancel"), Configurator.Type("abc") })
        {
            var notNumber = app.Answer(answer);
            app.Click("btnLopNr");
            notNumber.Wait();
        }
        // Neither Cancel nor text that is not a number may open Notepad.
        Assert.False(File.Exists(given));
        var typed = app.Answer(Configurator.Type("100"));
        app.Click("btnLopNr");
        Assert.True(Configurator.Until(() => File.Exists(given) && File.ReadAllText(given) != "", 5000));
        string[] macs = app.Rows().Select(r => r.Split('|')[0]).ToArray();
        string[] lines = File.ReadAllLines(given);
        Assert.Equal(3, lines.Length);
        for (int i = 0; i < 3; i++)
            Assert.Matches("^" + (macs[i] == Configurator.Em2000 ? "005-006" : "002-003") + "-[0-9]{4}-10" + i + "$", lines[i]);
    }

    [Fact]
    public void MacListGoesToNotepadInHex()
    {
        string given = Notepad();
        app.Click("btnMacAdress");
        Assert.True(Configurator.Until(() => File.Exists(given) && File.ReadAllText(given) != "", 5000));
        // Decimal octets become two-digit hex, so 36 becomes 24 and 119 becomes 77. A
        // twelve-character MAC is split into pairs. Lines are sorted ordinally because the list
        // order varies.
        Assert.Equal(new[] { "0.2.3.4.5.6 : 00-02-03-04-05-06", "0.36.119.1.2.3 : 00-24-77-01-02-03", "B827EB010203 : B8-27-EB-01-02-03" },
            File.ReadAllLines(given).OrderBy(l => l, StringComparer.Ordinal));
    }

    string Reply(string data)
    {
        return app.Run(() =>
        {
            // Each call resets the active MAC, both flags and SettingData before the reply handler
            // runs, so the result shows only this reply's effect. "-" means SettingData was not
            // touched.
            app.Set("sActiveMac", "1.2.3.4.5.6");
            app.Set("bSendACK", false);
            app.Set("bSendNACK", false);
            app.Set("SettingData", "-");
            typeof(Form1).GetMethod("SvarUDP_MessageReceived", BindingFlags.NonPublic | BindingFlags.Instance)
                .Invoke(app.Form, new object[] { app.Get<cUDP>("SvarUDP"), Encoding.GetEncoding(1252).GetBytes(data) });
            return app.Get<bool>("bSendACK") + " " + app.Get<bool>("bSendNACK") + " " + app.Get<string>("SettingData");
        });
    }

    [Fact]
    public void RepliesOfKind5CarryTheActiveUnitsSettingKind6AcknowledgeAndAddTheUnitKind15Refuses()
    {
        Assert.Equal("True False NR=7", Reply("\u0005" + "1.2.3.4.5.6\u0001NR=7\u0004"));
        Assert.Equal("True False ", Reply("\u0005" + "1.2.3.4.5.6\u0001"));
        Assert.Equal("False False -", Reply("\u0005" + "6.5.4.3.2.1\u0001NR=7\u0004"));
        Assert.Equal("False True -", Reply("\u0015" + "1.2.3.4.5.6\u0001"));
        // Kind 6 with zeros adds the row 1.2.3.4.5.6 but sets no flag. The plain MAC then sets
        // ACK.
        Assert.Equal("False False -", Reply("\u0006" + "001.002.003.004.005.006\u0001"));
        Assert.Contains(app.Rows(), r => r.StartsWith("1.2.3.4.5.6|"));
        Assert.Equal("True False -", Reply("\u0006" + "1.2.3.4.5.6\u0001"));
        // Removes the added row so later tests again see three units.
        app.Run(() => app.List.Items.Cast<ListViewItem>().First(i => i.Text == "1.2.3.4.5.6").Remove());
    }

    [Fact]
    public void UnLzDropsLeadingZerosOfShortNumbersOnly()
    {
        Func<string, string> unLz = s => (string)typeof(Form1).GetMethod("UnLz", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(app.Form, new object[] { s });
        // 007 becomes 7 and 000 keeps one 0. The twelve-character MAC and 0A stay unchanged.
        Assert.Equal(new[] { "7", "0", "B827EB010203", "0A" }, new[] { "007", "000", "B827EB010203", "0A" }.Select(unLz));
    }

    [Fact]
    public void CompareSpanMatchesTheFirstThreeOctetsOfAnyAddress()
    {
        // True when any listed address shares the first three octets. A two-octet address never
        // matches, even an identical one.
        Assert.True(app.Form.CompareSpan("192.168.1.20", new List<string> { "10.0.0.1", "192.168.1.5" }));
        Assert.False(app.Form.CompareSpan("192.168.2.20", new List<string> { "192.168.1.5" }));
        Assert.False(app.Form.CompareSpan("192.168", new List<string> { "192.168" }));
    }
}

public class ClosingTests
{
    [Fact]
    public void SetIpUsedFirstInASessionOnAUnitThatAnswersNothingOpensTheDialogEmpty()
    {
        using (Configurator app = new Configurator())
        {
            string[] prefilled = null;
            app.SelectAbsentUnit();
            var unanswered = app.Answer(d => { prefilled = Form1Tests.Fields(d); Configurator.Press("Avbryt")(d); });
            app.Click("btnIP");
            unanswered.Wait();
            // A fresh session has nothing accepted before, so every box opens empty.
            Assert.Equal(new[] { "", "", "", "", "False" }, prefilled);
        }
    }

    [Fact]
    public void ClosingTheWindowClosesBothSockets()
    {
        // Starts a program with no units of its own, and takes the updater's private SendUDP
        // socket.
        ManualResetEvent ended = Configurator.Start();
        Form1 form = Application.OpenForms.OfType<Form1>().Single();
        cUDP updater = (cUDP)typeof(CTibboUpdate).GetProperty("SendUDP", BindingFlags.NonPublic | BindingFlags.Instance)
            .GetValue(Configurator.Get<CTibboUpdate>(form, "TibboUpdate"));
        Configurator.Get<ListView>(form, "lvUnits").Invoke(new Action(form.Close));
        Assert.True(ended.WaitOne(10000));
        // Binding 17078 throws while another socket holds that port, so this passes only once
        // closing released it. A send on the closed updater socket must return 0.
        new UdpClient(17078).Close();
        Assert.Equal(0, updater.Send("_?"));
    }
}
