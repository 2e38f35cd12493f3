/*
 * A tray application that watches a Windows service and the TETServer registry key, and shows
 * their state in a notification icon, its tooltip and a context menu. Main builds the tray object
 * and a hidden message window, then runs a message loop with no main form until Exit or the
 * window's Quit event ends it. A two-second timer calls RefreshStatus, which first rereads the
 * registry into shared fields (connection state, product name, serial, revision) and then switches
 * on the service status to choose the icon, the text and which menu items are enabled. The Start,
 * Stop and Restart items drive the ServiceController, wait up to five seconds for the target
 * status and then refresh at once. The Infant AddOn submenu reads and writes a per-serial
 * configuration value and then restarts the service.
 */
using System;
using System.Resources;
using System.Reflection;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.ServiceProcess;
using System.Diagnostics;
using System.Text;
using Microsoft.Win32;
using System.IO;

namespace Controller
{
    /// <summary>
    /// Holds all tray state. The handlers run on the UI thread, because the Windows Forms timer and
    /// the menu clicks both come through the message loop.
    /// </summary>
    public class SystemTray
    {
        /// <summary>
        /// Codes stored in the "state" value of the ConnectedProduct key. RefreshStatus and
        /// ShowInfo branch on them, and a missing value counts as NoCableConnected.
        /// </summary>
        private const int NoCableConnected = 0;
        private const int NoUsbDevice = 1;
        private const int NoCamera = 2;
        private const int ProductsConnected = 3;

        /// <summary>
        /// Codes stored in the per-serial InfantAddOnEnabled value. The menu writes only ForceNo
        /// and Auto, while ShowInfo can print all four.
        /// </summary>
        private const int InfantAddOnModeDefault = 0;
        private const int InfantAddOnModeForceNo = 1;
        private const int InfantAddOnModeAuto = 2;
        private const int InfantAddOnModeForceYes = 3;

        /// <summary>
        /// Shown in the About box after "Controller.exe Version:".
        /// </summary>
        readonly string version = "1.0 build 34";
        readonly string warning = "This product can only be used to control the TetServer. Use of this product for any other purpose is strictly prohibited.";

        private NotifyIcon icon;
        private ContextMenu menu;
        private System.Windows.Forms.Timer timer;
        private ServiceController serviceController;
        /// <summary>
        /// Upper bound for every WaitForStatus call. The TimeoutException is swallowed, so a slow
        /// service just ends the wait after five seconds.
        /// </summary>
        private System.TimeSpan timeout = TimeSpan.FromSeconds(5);
        private Icon running;
        private Icon stopped;
        private Icon error;
        private Icon wait;
        private ResourceManager imageResource;
        private string stopText;
        private string runText;
        private string errorText;
        private string waitText;
        /// <summary>
        /// Kept open with write access between refreshes. updateFromRegistry closes the previous
        /// handle before it opens the key again, so at most one handle is live.
        /// UpdateInfantAddOnMenu, EnableInfantAddOn and ShowInfo open subkeys from it.
        /// </summary>
        RegistryKey TETServer;
        /// <summary>
        /// Empty after a full successful read. Otherwise it holds the message that ShowInfo prints.
        /// </summary>
        string registryError = string.Empty;
        /// <summary>
        /// Set on a failed registry read or on a failed service query. RefreshStatus reads it to
        /// decide whether to retry the registry.
        /// </summary>
        bool inErrorState = false;
        private string tetVersion;
        private string currentProductName;
        private string currentProductSerial;
        /// <summary>
        /// Read with an int cast, so the "revision" value must be a DWORD.
        /// </summary>
        private int currentProductRev;
        private int currentConnectionState;

        /// <summary>
        /// Positions in the top-level menu, fixed once by createMenu. RefreshStatus reaches Stop
        /// and Restart as svcCtrlIdx + 1 and + 2, so those items must stay directly after Start.
        /// </summary>
        int svcCtrlIdx;
        int infantAddOnIdx;
        int currentProductIdx;
        int x50CfgToolIdx;
        /// <summary>
        /// Last mode read or written for the connected product. updateFromRegistry and
        /// EnableInfantAddOn set it.
        /// </summary>
        int infantAddOnEnabled;
        int infantAddOnEnabledIdx;
        int infantAddOnDisabledIdx;

        /// <summary>
        /// The order matters. The registry is read before createMenu so the first menu text and the
        /// submenu checks have data. The menu and the icon exist before RefreshStatus, which writes
        /// to both. The first refresh runs before Visible is set, so the icon first appears with a
        /// status image and text.
        /// </summary>
        public SystemTray()
        {
            // The icons come from the embedded resource set "Controller.Icons" in this assembly,
            // under the four names below.
            imageResource = new ResourceManager("Controller.Icons", Assembly.GetExecutingAssembly());
            running = (Icon)imageResource.GetObject("running");
            stopped = (Icon)imageResource.GetObject("stopped");
            error = (Icon)imageResource.GetObject("error");
            wait = (Icon)imageResource.GetObject("wait");
            runText = "Tobii Eye Tracker Service is running";
            stopText = "Tobii Eye Tracker Service is stopped";
            errorText = "Tobii Eye Tracker Service is not installed";
            waitText = "Tobii Eye Tracker Service, please wait...";
            // Creating the controller does not check that the service exists. Reading Status on a
            // missing service throws InvalidOperationException, which RefreshStatus turns into the
            // error icon and the "not installed" text.
            serviceController = new ServiceController("Tobii Eye Tracker Service");

            // On failure this only sets inErrorState and registryError, so the constructor goes on
            // with whatever the fields hold.
            updateFromRegistry();
            createMenu();
            icon = new NotifyIcon();
            icon.ContextMenu = menu;
            RefreshStatus(this, EventArgs.Empty);
            icon.Visible = true;

            timer = new System.Windows.Forms.Timer();
            // Two seconds between refreshes. Each tick does a full registry read and a service
            // status query on the UI thread.
            timer.Interval = 2000;
            timer.Tick += new EventHandler(RefreshStatus);
            timer.Start();
        }

        /// <summary>
        /// Windows Forms needs a single-threaded apartment for the UI thread.
        /// </summary>
        [STAThread]
        static void Main()
        {
            try
            {
                // No reference is kept. Afterwards the instance is reached only through the
                // handlers it registered on its timer and menu.
                new SystemTray();
                // Never shown. It exists only to receive the quit message in WndProc, and its
                // constructor creates the window handle for that.
                MessageForm f = new MessageForm();
                f.Text = "Tobii Controller";
                f.Quit += new EventHandler(OnQuit);
                // Runs without a main form, so the loop ends only through Application.Exit from
                // the Exit item or from OnQuit.
                Application.Run();
            }
            catch (Exception ex)
            {
                // Any exception from the constructor or the loop shows its message and stack
                // trace, then Main returns and the process ends.
                if (ex.Message != null)
                {
                    MessageBox.Show("An exception occured in Controller.exe: " + Environment.NewLine + ex.Message + ex.StackTrace);
                }
            }
        }

        /// <summary>
        /// Reads server and connected-product state from HKLM\Software\Tobii\TETServer. A missing
        /// key gives a null from OpenSubKey, and using that null falls into the general catch.
        /// Every failure is turned into inErrorState plus a registryError text rather than rethrown.
        /// registryError is cleared only when the whole read succeeds.
        /// </summary>
        private void updateFromRegistry()
        {
            try
            {
                // No handle is kept on the Registry.LocalMachine root itself.
                RegistryKey localMachine = Registry.LocalMachine;
                RegistryKey software = localMachine.OpenSubKey("Software");
                RegistryKey tobii = software.OpenSubKey("Tobii");
                if (TETServer != null)
                {
                    TETServer.Close();
                }
                // Opened writable, which needs write access under the local machine hive. A denied
                // open raises SecurityException and gives the administrator message below.
                TETServer = tobii.OpenSubKey("TETServer", true);
                tobii.Close();
                software.Close();
                // A missing value gives null. A value that is not a string throws
                // InvalidCastException, which ends in the general catch.
                tetVersion = (string)TETServer.GetValue("Version");
                RegistryKey connectedProduct = TETServer.OpenSubKey("ConnectedProduct");

                // A missing "state" value reads as NoCableConnected.
                currentConnectionState = (int)connectedProduct.GetValue("state", NoCableConnected);
                // Name, revision, serial and mode are reread only in this state. In every other
                // state they keep the values from the last connected read.
                if (currentConnectionState == ProductsConnected)
                {
                    currentProductName = (string)connectedProduct.GetValue("name");
                    // A missing revision unboxes a null, which throws and lands in the general
                    // catch, so registryError is set.
                    currentProductRev = (int)connectedProduct.GetValue("revision");
                    currentProductSerial = (string)connectedProduct.GetValue("serial");

                    // The product key is named by its serial and holds a Configuration subkey with
                    // the mode.
                    RegistryKey product = TETServer.OpenSubKey(currentProductSerial);
                    RegistryKey configuration = product.OpenSubKey("Configuration");
                    // A missing value reads as Auto.
                    infantAddOnEnabled = (int)configuration.GetValue("InfantAddOnEnabled", InfantAddOnModeAuto);
                    product.Close();
                    configuration.Close();
                }
                connectedProduct.Close();
                // Reached only when every read above succeeded, so the error state is cleared here
                // and nowhere else in this method.
                registryError = string.Empty;
                inErrorState = false;
            }
            catch (System.IO.IOException)
            {
                inErrorState = true;
                registryError = "The current user does not have administrator privileges.";
            }
            catch (System.Security.SecurityException)
            {
                inErrorState = true;
                registryError = "The current user does not have administrator privileges.";
            }
            catch (Exception ex)
            {
                inErrorState = true;
                registryError = "General error (" + ex.Message + ")";
            }
        }

        /// <summary>
        /// Item order sets the stored indexes. Start, Stop and Restart must stay adjacent for the +
        /// 1 and + 2 lookups in RefreshStatus.
        /// </summary>
        private void createMenu()
        {            
            // Create the menu
            menu = new ContextMenu();
            // Has no handler and shows status only. RefreshStatus overwrites its text on every
            // tick.
            currentProductIdx = menu.MenuItems.Add(currentProductName).Index;
            menu.MenuItems.Add("-");
            // Only Start's index is kept. Stop and Restart are found by offset from it.
            svcCtrlIdx = menu.MenuItems.Add("Start", new EventHandler(StartService)).Index;
            menu.MenuItems.Add("Stop", new EventHandler(StopService));
            menu.MenuItems.Add("Restart", new EventHandler(RestartService));
            menu.MenuItems.Add("-");
            // Disabled in every state except a running service whose connected product matches the
            // one name checked in RefreshStatus.
            x50CfgToolIdx = menu.MenuItems.Add("x50 Config Tool", new EventHandler(SetupConfig)).Index;
            menu.MenuItems.Add("-");
            
            // A parent item with no handler. Its Enabled flag gates the whole submenu.
            infantAddOnIdx = menu.MenuItems.Add("Infant AddOn").Index;
            // Both sub-items share one handler, which sets the mode of the item that was clicked.
            infantAddOnEnabledIdx = menu.MenuItems[infantAddOnIdx].MenuItems.Add("Enable", new EventHandler(EnableInfantAddOn)).Index;
            infantAddOnDisabledIdx = menu.MenuItems[infantAddOnIdx].MenuItems.Add("Disable", new EventHandler(EnableInfantAddOn)).Index;
            // RadioCheck only draws a dot instead of a tick. The code keeps the two items
            // exclusive by always setting both Checked flags.
            menu.MenuItems[infantAddOnIdx].MenuItems[infantAddOnEnabledIdx].RadioCheck = true;
            menu.MenuItems[infantAddOnIdx].MenuItems[infantAddOnDisabledIdx].RadioCheck = true;
            // Needs the TETServer handle from updateFromRegistry. If that read failed, the method
            // returns before touching the checks.
            UpdateInfantAddOnMenu();

            menu.MenuItems.Add("-");
            menu.MenuItems.Add("Device Manager", new EventHandler(OnDeviceManager));
            menu.MenuItems.Add("About", new EventHandler(ShowInfo));
            menu.MenuItems.Add("Exit", new EventHandler(Exit));
        }
        /// <summary>
        /// Wired to MessageForm.Quit. It ends the message loop directly, without the timer and icon
        /// cleanup that Exit does.
        /// </summary>
        private static void OnQuit(object sender, EventArgs e)
        {
            Application.Exit();
        }

        /// <summary>
        /// Only an OK result leads to a restart, and only while the service is running. A cancelled
        /// dialog changes nothing here.
        /// </summary>
        private void SetupConfig(object sender, EventArgs e)
        {
            // The using block disposes the dialog after ShowDialog returns.
            using (ScreenConfigForm screenConfigForm = new ScreenConfigForm())
            {
                if (screenConfigForm.ShowDialog() == DialogResult.OK)
                {
                    // restart server if it is running
                    if (serviceController.Status == ServiceControllerStatus.Running) 
                    {
                        RestartService(this, EventArgs.Empty);
                    }
                }
            }
        }

        /// <summary>
        /// Acts only on Stopped. Clicks in any other state do nothing, though RefreshStatus also
        /// enables Start during StartPending.
        /// </summary>
        private void StartService(object sender, EventArgs e)
        {
            if (serviceController.Status == ServiceControllerStatus.Stopped)
            {
                try
                {
                    // InvalidOperationException covers a service that cannot be found or started.
                    // Win32Exception covers a failed system call. Both show a box and skip the
                    // wait and the refresh, so the next timer tick updates the icon.
                    serviceController.Start();
                }
                catch (InvalidOperationException)
                {
                    MessageBox.Show("Failed to start the Tobii Eyetracker Server.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return;
                }
                catch (Win32Exception)
                {
                    MessageBox.Show("Win32 Error. Contact support@vendor.example.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return;
                }
                try
                {
                    // Blocks the UI thread for up to the five-second timeout. A timeout is ignored
                    // and the refresh shows whatever state was reached.
                    serviceController.WaitForStatus(ServiceControllerStatus.Running, timeout);
                }
                catch (System.ServiceProcess.TimeoutException)
                {
                    // do nothing
                }
                // Updates the icon at once instead of waiting up to two seconds for the timer.
                RefreshStatus(this, EventArgs.Empty);
            }
        }

        private void StopService(object sender, EventArgs e)
        {
            // Acts only on Running. A service that reports CanStop false gets an error box instead
            // of a stop attempt.
            if (serviceController.Status == ServiceControllerStatus.Running)
            {
                if (serviceController.CanStop)
                {
                    try
                    {
                        // Same error handling as StartService: a box, then return without
                        // refreshing.
                        serviceController.Stop();
                    }
                    catch (InvalidOperationException)
                    {
                        MessageBox.Show("Failed to stop the Tobii Eyetracker Server.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return;
                    }
                    catch (Win32Exception)
                    {
                        MessageBox.Show("Win32 Error. Contact support@vendor.example.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return;
                    }
                    try
                    {
                        // Up to five seconds on the UI thread. A timeout is ignored.
                        serviceController.WaitForStatus(ServiceControllerStatus.Stopped, timeout);
                    }
                    catch (System.ServiceProcess.TimeoutException)
                    {
                        // do nothing
                    }
                    RefreshStatus(this, EventArgs.Empty);
                }
                else
                {
                    MessageBox.Show("Tobii Eyetracker Server cannot be stopped.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }
        }

        /// <summary>
        /// Works in two independent phases. Stop runs only if the service is Running, and start
        /// runs only if the reread status is Stopped. For example, if the stop wait times out in
        /// StopPending, the start phase is skipped and the wait icon stays until the next tick. If
        /// the service was already Stopped, this acts like Start.
        /// </summary>
        private void RestartService(object sender, EventArgs e)
        {
            // STOP //
            if (serviceController.Status == ServiceControllerStatus.Running)
            {
                if (serviceController.CanStop)
                {
                    // Shows the wait icon before the blocking stop so the tray reflects the
                    // pending restart.
                    icon.Icon = wait;
                    icon.Text = waitText;
                    try
                    {
                        serviceController.Stop();
                    }
                    catch (InvalidOperationException)
                    {
                        MessageBox.Show("Failed to stop the Tobii Eyetracker Server.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return;
                    }
                    catch (Win32Exception)
                    {
                        MessageBox.Show("Win32 Error. Contact support@vendor.example.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return;
                    }
                    try
                    {
                        serviceController.WaitForStatus(ServiceControllerStatus.Stopped, timeout);
                    }
                    catch (System.ServiceProcess.TimeoutException)
                    {
                        // do nothing
                    }
                }
                else
                {
                    // A service that cannot stop is not restarted. The start phase below then
                    // finds it still running and does nothing.
                    MessageBox.Show("Tobii Eyetracker Server cannot be restarted.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }

            // REFRESH INFO //
            serviceController.Refresh();

            // START //
            if (serviceController.Status == ServiceControllerStatus.Stopped)
            {
                try
                {
                    serviceController.Start();
                }
                catch (InvalidOperationException)
                {
                    MessageBox.Show("Failed to start the Tobii Eyetracker Server.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return;
                }
                catch (Win32Exception)
                {
                    MessageBox.Show("Win32 Error. Contact support@vendor.example.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return;
                }
                try
                {
                    // Up to five seconds. A timeout is ignored and the refresh shows StartPending
                    // or whatever else was reached.
                    serviceController.WaitForStatus(ServiceControllerStatus.Running, timeout);
                }
                catch (System.ServiceProcess.TimeoutException)
                {
                    // do nothing
                }
                RefreshStatus(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// The timer is stopped first so no tick runs against the disposed icon or controller. The
        /// icon is hidden before disposal so it leaves the tray at once.
        /// </summary>
        private void Exit(object sender, EventArgs e)
        {
            timer.Stop();
            timer.Dispose();
            icon.Visible = false;
            icon.Dispose();
            serviceController.Dispose();
            
            Application.Exit();
        }

        /// <summary>
        /// Called by the timer, by the constructor and after each service action. The registry is
        /// read first so the product fields used in the Running case are current.
        /// </summary>
        private void RefreshStatus(object sender, EventArgs e)
        {
            updateFromRegistry();
            try
            {
                // Refresh makes Status query the service again on this tick.
                serviceController.Refresh();

                switch (serviceController.Status)
                {
                    // Only this case uses the connection state and the product name. The other
                    // cases show service status alone.
                    case ServiceControllerStatus.Running:
                        StringBuilder statusStr = new StringBuilder();

                        icon.Icon = running;
                        switch (this.currentConnectionState)
                        {
                            case ProductsConnected:
                                // Syncs the Enable and Disable checks with the stored mode each
                                // tick, so a value changed outside this program shows up within
                                // one interval.
                                UpdateInfantAddOnMenu();

                                menu.MenuItems[currentProductIdx].Text = currentProductName;
                                // Exact string matches. Any other product name leaves the Infant
                                // AddOn submenu disabled.
                                if (currentProductName == "Tobii x50" || 
                                    currentProductName == "Tobii 1750" ||
                                    currentProductName == "Tobii 2150")
                                {
                                    menu.MenuItems[infantAddOnIdx].Enabled = true;
                                }
                                else
                                {
                                    menu.MenuItems[infantAddOnIdx].Enabled = false;
                                }
                                // Only this one product name enables the config tool item.
                                if (currentProductName == "Tobii x50")
                                {
                                    menu.MenuItems[x50CfgToolIdx].Enabled = true;
                                }
                                else
                                {
                                    menu.MenuItems[x50CfgToolIdx].Enabled = false;
                                }
                                statusStr.Append(currentProductName);
                                statusStr.Append(" connected");
                                break;
                            case NoCamera:
                                menu.MenuItems[infantAddOnIdx].Enabled = false;
                                menu.MenuItems[x50CfgToolIdx].Enabled = false;
                                menu.MenuItems[currentProductIdx].Text = "Missing FireWire cable";
                                statusStr.Append("Missing FireWire cable");
                                break;
                            case NoUsbDevice:
                                menu.MenuItems[infantAddOnIdx].Enabled = false;
                                menu.MenuItems[x50CfgToolIdx].Enabled = false;
                                menu.MenuItems[currentProductIdx].Text = "Missing USB or Serial cable";
                                statusStr.Append("Missing USB or Serial cable");
                                break;
                            case NoCableConnected:
                                menu.MenuItems[infantAddOnIdx].Enabled = false;
                                menu.MenuItems[x50CfgToolIdx].Enabled = false;
                                menu.MenuItems[currentProductIdx].Text = "No product connected";
                                statusStr.Append("No product connected");
                                break;
                        }
                        // The tooltip is the product name plus " connected", or the cable message
                        // from the matching case.
                        icon.Text = statusStr.ToString();

                        // While running, Start is disabled and Stop and Restart are enabled.
                        menu.MenuItems[svcCtrlIdx].Enabled = false;
                        menu.MenuItems[svcCtrlIdx + 1].Enabled = true;
                        menu.MenuItems[svcCtrlIdx + 2].Enabled = true;
                        break;

                    // The product item already reads "Server stopped" while the stop is pending.
                    // Stop and Restart stay enabled.
                    case ServiceControllerStatus.StopPending:
                        icon.Icon = wait;
                        icon.Text = waitText;
                        menu.MenuItems[currentProductIdx].Text = "Server stopped";
                        menu.MenuItems[infantAddOnIdx].Enabled = false;
                        menu.MenuItems[x50CfgToolIdx].Enabled = false;
                        menu.MenuItems[svcCtrlIdx].Enabled = false;
                        menu.MenuItems[svcCtrlIdx + 1].Enabled = true;
                        menu.MenuItems[svcCtrlIdx + 2].Enabled = true;
                        break;

                    // Only Start is enabled. The product-specific items are disabled because no
                    // product state is shown.
                    case ServiceControllerStatus.Stopped:
                        icon.Icon = stopped;
                        icon.Text = stopText;
                        menu.MenuItems[currentProductIdx].Text = "Server stopped";
                        menu.MenuItems[infantAddOnIdx].Enabled = false;
                        menu.MenuItems[x50CfgToolIdx].Enabled = false;
                        menu.MenuItems[svcCtrlIdx].Enabled = true;
                        menu.MenuItems[svcCtrlIdx + 1].Enabled = false;
                        menu.MenuItems[svcCtrlIdx + 2].Enabled = false;
                        break;

                    // Start stays enabled in this state, but StartService acts only on Stopped, so
                    // a click does nothing.
                    case ServiceControllerStatus.StartPending:
                        icon.Icon = wait;
                        icon.Text = waitText;
                        menu.MenuItems[currentProductIdx].Text = "Server is starting";
                        menu.MenuItems[infantAddOnIdx].Enabled = false;
                        menu.MenuItems[x50CfgToolIdx].Enabled = false;
                        menu.MenuItems[svcCtrlIdx].Enabled = true;
                        menu.MenuItems[svcCtrlIdx + 1].Enabled = false;
                        menu.MenuItems[svcCtrlIdx + 2].Enabled = false;
                        break;

                    // Covers paused and continue states. It disables the service items but leaves
                    // the icon and the tooltip as they were on the previous tick.
                    default:
                        menu.MenuItems[svcCtrlIdx].Enabled = false;
                        menu.MenuItems[svcCtrlIdx + 1].Enabled = false;
                        menu.MenuItems[svcCtrlIdx + 2].Enabled = false;
                        menu.MenuItems[currentProductIdx].Text = "Unknown state";
                        menu.MenuItems[infantAddOnIdx].Enabled = false;
                        menu.MenuItems[x50CfgToolIdx].Enabled = false;
                        break;
                }

                // After a failed registry read at the top, the read is tried once more. The flag
                // is then cleared whatever that second read returns.
                if (inErrorState == true)
                {
                    updateFromRegistry();
                    inErrorState = false;
                }
            }
            catch (Exception)
            {
                icon.Icon = error;
                icon.Text = errorText;
                menu.MenuItems[infantAddOnIdx].Enabled = false;
                menu.MenuItems[x50CfgToolIdx].Enabled = false;
                menu.MenuItems[svcCtrlIdx].Enabled = false;
                menu.MenuItems[svcCtrlIdx + 1].Enabled = false;
                menu.MenuItems[svcCtrlIdx + 2].Enabled = false;
                inErrorState = true;
            }
        }

        /// <summary>
        /// Starts with Disable checked and returns early at the first missing key, so any missing
        /// piece leaves Disable checked. Keys opened before an early return are closed first.
        /// </summary>
        private void UpdateInfantAddOnMenu()
        {            
            if (TETServer == null)
            {
                return;
            }
            menu.MenuItems[infantAddOnIdx].MenuItems[infantAddOnEnabledIdx].Checked = false;
            menu.MenuItems[infantAddOnIdx].MenuItems[infantAddOnDisabledIdx].Checked = true;

            // Opened writable, but only the serial is read from it here.
            RegistryKey connectedProduct = TETServer.OpenSubKey("ConnectedProduct", true);
            if (connectedProduct == null)
            {
                return;
            }
            string currentSerial = (string)connectedProduct.GetValue("serial");
            // An empty or missing serial means no product key to read.
            if (string.IsNullOrEmpty(currentSerial))
            {
                connectedProduct.Close();
                return;
            }
            RegistryKey currentSerialRegKey = TETServer.OpenSubKey(currentSerial);
            if (currentSerialRegKey == null)
            {
                connectedProduct.Close();
                return;
            }
            RegistryKey configuration = currentSerialRegKey.OpenSubKey("Configuration");
            if (configuration == null)
            {
                connectedProduct.Close();
                currentSerialRegKey.Close();
                return;
            }
            // A local that shadows the field, so this method does not change the stored mode. A
            // missing value reads as Auto and checks Enable.
            int infantAddOnEnabled = (int)configuration.GetValue("InfantAddOnEnabled", InfantAddOnModeAuto);

            // Only ForceNo and Auto change the checks. Stored Default (0) or ForceYes (3) leaves
            // the Disable check from the top of the method.
            if (infantAddOnEnabled == InfantAddOnModeForceNo)
            {
                menu.MenuItems[infantAddOnIdx].MenuItems[infantAddOnEnabledIdx].Checked = false;
                menu.MenuItems[infantAddOnIdx].MenuItems[infantAddOnDisabledIdx].Checked = true;
            }
            else if (infantAddOnEnabled == InfantAddOnModeAuto)
            {
                menu.MenuItems[infantAddOnIdx].MenuItems[infantAddOnEnabledIdx].Checked = true;
                menu.MenuItems[infantAddOnIdx].MenuItems[infantAddOnDisabledIdx].Checked = false;
            }
            connectedProduct.Close();
            currentSerialRegKey.Close();
            configuration.Close();
        }

        /// <summary>
        /// Enable stores Auto and Disable stores ForceNo, whatever was stored before. The new value
        /// is written before the service is restarted, so the restarted server reads it.
        /// </summary>
        private void EnableInfantAddOn(object sender, EventArgs e)
        {
            // Unlike UpdateInfantAddOnMenu, this path checks no handle for null, so each key from
            // TETServer down to Configuration has to exist.
            RegistryKey connectedProduct = TETServer.OpenSubKey("ConnectedProduct", true);
            string currentSerial = (string)connectedProduct.GetValue("serial");
            RegistryKey currentSerialRegKey = TETServer.OpenSubKey(currentSerial);               
            // Configuration is the only key opened writable here, because SetValue needs it.
            RegistryKey configuration = currentSerialRegKey.OpenSubKey("Configuration", true);

            int infantAddOnEnabled;

            // Both submenu items share this handler, so the clicked item is found by comparing the
            // sender reference with the Enable item.
            if (sender == menu.MenuItems[infantAddOnIdx].MenuItems[infantAddOnEnabledIdx])
            {
                infantAddOnEnabled = InfantAddOnModeAuto;
            }
            else
            {
                infantAddOnEnabled = InfantAddOnModeForceNo;
            }
            if (infantAddOnEnabled == InfantAddOnModeForceNo)
            {
                menu.MenuItems[infantAddOnIdx].MenuItems[infantAddOnDisabledIdx].Checked = true;
                menu.MenuItems[infantAddOnIdx].MenuItems[infantAddOnEnabledIdx].Checked = false;
                this.infantAddOnEnabled = infantAddOnEnabled;
                // An int is stored as a DWORD, which is the type the int casts in the read paths
                // expect.
                configuration.SetValue("InfantAddOnEnabled", infantAddOnEnabled);
            }
            else if (infantAddOnEnabled == InfantAddOnModeAuto)
            {
                menu.MenuItems[infantAddOnIdx].MenuItems[infantAddOnEnabledIdx].Checked = true;
                menu.MenuItems[infantAddOnIdx].MenuItems[infantAddOnDisabledIdx].Checked = false;
                this.infantAddOnEnabled = infantAddOnEnabled;
                configuration.SetValue("InfantAddOnEnabled", infantAddOnEnabled);
            }
            connectedProduct.Close();
            currentSerialRegKey.Close();
            configuration.Close();

            // Always restarts, even when the chosen mode equals the stored one. If the service is
            // stopped, the restart only tries to start it.
            RestartService(sender, e);
        }

        /// <summary>
        /// Builds the About text from the fields of the last registry read, plus fresh reads of the
        /// product keys when a product is connected.
        /// </summary>
        private void ShowInfo(object sender, EventArgs e)
        {
            StringBuilder sb = new StringBuilder();
            sb.Append("Tobii Eye Tracker Service ");
            sb.Append(tetVersion);
            sb.Append(Environment.NewLine);
            sb.Append(Environment.NewLine);
            sb.Append("Controller.exe Version: " + version + Environment.NewLine);
            // A missing key or value shows as an empty text.
            sb.Append("Interface Version: " + TETServer?.GetValue("InterfaceVersion") + Environment.NewLine);
            sb.Append("Installed: " + TETServer?.GetValue("Installed") + Environment.NewLine);

            // Refreshes the status so the about text matches the service now, not as of the last
            // tick.
            serviceController.Refresh();
            if (serviceController.Status == ServiceControllerStatus.Running)
            {
                try
                {                    
                    // An empty registryError means the last registry read succeeded. Otherwise the
                    // stored error text is shown.
                    if (registryError == string.Empty)
                    {
                        if (currentConnectionState == ProductsConnected)                        
                        {
                            sb.AppendFormat("Product: {0} rev {1}{2}", currentProductName, currentProductRev, Environment.NewLine);
                        }
                        // For the cable states, a known product name gives a product-specific
                        // line. A name equal to "" gives the generic line.
                        if (currentConnectionState == NoCamera)
                        {
                            if (currentProductName != "")
                            {
                                sb.AppendFormat("Product: {0} missing camera cable{1}", currentProductName, Environment.NewLine);
                            }
                            else
                            {
                                sb.Append("Product not connected: Missing camera cable" + Environment.NewLine);
                            }
                        }
                        if (currentConnectionState == NoUsbDevice)
                        {
                            if (currentProductName != "")
                            {
                                sb.AppendFormat("Product: {0} missing controller cable{1}", currentProductName, Environment.NewLine);
                            }
                            else
                            {
                                sb.Append("Product not connected: Missing controller cable" + Environment.NewLine);
                            }
                        }
                        if (currentConnectionState == NoCableConnected)
                        {
                            sb.Append("No product connected, connect both cables" + Environment.NewLine);
                        }

                        if (currentConnectionState == ProductsConnected)
                        {                            
                            // The keys are closed on every path, also when one of them is missing.
                            using (RegistryKey connectedProduct = TETServer.OpenSubKey("ConnectedProduct", true))
                            {
                                string currentSerial = (string)connectedProduct.GetValue("serial");
                                using (RegistryKey currentSerialRegKey = TETServer.OpenSubKey(currentSerial))
                                using (RegistryKey configuration = currentSerialRegKey.OpenSubKey("Configuration"))
                                using (RegistryKey overrides = currentSerialRegKey.OpenSubKey("Overrides"))
                                {
                                    // -1 marks a missing value, and in that case no InfantAddOn
                                    // line is printed.
                                    int infantAddOnEnabled = (int)configuration.GetValue("InfantAddOnEnabled", -1);
                                    if (infantAddOnEnabled != -1)
                                    {                                
                                        if (infantAddOnEnabled == InfantAddOnModeDefault)
                                        {
                                            sb.Append("InfantAddOn: Default" + Environment.NewLine);
                                        }
                                        if (infantAddOnEnabled == InfantAddOnModeForceNo)
                                        {
                                            sb.Append("InfantAddOn: No" + Environment.NewLine);
                                        }
                                        if (infantAddOnEnabled == InfantAddOnModeAuto)
                                        {
                                            sb.Append("InfantAddOn: Auto" + Environment.NewLine);
                                        }
                                        if (infantAddOnEnabled == InfantAddOnModeForceYes)
                                        {
                                            sb.Append("InfantAddOn: Yes" + Environment.NewLine);
                                        }
                                    }
                                    // A missing Overrides key gives a null here, and the first
                                    // GetValue throws. The empty catch below then drops the rest
                                    // and the dialog shows the text built so far.
                                    int gain = (int)overrides.GetValue("NativeGain", -1);
                                    int shutter = (int)overrides.GetValue("NativeShutter", -1);
                                    int brightness = (int)overrides.GetValue("NativeBrightness", -1);
                                    // One line appears only when at least one override exists,
                                    // with "d" for each missing one. For example, gain 5 alone
                                    // gives "NG:5/NS:d/NB:d".
                                    if (gain != -1 || shutter != -1 || brightness != -1)
                                    {
                                        sb.AppendFormat("NG:{0}/", gain == -1 ? "d" : gain.ToString());
                                        sb.AppendFormat("NS:{0}/", shutter == -1 ? "d" : shutter.ToString());
                                        sb.AppendFormat("NB:{0}", brightness == -1 ? "d" : brightness.ToString());
                                    }
                                }
                            }
                        }

                    }
                    else
                    {
                        // A non-empty registryError means the last registry read failed. Its
                        // stored reason is shown after this heading.
                        sb.Append("Error: Server not installed!");
                        sb.Append(Environment.NewLine);
                        sb.Append(registryError);
                    }
                }
                catch
                {
                }

            }
            else
            {
                // When the service is not running, only the version lines and this line are shown.
                sb.Append("The TetServer is not running");
            }

            MessageBox.Show(sb.ToString(), "About", MessageBoxButtons.OK, MessageBoxIcon.Information);
        }

        /// <summary>
        /// Opens the Device Manager console through the shell, because a .msc file is not an
        /// executable.
        /// </summary>
        private void OnDeviceManager(object sender, EventArgs e)
        {
            try
            {
                Process deviceManager = new Process();
                ProcessStartInfo deviceManagerInfo = new ProcessStartInfo();
                deviceManagerInfo.UseShellExecute = true;
                // With ErrorDialog set, the shell shows its own error dialog when the launch
                // fails.
                deviceManagerInfo.ErrorDialog = true;
                deviceManagerInfo.FileName = "devmgmt.msc";
                deviceManager.StartInfo = deviceManagerInfo;
                // Both catches discard the failure, so the menu click just has no visible effect
                // here.
                deviceManager.Start();
            }
            catch (Win32Exception)
            {
            }
            catch (Exception)
            {
            }
        }
    }

    /// <summary>
    /// A window that is never shown. It exists only to receive a message that raises Quit.
    /// </summary>
    public class MessageForm : Form
    {
        /// <summary>
        /// A window message with this number raises Quit.
        /// </summary>
        private const int ControllerMsgQuit = 16;

        public event EventHandler Quit;

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.Container components = null;

        /// <summary>
        /// Reading Handle creates the native window without showing the form, so messages can be
        /// posted to it as soon as construction ends.
        /// </summary>
        public MessageForm()
        {
            InitializeComponent();
            IntPtr handle = Handle;
        }

        protected override void WndProc(ref Message m)
        {
            // Quit is raised before the base handler runs. With no subscriber, the message goes
            // only to the base handler.
            if (m.Msg == ControllerMsgQuit)
            {
                if (Quit != null)
                {
                    Quit(this, EventArgs.Empty);
                }
            }
            // Every message, including the quit message, still reaches the default form handling.
            base.WndProc(ref m);
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // Only managed components are disposed, and only on an explicit Dispose call.
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
            this.ClientSize = new System.Drawing.Size(104, 37);
            this.Name = "MessageForm";
            this.Text = "MessageForm";
        }
        #endregion
    }
}
