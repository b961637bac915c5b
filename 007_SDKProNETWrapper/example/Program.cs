// Does the desktop ERP's part: creates the plug-in's COM classes by ProgId, runs a connection test and a sync.
// Usage: SDKProNETWrapper.Example.exe [wopenUrl] [user] [password]; the ERP's user is played by a timer that
// prints each message box and answers Yes.
using System;
using System.Reflection;
using System.Windows.Forms;
using Microsoft.VisualBasic;

static class Program
{
    [STAThread]
    static void Main(string[] args)
    {
        Assembly.Load("SDKProNETWrapper");
        var user = new Timer { Interval = 1000 };
        user.Tick += (s, e) =>
        {
            foreach (Form f in new System.Collections.ArrayList(Application.OpenForms))
            {
                if (!f.Modal) continue;
                Console.WriteLine("[{0}] {1}", f.Text, f.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance)?.GetValue(f));
                f.DialogResult = DialogResult.Yes;
            }
        };
        user.Start();

        dynamic conn = Interaction.CreateObject("SDKProNETWrapper.ConnTools");
        try { conn.TestWopenConnection(args.Length > 0 ? args[0] : "http://127.0.0.1:9", args.Length > 1 ? args[1] : "demo", args.Length > 2 ? args[2] : "demo"); }
        catch (Exception ex) { Console.WriteLine("Connection test failed: " + ex.Message); }

        dynamic sync = Interaction.CreateObject("SDKProNETWrapper.SyncTools");
        sync.WopenSyncronization();
        Console.WriteLine("Sync finished.");
    }
}
