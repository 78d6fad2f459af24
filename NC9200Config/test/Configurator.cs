using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using NC9200Config;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

/// <summary>
/// The configurator as a user runs it: the stand-in units (stubs/Units) on 127.0.0.2-4, and the
/// program started by its own entry point on a UI thread of its own.
/// </summary>
public sealed class Configurator : IDisposable
{
    public const string Em1000 = "0.36.119.1.2.3", Em2000 = "0.2.3.4.5.6", Nc9300 = "B827EB010203", Absent = "9.9.9.9.9.9";
    public readonly string Folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
    public Form1 Form;
    readonly List<string> lines = new List<string>();
    readonly Process units;
    readonly ManualResetEvent ended;

    public Configurator()
    {
        string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "StandInUnits.exe");
        units = Process.Start(new ProcessStartInfo("mono", "\"" + exe + "\" " + Folder + " " + Em1000 + "=127.0.0.2 " + Em2000 + "=127.0.0.3 " + Nc9300 + "=127.0.0.4")
        {
            UseShellExecute = false,
            RedirectStandardOutput = true
        });
        units.OutputDataReceived += (s, e) => { if (e.Data != null) lock (lines) lines.Add(e.Data); };
        units.BeginOutputReadLine();
        Assert.True(Until(() => Count > 0, 10000), "the stand-in units did not start");
        ended = Start();
        Form = Application.OpenForms.OfType<Form1>().First();
        Assert.True(Until(Settled, 30000), "the units were not listed");
    }

    // Mono's WinForms posts some completions (BackgroundWorker's) to the first thread that used
    // it, so every program of the tests runs on this one thread, one after another.
    static readonly BlockingCollection<Action> programs = new BlockingCollection<Action>();
    static readonly Thread ui = StartUiThread();

    static Thread StartUiThread()
    {
        Thread thread = new Thread(() => { foreach (Action program in programs.GetConsumingEnumerable()) program(); });
        thread.SetApartmentState(ApartmentState.STA);
        thread.IsBackground = true;
        thread.Start();
        return thread;
    }

    /// <summary>Runs Program.Main on the UI thread and waits until its window is made; the event is set when it ends.</summary>
    public static ManualResetEvent Start()
    {
        ManualResetEvent ended = new ManualResetEvent(false);
        programs.Add(() =>
        {
            typeof(Form1).Assembly.EntryPoint.Invoke(null, null);
            ended.Set();
        });
        // Invoke is needed from here once the window is made and its Load has run.
        Assert.True(Until(() => Application.OpenForms.OfType<Form1>().Any(f => f.InvokeRequired), 30000));
        return ended;
    }

    public static bool Until(Func<bool> condition, int milliseconds)
    {
        for (int waited = 0; waited < milliseconds; waited += 50)
        {
            try
            {
                if (condition()) return true;
            }
            catch (InvalidOperationException)
            {
                // The window is still being made.
            }
            Thread.Sleep(50);
        }
        return false;
    }

    public static T Get<T>(object o, string field)
    {
        return (T)o.GetType().GetField(field, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(o);
    }

    public ListView List
    {
        get { return Get<ListView>("lvUnits"); }
    }

    public void Set(string field, object value)
    {
        Form.GetType().GetField(field, BindingFlags.NonPublic | BindingFlags.Instance).SetValue(Form, value);
    }

    public T Get<T>(string field)
    {
        return Get<T>(Form, field);
    }

    /// <summary>Runs f on the UI thread, as the window's own code runs.</summary>
    public T Run<T>(Func<T> f)
    {
        return (T)List.Invoke(f);
    }

    public void Run(Action a)
    {
        List.Invoke(a);
    }

    public void Click(string button)
    {
        Run(() => Get<Button>(button).PerformClick());
    }

    /// <summary>Selects the rows of these units, and only them, once the list is done as a user waits for it.</summary>
    public void Select(params string[] macs)
    {
        Assert.True(Until(Complete, 10000), string.Join(" / ", Rows()));
        Run(() =>
        {
            foreach (ListViewItem item in List.Items)
                item.Selected = macs.Contains(item.Text);
        });
    }

    /// <summary>Adds the row of a unit that answers nothing, as one gone since the search, and selects only it.</summary>
    public void SelectAbsentUnit()
    {
        Run(() => List.Items.Add(Absent).SubItems.AddRange(new[] { "1.0", "", "", "127.0.0.9", "" }));
        Run(() => { foreach (ListViewItem item in List.Items) item.Selected = item.Text == Absent; });
    }

    /// <summary>Each row as its cells and its icon, joined by '|'.</summary>
    public string[] Rows()
    {
        return Run(() => List.Items.Cast<ListViewItem>()
            .Select(i => string.Join("|", i.SubItems.Cast<ListViewItem.ListViewSubItem>().Select(s => s.Text)) + "|" + i.ImageIndex).ToArray());
    }

    /// <summary>True when the list shows the three units with their info and machine numbers.</summary>
    public bool Complete()
    {
        string[] rows = Rows();
        return rows.Length == 3 && rows.All(r => r.Split('|')[1] == "1.0" && r.Split('|')[5] != "" && r.Split('|')[5] != "?");
    }

    /// <summary>True when the list is complete and tmrClean has run, so the last search is over.</summary>
    public bool Settled()
    {
        return Complete() && !Run(() => Get<System.Windows.Forms.Timer>("tmrClean").Enabled);
    }

    /// <summary>Refreshes the list until it is complete again, after a test changed it.</summary>
    public void Refill()
    {
        Click("btnRefresh");
        Assert.True(Until(Complete, 20000), string.Join(" / ", Rows()));
    }

    public int Count
    {
        get { lock (lines) return lines.Count; }
    }

    /// <summary>What the units printed after their first lines.</summary>
    public string[] Since(int after)
    {
        lock (lines) return lines.Skip(after).ToArray();
    }

    /// <summary>Waits up to two seconds for the units to print, after their first lines, a line that holds the text.</summary>
    public bool Printed(string text, int after)
    {
        return Until(() => Since(after).Any(l => l.Contains(text)), 2000);
    }

    /// <summary>Gives back each text a control of the window shows while the action runs.</summary>
    public List<string> Texts(string control, Action action)
    {
        List<string> texts = new List<string>();
        Control shown = Get<Control>(control);
        EventHandler changed = (s, e) => texts.Add(shown.Text);
        Run(() => shown.TextChanged += changed);
        action();
        Run(() => shown.TextChanged -= changed);
        return texts;
    }

    /// <summary>
    /// Answers the next windows that open over the program, one step each, as a user does, and
    /// gives back what each window showed.
    /// </summary>
    public Task<string[]> Answer(params Action<Form>[] steps)
    {
        return Task.Run(() =>
        {
            List<string> shown = new List<string>();
            List<Form> answered = new List<Form>();
            foreach (Action<Form> step in steps)
            {
                Form dialog = null;
                Assert.True(Until(() => (dialog = Run(() => Application.OpenForms.Cast<Form>().FirstOrDefault(f => f != Form && f.Visible && !answered.Contains(f)))) != null, 90000), "no window opened");
                answered.Add(dialog);
                shown.Add(Run(() =>
                {
                    string text = string.Join("\n", new[] { dialog.Text }
                        .Concat(dialog.Controls.Cast<Control>().Select(c => c.Text))
                        .Concat(dialog.GetType().GetFields(BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.DeclaredOnly)
                            .Where(f => f.FieldType == typeof(string)).Select(f => (string)f.GetValue(dialog))));
                    step(dialog);
                    return text;
                }));
            }
            return shown.ToArray();
        });
    }

    public static void Accept(Form dialog)
    {
        ((Button)dialog.AcceptButton).PerformClick();
    }

    public static Action<Form> Press(string button)
    {
        return dialog => dialog.Controls.OfType<Button>().First(b => b.Text == button).PerformClick();
    }

    /// <summary>Types into the text box of an input box, or the file name of a file dialog, and accepts.</summary>
    public static Action<Form> Type(string text)
    {
        return dialog =>
        {
            dialog.Controls.Cast<Control>().First(c => c.GetType() == typeof(TextBox) || (c.GetType() == typeof(ComboBox) && ((ComboBox)c).DropDownStyle == ComboBoxStyle.DropDown)).Text = text;
            Accept(dialog);
        };
    }

    /// <summary>The image a unit wrote on completing an upload, waited for up to two seconds.</summary>
    public byte[] Image(string mac)
    {
        string file = Path.Combine(Folder, mac);
        Until(() => File.Exists(file), 2000);
        Thread.Sleep(50);
        return File.ReadAllBytes(file);
    }

    public void Dispose()
    {
        Run(() => Form.Close());
        ended.WaitOne(10000);
        units.Kill();
    }
}
