/*
 * Drives the x50 configuration dialog the way the tray's SetupConfig handler opens it, and checks
 * what the dialog shows and what it leaves in the X50-1 product's Mapping registry value. Each
 * test plugs in an x50 with the Stored mapping and opens the dialog inside Answer, so the handler
 * runs while the dialog is modal. The handler sets NumericUpDown controls or clicks private
 * handlers by reflection, then closes the dialog. Assertions run only after the modal call
 * returns. Mapping reads the stored value back as eight ints, and WriteElsewhere changes it from a
 * separate process.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Microsoft.Win32;
using Xunit;

namespace Controller.Tests
{
    // The x50 configuration dialog, opened as the tray's "x50 Config Tool" opens it.
    public class ScreenConfigFormTests : TestBase
    {
        // size 8, M 2, W 400 mm, H 300 mm, G 2000 (theta 70), D 650 mm, Dy 100, C 81
        private static readonly int[] Stored = { 8, 2, 400, 300, 2000, 650, 100, 81 };

        /// <summary>
        /// Plugs in a connected product (state 3) with serial X50-1, then overwrites its Mapping
        /// with Stored: eight ints of four bytes each, 32 bytes in all. Another name keeps the
        /// serial and mapping but makes the product something other than an x50.
        /// </summary>
        private static void X50(string name = "Tobii x50")
        {
            Plug("3", name, "X50-1", "2");
            byte[] mapping = Stored.SelectMany(BitConverter.GetBytes).ToArray();
            using (RegistryKey configuration = Product("X50-1", "Configuration"))
            {
                configuration.SetValue("Mapping", mapping);
            }
        }

        // Reads Mapping from disk, through a key of its own that shares nothing with the dialog's.
        private static int[] Mapping()
        {
            byte[] mapping;
            using (RegistryKey configuration = Registry.LocalMachine.OpenSubKey(@"Software\Tobii\TETServer\X50-1\Configuration"))
            {
                mapping = (byte[])configuration.GetValue("Mapping");
            }
            // Every four bytes become one int, so Stored's 32 bytes give back its eight values;
            // trailing bytes short of four are dropped by the integer division.
            return Enumerable.Range(0, mapping.Length / 4).Select(i => BitConverter.ToInt32(mapping, i * 4)).ToArray();
        }

        private static decimal Value(Form form, string control)
        {
            return Get<NumericUpDown>(form, control).Value;
        }

        private static void Set(Form form, string control, decimal value)
        {
            Get<NumericUpDown>(form, control).Value = value;
        }

        // Another program (Mono's C# shell, a process of its own) writes the x50's Mapping.
        private static void WriteElsewhere(int[] values)
        {
            // The bytes become a comma list inside a byte array literal. The child inherits
            // MONO_REGISTRY_PATH from TestBase's static constructor, so it writes the same test
            // registry. WaitForExit ensures the value is stored before the test goes on.
            string mapping = string.Join(",", values.SelectMany(BitConverter.GetBytes));
            Process.Start("csharp", @"-e 'var key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@""Software\Tobii\TETServer\X50-1\Configuration"");"
                + @" key.SetValue(""Mapping"", new byte[] { " + mapping + " }); key.Close();'").WaitForExit();
        }

        // Opens the dialog from the tray; config gets the dialog (or a message box) and closes it.
        private static SystemTray Open(Action<Form> config)
        {
            SystemTray tray = Tray();
            Answer(() => Click(tray, "SetupConfig"), config);
            return tray;
        }

        [Fact]
        public void F1_TheConnectedX50sMappingIsLoaded_AlsoWhatAnotherProgramWroteAfterAnInfantAddOnClick()
        {
            Service("Stopped");
            X50();
            SystemTray tray = Tray();
            // The first Infant AddOn item is clicked before the other program writes, so the
            // dialog opened next must still show that later write: W 500 mm, not Stored's 400.
            Get<ContextMenu>(tray, "menu").MenuItems[Get<int>(tray, "infantAddOnIdx")].MenuItems[0].PerformClick();
            WriteElsewhere(new[] { 8, 2, 500, 300, 2000, 650, 100, 81 });
            decimal[] shown = null;

            Answer(() => Click(tray, "SetupConfig"), form =>
            {
                shown = new[] { "theta", "cmWidth", "cmHeight", "cmDistance" }.Select(c => Value(form, c)).ToArray();
                Click(form, "cancelButton_Click");
            });

            Assert.Equal(70m, shown[0]);
            Assert.Equal(50m, shown[1]);
            Assert.Equal(30m, shown[2]);
            Assert.Equal(61.08, (double)shown[3], 2); // sin(70 degrees) * 65 cm
        }

        // Opens the dialog, answers its error box and clicks OK; returns the box's text.
        private static string OpenWithError()
        {
            string box = null;
            bool canConfigure = true;
            // canConfigure starts true and only the dialog's branch changes it, so the assertion
            // below also fails if the dialog never opened. box stays null if no message box
            // appeared.
            Open(form =>
            {
                if (form is ScreenConfigForm)
                {
                    canConfigure = Get<bool>(form, "canConfigure");
                    Click(form, "okButton_Click");
                }
                else
                {
                    box = Get<string>(form, "msgbox_text");
                    form.DialogResult = DialogResult.OK;
                }
            });
            Assert.False(canConfigure);
            return box;
        }

        [Fact]
        public void F1_AnotherProductAMissingSerialOrAnUnusableMappingGetsItsErrorAndNothingIsWritten()
        {
            Service("Stopped");
            // A 1750 under the x50's serial: clicking OK on the dialog must leave Mapping equal to
            // Stored.
            X50("Tobii 1750");
            Assert.Equal("You must connect a Tobii x50 to run the x50 configuration tool", OpenWithError());
            Assert.Equal(Stored, Mapping());

            X50();
            Registry.LocalMachine.CreateSubKey(@"Software\Tobii\TETServer\ConnectedProduct").DeleteValue("serial");
            Assert.Equal("Cannot find the serial of the currently connected product, cannot configure", OpenWithError());

            Plug("3", "Tobii x50", "X50-1", "2");
            byte[] wide = Stored.SelectMany(BitConverter.GetBytes).ToArray();
            // Bytes 8 to 11 hold W, and 400 is stored as 144, 1, 0, 0; a second byte of 100 gives
            // 100 × 256 + 144 = 25744.
            wide[9] = 100; // W = 25744 mm, wider than the width control allows
            Product("X50-1", "Configuration").SetValue("Mapping", wide);
            Assert.StartsWith("Failed to read current configuration.", OpenWithError());
            Assert.Equal(wide, Product("X50-1", "Configuration").GetValue("Mapping"));
        }

        [Fact]
        public void F2_CentimetresAndInchesFollowEachOther()
        {
            Service("Stopped");
            X50();
            decimal inchWidth = 0, cmHeight = 0, inchDistance = 0;

            Open(form =>
            {
                // The pairs follow each other by 2.54: 25.4 cm gives 10 in, 10 in gives 25.4 cm,
                // and 50.8 cm gives 20 in. Each is compared to three decimals.
                Set(form, "cmWidth", 25.4m);
                inchWidth = Value(form, "inchWidth");
                Set(form, "inchHeight", 10m);
                cmHeight = Value(form, "cmHeight");
                Set(form, "cmDistance", 50.8m);
                inchDistance = Value(form, "inchDistance");
                Click(form, "cancelButton_Click");
            });

            Assert.Equal(10.0, (double)inchWidth, 3);
            Assert.Equal(25.4, (double)cmHeight, 3);
            Assert.Equal(20.0, (double)inchDistance, 3);
        }

        [Fact]
        public void F3_OkWritesMapping_CancelLeavesItAndTheNextDialogSeesAnotherProgramsChange()
        {
            Service("Stopped");
            X50();

            Open(form =>
            {
                Set(form, "cmWidth", 50m);
                Click(form, "cancelButton_Click");
            });
            Assert.Equal(Stored, Mapping());

            // Another program sets H to 320 mm; the next dialog starts from that.
            WriteElsewhere(new[] { 8, 2, 400, 320, 2000, 650, 100, 81 });
            Open(form =>
            {
                Set(form, "theta", 90m);
                Set(form, "cmWidth", 50m);
                Set(form, "cmDistance", 60m);
                Click(form, "okButton_Click");
            });
            // W 500 comes from 50 cm and D 600 from 60 cm, since at theta 90 the shown distance
            // equals the stored one (sin 90° is 1); G becomes 0. H 320 is the other program's
            // value, so the second dialog loaded Mapping afresh.
            Assert.Equal(new[] { 8, 2, 500, 320, 0, 600, 100, 81 }, Mapping());
        }

        [Fact]
        public void C6_OkAfterATrayRefreshWritesMappingAndRestartsARunningService()
        {
            Service("Running");
            X50();
            // Dated an hour back, so any write during the test gives a newer write time.
            File.SetLastWriteTime(ServiceFile, DateTime.Now.AddHours(-1));
            SystemTray tray = Tray();

            Answer(() => Click(tray, "SetupConfig"), form =>
            {
                Set(form, "cmWidth", 47m);
                Click(tray, "RefreshStatus");
                Click(form, "okButton_Click");
            });

            Assert.Equal(470, Mapping()[2]);
            Assert.Equal("Running", ServiceStatus());
            // Status is Running again and the file was rewritten within the last minute; the test
            // takes this as the restart its name speaks of.
            Assert.True(File.GetLastWriteTime(ServiceFile) > DateTime.Now.AddMinutes(-1));
        }

        [Fact]
        public void F4_ASavedConfigurationLoadsBack_OtherVersionsShortFilesAndAFullDiskGetTheirBoxes()
        {
            Service("Stopped");
            X50();
            string file = Path.Combine(Root, "setup.xcf");
            string otherVersion = Path.Combine(Root, "other.xcf");
            string cutShort = Path.Combine(Root, "short.xcf");
            decimal loaded = 0, afterOther = 0, afterShort = 0;
            string[] boxes = null;

            Open(form =>
            {
                Set(form, "cmWidth", 44.4m);
                Call(form, "saveConfigToFile", file);
                byte[] saved = File.ReadAllBytes(file);
                // The cut copy is written before the first byte changes, so it fails as incomplete
                // rather than as an unknown version.
                File.WriteAllBytes(cutShort, saved.Take(20).ToArray());
                saved[0] = 2;
                File.WriteAllBytes(otherVersion, saved);

                Set(form, "cmWidth", 30m);
                Call(form, "readConfigFromFile", file);
                loaded = Value(form, "cmWidth");
                Set(form, "cmWidth", 30m);
                boxes = Boxes(() =>
                {
                    Call(form, "readConfigFromFile", otherVersion);
                    afterOther = Value(form, "cmWidth");
                    Call(form, "readConfigFromFile", cutShort);
                    afterShort = Value(form, "cmWidth");
                    // Writes to /dev/full fail on Linux with no space left, which must give the IO
                    // box.
                    Call(form, "saveConfigToFile", "/dev/full");
                }, DialogResult.OK).ToArray();
                Click(form, "cancelButton_Click");
            });

            Assert.Equal(44.4m, loaded);
            Assert.Equal(30m, afterOther);
            Assert.Equal(30m, afterShort);
            // All three boxes must appear in this order, and neither failed load may move cmWidth
            // from 30.
            Assert.Equal(new[] { "Could not load file. Unknown version number.", "Could not read data. File is incomplete.", "Could not save file. IO Exception occured." }, boxes);
        }

        [Fact]
        public void F5_ExitAsksToSetTheConfiguration_YesSaves_NoCancels()
        {
            Service("Stopped");
            X50();
            // No runs first: X50 is called only once, so a Yes pass first would leave W at 500 and
            // the No pass's expected 400 would fail.
            foreach (DialogResult answer in new[] { DialogResult.No, DialogResult.Yes })
            {
                DialogResult closed = DialogResult.None;
                string question = null;
                Open(form =>
                {
                    Set(form, "cmWidth", 50m);
                    question = Boxes(() => Click(form, "exitItem_Click"), answer)[0];
                    closed = form.DialogResult;
                });
                Assert.Equal("Set current configuration?", question);
                Assert.Equal(answer == DialogResult.Yes ? DialogResult.OK : DialogResult.Cancel, closed);
                Assert.Equal(answer == DialogResult.Yes ? 500 : 400, Mapping()[2]);
            }
        }
    }
}
