using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Microsoft.Win32;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Controller.Tests
{
    // Each test gets an empty registry and service store of its own, in folders under the temp folder.
    public abstract class TestBase
    {
        protected const string ServiceName = "Tobii Eye Tracker Service";
        protected static readonly string Root = Path.Combine(Path.GetTempPath(), "controller-tests-" + System.Diagnostics.Process.GetCurrentProcess().Id);
        protected static readonly string Store = Path.Combine(Root, "store");

        static TestBase()
        {
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"));
            Environment.SetEnvironmentVariable("SERVICE_STORE", Store);
            Environment.SetEnvironmentVariable("DEVMGMT_LOG", Path.Combine(Root, "devmgmt.log"));
        }

        protected TestBase()
        {
            Registry.LocalMachine.CreateSubKey("Software").DeleteSubKeyTree("Tobii", false);
            if (Directory.Exists(Store))
            {
                Directory.Delete(Store, true);
            }
            Directory.CreateDirectory(Store);
        }

        protected static string ServiceFile
        {
            get { return Path.Combine(Store, ServiceName); }
        }

        // An installed service in the given state, as sc.exe leaves it.
        protected static void Service(string status)
        {
            File.WriteAllText(ServiceFile, "Status=" + status + "\nStartType=demand\n");
        }

        protected static string ServiceStatus()
        {
            return File.ReadAllLines(ServiceFile).First(l => l.StartsWith("Status=")).Substring(7);
        }

        // The server stand-in, as a product is plugged in (state 3) or out.
        protected static void Plug(params string[] args)
        {
            TETServer.Main(args);
        }

        protected static RegistryKey Product(string serial, string key)
        {
            return Registry.LocalMachine.CreateSubKey(@"Software\Tobii\TETServer\" + serial + @"\" + key);
        }

        protected static T Get<T>(object o, string field)
        {
            return (T)o.GetType().GetField(field, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(o);
        }

        protected static object Call(object o, string method, params object[] args)
        {
            return o.GetType().GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(o, args);
        }

        protected static void Click(object o, string handler)
        {
            Call(o, handler, o, EventArgs.Empty);
        }

        // A tray as Main makes it, with its refresh timer stopped so that only the test refreshes it.
        protected static SystemTray Tray()
        {
            SystemTray tray = new SystemTray();
            Get<Timer>(tray, "timer").Stop();
            return tray;
        }

        // Runs action; every modal window that it opens is handed to answer, which must close it.
        protected static void Answer(Action action, Action<Form> answer)
        {
            HashSet<Form> seen = new HashSet<Form>(Application.OpenForms.Cast<Form>());
            Timer timer = new Timer();
            timer.Interval = 100;
            timer.Tick += delegate
            {
                Form form = Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Modal && f.Visible && !seen.Contains(f));
                if (form != null && seen.Add(form))
                {
                    answer(form);
                }
            };
            timer.Start();
            try
            {
                action();
            }
            finally
            {
                timer.Dispose();
            }
        }

        // Answers each message box with result and returns their texts.
        protected static List<string> Boxes(Action action, DialogResult result)
        {
            List<string> texts = new List<string>();
            Answer(action, box =>
            {
                texts.Add(Get<string>(box, "msgbox_text"));
                box.DialogResult = result;
            });
            return texts;
        }
    }
}
