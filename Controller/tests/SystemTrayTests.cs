using System;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using Microsoft.Win32;
using Xunit;

namespace Controller.Tests
{
    public class SystemTrayTests : TestBase
    {
        private static NotifyIcon Icon(SystemTray tray)
        {
            return Get<NotifyIcon>(tray, "icon");
        }

        private static Menu.MenuItemCollection Items(SystemTray tray)
        {
            return Get<ContextMenu>(tray, "menu").MenuItems;
        }

        /// <summary>
        /// Joins the texts of enabled items other than separators with ';', so the enabled set
        /// compares as one string; an enabled item with empty text adds a lone ';'.
        /// </summary>
        private static string Enabled(SystemTray tray)
        {
            string enabled = "";
            foreach (MenuItem item in Items(tray))
            {
                enabled += item.Enabled && item.Text != "-" ? item.Text + ";" : "";
            }
            return enabled;
        }

        [Fact]
        public void C1_RunningServiceWithX50ShowsTheProductAndEnablesItsTools()
        {
            Service("Running");
            Plug("3", "Tobii x50", "X50-1", "2");

            SystemTray tray = Tray();

            Assert.Same(Get<Icon>(tray, "running"), Icon(tray).Icon);
            Assert.Equal("Tobii x50 connected", Icon(tray).Text);
            Assert.Equal("Tobii x50", Items(tray)[0].Text);
            Assert.Equal("Tobii x50;Stop;Restart;x50 Config Tool;Infant AddOn;Device Manager;About;Exit;", Enabled(tray));
        }

        [Fact]
        public void C1_TheStateOfServerAndProductDecidesTextAndItems()
        {
            Service("Running");
            // A 1750 gets Infant AddOn but no x50 Config Tool; a T60 gets neither.
            Plug("3", "Tobii 1750", "T1750-1", "1");
            SystemTray tray = Tray();
            Assert.Equal("Tobii 1750;Stop;Restart;Infant AddOn;Device Manager;About;Exit;", Enabled(tray));

            Plug("3", "Tobii T60", "T60-1", "1");
            Click(tray, "RefreshStatus");
            Assert.Equal("Tobii T60;Stop;Restart;Device Manager;About;Exit;", Enabled(tray));

            // States 2, 1 and 0 each give their own text. With no product, the tools are disabled
            // but the service items stay enabled.
            Plug("2");
            Click(tray, "RefreshStatus");
            Assert.Equal("Missing FireWire cable", Icon(tray).Text);
            Plug("1");
            Click(tray, "RefreshStatus");
            Assert.Equal("Missing USB or Serial cable", Items(tray)[0].Text);
            Plug("0");
            Click(tray, "RefreshStatus");
            Assert.Equal("No product connected", Icon(tray).Text);
            Assert.Equal("No product connected;Stop;Restart;Device Manager;About;Exit;", Enabled(tray));

            Service("StartPending");
            Click(tray, "RefreshStatus");
            Assert.Same(Get<Icon>(tray, "wait"), Icon(tray).Icon);
            Assert.Equal("Server is starting", Items(tray)[0].Text);

            Service("Stopped");
            Click(tray, "RefreshStatus");
            Assert.Same(Get<Icon>(tray, "stopped"), Icon(tray).Icon);
            Assert.Equal("Server stopped", Items(tray)[0].Text);
            Assert.Equal("Server stopped;Start;Device Manager;About;Exit;", Enabled(tray));
        }

        [Fact]
        public void C1_AServiceThatIsNotInstalledShowsTheErrorAndDisablesTheServiceItems()
        {
            // No Service call, so the store is empty and the service counts as not installed.
            Plug("0");

            SystemTray tray = Tray();

            Assert.Same(Get<Icon>(tray, "error"), Icon(tray).Icon);
            Assert.Equal(Get<string>(tray, "errorText"), Icon(tray).Text);
            // The error tooltip must stay under 64 characters, NotifyIcon's limit.
            Assert.True(Icon(tray).Text.Length < 64);
            // The leading ';' is the first item, enabled with empty text.
            Assert.Equal(";Device Manager;About;Exit;", Enabled(tray));
        }

        [Fact]
        public void C2_StartStartsAStoppedService()
        {
            Service("Stopped");
            SystemTray tray = Tray();

            Click(tray, "StartService");

            Assert.Equal("Running", ServiceStatus());
            Assert.Same(Get<Icon>(tray, "running"), Icon(tray).Icon);
        }

        [Fact]
        public void C3_StopStopsARunningService()
        {
            Service("Running");
            SystemTray tray = Tray();

            Click(tray, "StopService");

            Assert.Equal("Stopped", ServiceStatus());
            Assert.Equal("Server stopped", Items(tray)[0].Text);
        }

        [Fact]
        public void C4_RestartStopsAndStartsTheService()
        {
            Service("Running");
            SystemTray tray = Tray();
            // Dated an hour back, so that the restart's writes give a newer write time.
            File.SetLastWriteTime(ServiceFile, DateTime.Now.AddHours(-1));

            Click(tray, "RestartService");

            Assert.Equal("Running", ServiceStatus());
            Assert.True(File.GetLastWriteTime(ServiceFile) > DateTime.Now.AddMinutes(-1));
        }

        [Fact]
        public void C5_EnableSetsAutoAndDisableSetsNo_TheMenuFollowsAndTheServiceRestarts()
        {
            Service("Stopped");
            Plug("3", "Tobii x50", "X50-1", "2");
            // The add-on starts at 1. The first submenu item must write 2, check itself, uncheck
            // the other, and bring the stopped service to Running.
            Product("X50-1", "Configuration").SetValue("InfantAddOnEnabled", 1);
            SystemTray tray = Tray();
            MenuItem infant = Items(tray)[Get<int>(tray, "infantAddOnIdx")];

            infant.MenuItems[0].PerformClick();

            Assert.Equal(2, Product("X50-1", "Configuration").GetValue("InfantAddOnEnabled"));
            Assert.Equal("Running", ServiceStatus());
            Assert.True(infant.MenuItems[0].Checked);
            Assert.False(infant.MenuItems[1].Checked);

            infant.MenuItems[0].PerformClick();
            Assert.Equal(2, Product("X50-1", "Configuration").GetValue("InfantAddOnEnabled"));

            Service("StartPending"); // a server that is still starting is not restarted, so no refresh sets the checks
            infant.MenuItems[1].PerformClick();

            // Without a refresh, the checks must still follow the value just written.
            Assert.Equal(1, Product("X50-1", "Configuration").GetValue("InfantAddOnEnabled"));
            Assert.False(infant.MenuItems[0].Checked);
            Assert.True(infant.MenuItems[1].Checked);
        }

        [Fact]
        public void C7_DeviceManagerOpensDevmgmtMsc()
        {
            string log = Environment.GetEnvironmentVariable("DEVMGMT_LOG");
            File.Delete(log);
            Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory;
            SystemTray tray = Tray();

            Click(tray, "OnDeviceManager");

            // The log can appear after the click returns, so the test waits up to 50 × 100 ms = 5
            // s.
            for (int i = 0; i < 50 && !File.Exists(log); i++)
            {
                Thread.Sleep(100);
            }
            Assert.Equal("Device Manager opened", File.ReadAllText(log).Trim());
        }

        [Fact]
        public void C8_AboutShowsAMissingValueEmptyAndWhatTheServerWroteLater_ProductInfantAddOnAndOverrides()
        {
            using (RegistryKey server = Registry.LocalMachine.CreateSubKey(@"Software\Tobii\TETServer"))
            {
                // Written before the tray starts. Installed is not yet written, so the first About
                // shows it empty.
                server.SetValue("InterfaceVersion", "321");
            }
            Service("Running");
            SystemTray tray = Tray();
            Assert.Contains("Installed: " + Environment.NewLine, Boxes(() => Click(tray, "ShowInfo"), DialogResult.OK)[0]);
            // The server stand-in as its own process, as it runs beside the tray.
            Process.Start(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TETServer.exe"), "3 \"Tobii x50\" X50-1 2").WaitForExit();
            // Written after the tray was made, so the About after RefreshStatus must read these
            // values afresh.
            Product("X50-1", "Configuration").SetValue("InfantAddOnEnabled", 2);
            Product("X50-1", "Overrides").SetValue("NativeGain", 5);
            Click(tray, "RefreshStatus");

            string about = Boxes(() => Click(tray, "ShowInfo"), DialogResult.OK)[0];

            Assert.StartsWith("Tobii Eye Tracker Service 3.2.1", about);
            Assert.Contains("Controller.exe Version: 1.0 build 34", about);
            Assert.Contains("Interface Version: 321", about);
            Assert.Matches(@"Installed: \d{4}-\d\d-\d\d \d\d:\d\d", about);
            Assert.Contains("Product: Tobii x50 rev 2", about);
            Assert.Contains("InfantAddOn: Auto", about);
            // Only NativeGain is set, shown as NG:5; the two overrides not written show as d.
            Assert.EndsWith("NG:5/NS:d/NB:d", about);

            Service("Stopped");
            Assert.EndsWith("The TetServer is not running", Boxes(() => Click(tray, "ShowInfo"), DialogResult.OK)[0]);
        }

        [Fact]
        public void C9_ExitHidesTheIconAndStopsTheTimer_QuitFollowsMessage16()
        {
            Service("Running");
            SystemTray tray = Tray();

            Click(tray, "Exit");
            Application.DoEvents(); // takes the quit that Application.Exit posts, as the message loop would

            Assert.False(Icon(tray).Visible);
            Assert.False(Get<System.Windows.Forms.Timer>(tray, "timer").Enabled);

            // Message 15 must leave Quit alone and 16 must raise it once. Message is a struct, so
            // changing Msg and passing it again sends a new message.
            MessageForm form = new MessageForm();
            int quits = 0;
            form.Quit += delegate { quits++; };
            Message message = Message.Create(form.Handle, 15, IntPtr.Zero, IntPtr.Zero);
            Call(form, "WndProc", message);
            Assert.Equal(0, quits);
            message.Msg = 16;
            Call(form, "WndProc", message);
            Assert.Equal(1, quits);
        }
    }
}
