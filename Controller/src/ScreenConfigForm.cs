/*
 * Edits the screen geometry of a connected eye tracker, which is stored as a binary Mapping value
 * in the registry under a key named by the product's serial number. On load, the form walks the
 * registry from the server key down to that product's Configuration key, unpacks the Mapping
 * fields and converts the angle, width, height and distance fields into the numeric controls. Each
 * centimetre control is paired with an inch control, and their ValueChanged handlers convert
 * between the two, with the update flag keeping them from re-triggering each other. OK, or Exit
 * answered with Yes, converts the controls back and writes Mapping. The File menu saves or loads
 * only the four control values to a small versioned binary file and does not touch the registry.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Diagnostics;
using Microsoft.Win32;
using System.ServiceProcess;
using System.IO;
using System.Text;

namespace Controller
{
    /// <summary>
    /// This application is part of an eye tracker middleware application.
    /// It allows the user to configure the physical set up of an eye tracker and screen 
    /// manually. 
    /// </summary>
    public class ScreenConfigForm : System.Windows.Forms.Form
    {
        private System.Windows.Forms.PictureBox pictureBox1;
        /// <summary>
        /// Server key, opened read-only in ScreenConfigForm_Load. Both the serial-number key and
        /// ConnectedProduct are looked up under it.
        /// </summary>
        private Microsoft.Win32.RegistryKey tetKey;
        /// <summary>
        /// Writable Configuration key of the connected product. It is set only when Load gets that
        /// far, and it is closed either by saveDataToRegistry or by Dispose.
        /// </summary>
        private Microsoft.Win32.RegistryKey configKey;
        /// <summary>
        /// First Mapping field, read as a count of 4-byte words. It is written back unchanged and
        /// sets the length of the buffer saveDataToRegistry builds.
        /// </summary>
        private int size;
        /// <summary>
        /// M, Dy and C are read from Mapping and written back unchanged. W, H, G and D are
        /// overwritten from the controls on save.
        /// </summary>
        private float M;
        private float W, H, G, D, Dy, C;
        #region constants

        static String HELP_FILE           = "How to set up the Tobii x50.pdf";
        static float  CM_PER_INCH         = 2.54F;
        /// <summary>
        /// Pi divided by 180, used to turn the theta control's degrees into radians for Math.Sin.
        /// </summary>
        static double DEG_TO_RAD          = 0.017453292519943;
        static int    FILEVERSION         = 1; // version of the save file.
        #endregion
        private System.Windows.Forms.GroupBox groupBox1;
		private System.Windows.Forms.Button okButton;
		private System.Windows.Forms.Button cancelButton;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.NumericUpDown theta;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.NumericUpDown inchWidth;
        private System.Windows.Forms.Label label5;
        private System.Windows.Forms.Label label6;
        private System.Windows.Forms.Label label7;
        private System.Windows.Forms.Label label8;
        private System.Windows.Forms.Label label9;
        private System.Windows.Forms.NumericUpDown inchHeight;
        private System.Windows.Forms.NumericUpDown cmHeight;
        private System.Windows.Forms.NumericUpDown cmDistance;
        private System.Windows.Forms.NumericUpDown cmWidth;
        private System.Windows.Forms.Label label11;
        private System.Windows.Forms.Label label10;
        private System.Windows.Forms.NumericUpDown inchDistance;
        private System.Windows.Forms.MainMenu mainMenu1;
        private System.Windows.Forms.MenuItem fileItem;
        private System.Windows.Forms.MenuItem loadItem;
        private System.Windows.Forms.MenuItem saveItem;
        private System.Windows.Forms.MenuItem separatorItem;
        private System.Windows.Forms.MenuItem exitItem;
        private System.Windows.Forms.OpenFileDialog openFileDialog1;
        private System.Windows.Forms.SaveFileDialog saveFileDialog1;
        /// <summary>
        /// Re-entrancy guard for the cm/inch handlers. It is true except while one handler is
        /// setting its paired control.
        /// </summary>
        private bool update;
        private System.Windows.Forms.MenuItem helpItem;
        /// <summary>
        /// Starts true, is cleared at the top of ScreenConfigForm_Load and is set again only after
        /// Mapping has been read into the controls.
        /// </summary>
        private bool canConfigure;
        private Microsoft.Win32.RegistryKey connectedProduct;
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.Container components = null;

		/// <summary>
		/// The file dialogs are set up after InitializeComponent, because that is where they are
		/// created.
		/// </summary>
		public ScreenConfigForm()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
            // tetKey stays null until ScreenConfigForm_Load finds the server key.
            this.tetKey = null;
            this.update = true;
            this.canConfigure = true;

            this.saveFileDialog1.Filter = "x50 Config Files (*.xcf)|*.xcf";
            this.saveFileDialog1.Title = "Save Configuration As";
            this.saveFileDialog1.OverwritePrompt = true;
            this.saveFileDialog1.AddExtension = true;
            this.saveFileDialog1.DefaultExt = "xcf";

            this.openFileDialog1.Title = "Load Configuration";
            this.openFileDialog1.Filter = "x50 Config Files (*.xcf)|*.xcf";
		}

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            // The managed components and configKey are released only on an explicit Dispose, not
            // from a finalizer.
            if( disposing )
            {
                if(components != null)
                {
                    components.Dispose();
                }
                // Only a save closes the product's Configuration key; after Cancel it is closed here.
                if(configKey != null)
                {
                    configKey.Close();
                }
            }
            base.Dispose( disposing );
        }

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
            System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(ScreenConfigForm));
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.label11 = new System.Windows.Forms.Label();
            this.inchDistance = new System.Windows.Forms.NumericUpDown();
            this.label6 = new System.Windows.Forms.Label();
            this.inchHeight = new System.Windows.Forms.NumericUpDown();
            this.label7 = new System.Windows.Forms.Label();
            this.cmHeight = new System.Windows.Forms.NumericUpDown();
            this.label8 = new System.Windows.Forms.Label();
            this.label9 = new System.Windows.Forms.Label();
            this.cmDistance = new System.Windows.Forms.NumericUpDown();
            this.label10 = new System.Windows.Forms.Label();
            this.label5 = new System.Windows.Forms.Label();
            this.inchWidth = new System.Windows.Forms.NumericUpDown();
            this.label4 = new System.Windows.Forms.Label();
            this.cmWidth = new System.Windows.Forms.NumericUpDown();
            this.label3 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.theta = new System.Windows.Forms.NumericUpDown();
            this.label1 = new System.Windows.Forms.Label();
            this.okButton = new System.Windows.Forms.Button();
            this.cancelButton = new System.Windows.Forms.Button();
            this.mainMenu1 = new System.Windows.Forms.MainMenu();
            this.fileItem = new System.Windows.Forms.MenuItem();
            this.loadItem = new System.Windows.Forms.MenuItem();
            this.saveItem = new System.Windows.Forms.MenuItem();
            this.separatorItem = new System.Windows.Forms.MenuItem();
            this.exitItem = new System.Windows.Forms.MenuItem();
            this.helpItem = new System.Windows.Forms.MenuItem();
            this.openFileDialog1 = new System.Windows.Forms.OpenFileDialog();
            this.saveFileDialog1 = new System.Windows.Forms.SaveFileDialog();
            this.groupBox1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.inchDistance)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.inchHeight)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.cmHeight)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.cmDistance)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.inchWidth)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.cmWidth)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.theta)).BeginInit();
            this.SuspendLayout();
            // 
            // pictureBox1
            // 
            this.pictureBox1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.pictureBox1.Image = ((System.Drawing.Image)(resources.GetObject("pictureBox1.Image")));
            this.pictureBox1.Location = new System.Drawing.Point(24, 8);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(691, 347);
            this.pictureBox1.TabIndex = 0;
            this.pictureBox1.TabStop = false;
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.label11);
            this.groupBox1.Controls.Add(this.inchDistance);
            this.groupBox1.Controls.Add(this.label6);
            this.groupBox1.Controls.Add(this.inchHeight);
            this.groupBox1.Controls.Add(this.label7);
            this.groupBox1.Controls.Add(this.cmHeight);
            this.groupBox1.Controls.Add(this.label8);
            this.groupBox1.Controls.Add(this.label9);
            this.groupBox1.Controls.Add(this.cmDistance);
            this.groupBox1.Controls.Add(this.label10);
            this.groupBox1.Controls.Add(this.label5);
            this.groupBox1.Controls.Add(this.inchWidth);
            this.groupBox1.Controls.Add(this.label4);
            this.groupBox1.Controls.Add(this.cmWidth);
            this.groupBox1.Controls.Add(this.label3);
            this.groupBox1.Controls.Add(this.label2);
            this.groupBox1.Controls.Add(this.theta);
            this.groupBox1.Controls.Add(this.label1);
            this.groupBox1.Location = new System.Drawing.Point(24, 360);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(691, 104);
            this.groupBox1.TabIndex = 1;
            this.groupBox1.TabStop = false;
            this.groupBox1.Text = "Configuration Parameters";
            // 
            // label11
            // 
            this.label11.Location = new System.Drawing.Point(240, 72);
            this.label11.Name = "label11";
            this.label11.Size = new System.Drawing.Size(40, 24);
            this.label11.TabIndex = 17;
            this.label11.Text = "inches";
            // 
            // inchDistance
            // 
            this.inchDistance.DecimalPlaces = 1;
            this.inchDistance.Location = new System.Drawing.Point(168, 72);
            this.inchDistance.Maximum = new System.Decimal(new int[] {
																		  394,
																		  0,
																		  0,
																		  0});
            this.inchDistance.Minimum = new System.Decimal(new int[] {
																		  40,
																		  0,
																		  0,
																		  -2147483648});
            this.inchDistance.Name = "inchDistance";
            this.inchDistance.Size = new System.Drawing.Size(64, 21);
            this.inchDistance.TabIndex = 16;
            this.inchDistance.Validating += new System.ComponentModel.CancelEventHandler(this.inchDistance_Validating);
            this.inchDistance.ValueChanged += new System.EventHandler(this.inchDistance_ValueChanged);
            // 
            // label6
            // 
            this.label6.Location = new System.Drawing.Point(592, 72);
            this.label6.Name = "label6";
            this.label6.Size = new System.Drawing.Size(40, 24);
            this.label6.TabIndex = 15;
            this.label6.Text = "inches";
            // 
            // inchHeight
            // 
            this.inchHeight.DecimalPlaces = 1;
            this.inchHeight.Location = new System.Drawing.Point(520, 72);
            this.inchHeight.Maximum = new System.Decimal(new int[] {
																		394,
																		0,
																		0,
																		0});
            this.inchHeight.Minimum = new System.Decimal(new int[] {
																		   196,
																		   0,
																		   0,
																		   131072});
            this.inchHeight.Name = "inchHeight";
            this.inchHeight.Size = new System.Drawing.Size(64, 21);
            this.inchHeight.TabIndex = 14;
            this.inchHeight.Value = new System.Decimal(new int[] {
                                                                     196,
                                                                     0,
                                                                     0,
                                                                     131072});
            this.inchHeight.Validating += new System.ComponentModel.CancelEventHandler(this.inchHeight_Validating);
            this.inchHeight.ValueChanged += new System.EventHandler(this.inchHeight_ValueChanged);
            // 
            // label7
            // 
            this.label7.Location = new System.Drawing.Point(472, 72);
            this.label7.Name = "label7";
            this.label7.Size = new System.Drawing.Size(32, 24);
            this.label7.TabIndex = 13;
            this.label7.Text = "cm";
            // 
            // cmHeight
            // 
            this.cmHeight.DecimalPlaces = 1;
            this.cmHeight.Location = new System.Drawing.Point(400, 72);
            this.cmHeight.Maximum = new System.Decimal(new int[] {
                                                                     1000,
                                                                     0,
                                                                     0,
                                                                     0});
            this.cmHeight.Minimum = new System.Decimal(new int[] {
                                                                     5,
                                                                     0,
                                                                     0,
                                                                     0});
            this.cmHeight.Name = "cmHeight";
            this.cmHeight.Size = new System.Drawing.Size(64, 21);
            this.cmHeight.TabIndex = 12;
            this.cmHeight.Value = new System.Decimal(new int[] {
                                                                   5,
                                                                   0,
                                                                   0,
                                                                   0});
            this.cmHeight.Validating += new System.ComponentModel.CancelEventHandler(this.cmHeight_Validating);
            this.cmHeight.ValueChanged += new System.EventHandler(this.cmHeight_ValueChanged);
            // 
            // label8
            // 
            this.label8.Font = new System.Drawing.Font("Arial", 18F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel, ((System.Byte)(0)));
            this.label8.Location = new System.Drawing.Point(362, 64);
            this.label8.Name = "label8";
            this.label8.Size = new System.Drawing.Size(30, 24);
            this.label8.TabIndex = 11;
            this.label8.Text = "H";
            // 
            // label9
            // 
            this.label9.Location = new System.Drawing.Point(120, 72);
            this.label9.Name = "label9";
            this.label9.Size = new System.Drawing.Size(32, 24);
            this.label9.TabIndex = 10;
            this.label9.Text = "cm";
            // 
            // cmDistance
            // 
            this.cmDistance.DecimalPlaces = 1;
            this.cmDistance.Location = new System.Drawing.Point(48, 72);
            this.cmDistance.Maximum = new System.Decimal(new int[] {
                                                                       1000,
                                                                       0,
                                                                       0,
                                                                       0});
            this.cmDistance.Minimum = new System.Decimal(new int[] {
                                                                       100,
                                                                       0,
                                                                       0,
                                                                       -2147483648});
            this.cmDistance.Name = "cmDistance";
            this.cmDistance.Size = new System.Drawing.Size(64, 21);
            this.cmDistance.TabIndex = 8;
            this.cmDistance.Validating += new System.ComponentModel.CancelEventHandler(this.cmDistance_Validating);
            this.cmDistance.ValueChanged += new System.EventHandler(this.cmDistance_ValueChanged);
            // 
            // label10
            // 
            this.label10.Font = new System.Drawing.Font("Arial", 18F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel, ((System.Byte)(0)));
            this.label10.Location = new System.Drawing.Point(16, 64);
            this.label10.Name = "label10";
            this.label10.Size = new System.Drawing.Size(40, 24);
            this.label10.TabIndex = 9;
            this.label10.Text = "D";
            // 
            // label5
            // 
            this.label5.Location = new System.Drawing.Point(592, 24);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(40, 24);
            this.label5.TabIndex = 7;
            this.label5.Text = "inches";
            // 
            // inchWidth
            // 
            this.inchWidth.DecimalPlaces = 1;
            this.inchWidth.Location = new System.Drawing.Point(520, 24);
            this.inchWidth.Maximum = new System.Decimal(new int[] {
                                                                      394,
                                                                      0,
                                                                      0,
                                                                      0});
            this.inchWidth.Minimum = new System.Decimal(new int[] {
                                                                      196,
                                                                      0,
                                                                      0,
                                                                      131072});
            this.inchWidth.Name = "inchWidth";
            this.inchWidth.Size = new System.Drawing.Size(64, 21);
            this.inchWidth.TabIndex = 6;
            this.inchWidth.Value = new System.Decimal(new int[] {
                                                                    196,
                                                                    0,
                                                                    0,
                                                                    131072});
            this.inchWidth.Validating += new System.ComponentModel.CancelEventHandler(this.inchWidth_Validating);
            this.inchWidth.ValueChanged += new System.EventHandler(this.inchWidth_ValueChanged);
            // 
            // label4
            // 
            this.label4.Location = new System.Drawing.Point(472, 24);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(32, 24);
            this.label4.TabIndex = 5;
            this.label4.Text = "cm";
            // 
            // cmWidth
            // 
            this.cmWidth.DecimalPlaces = 1;
            this.cmWidth.Location = new System.Drawing.Point(400, 24);
            this.cmWidth.Maximum = new System.Decimal(new int[] {
                                                                    1000,
                                                                    0,
                                                                    0,
                                                                    0});
            this.cmWidth.Minimum = new System.Decimal(new int[] {
                                                                    5,
                                                                    0,
                                                                    0,
                                                                    0});
            this.cmWidth.Name = "cmWidth";
            this.cmWidth.Size = new System.Drawing.Size(64, 21);
            this.cmWidth.TabIndex = 4;
            this.cmWidth.Value = new System.Decimal(new int[] {
                                                                  5,
                                                                  0,
                                                                  0,
                                                                  0});
            this.cmWidth.Validating += new System.ComponentModel.CancelEventHandler(this.cmWidth_Validating);
            this.cmWidth.ValueChanged += new System.EventHandler(this.cmWidth_ValueChanged);
            // 
            // label3
            // 
            this.label3.Font = new System.Drawing.Font("Arial", 18F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel, ((System.Byte)(0)));
            this.label3.Location = new System.Drawing.Point(360, 16);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(32, 29);
            this.label3.TabIndex = 3;
            this.label3.Text = "W";
            // 
            // label2
            // 
            this.label2.Location = new System.Drawing.Point(120, 24);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(56, 24);
            this.label2.TabIndex = 2;
            this.label2.Text = "degrees";
            // 
            // theta
            // 
            this.theta.DecimalPlaces = 1;
            this.theta.Location = new System.Drawing.Point(48, 24);
            this.theta.Maximum = new System.Decimal(new int[] {
                                                                  180,
                                                                  0,
                                                                  0,
                                                                  0});
            this.theta.Minimum = new System.Decimal(new int[] {
                                                                  1,
                                                                  0,
                                                                  0,
                                                                  0});
            this.theta.Name = "theta";
            this.theta.Size = new System.Drawing.Size(64, 21);
            this.theta.TabIndex = 0;
            this.theta.Value = new System.Decimal(new int[] {
                                                                1,
                                                                0,
                                                                0,
                                                                0});
            // 
            // label1
            // 
            this.label1.Font = new System.Drawing.Font("Symbol", 20F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel, ((System.Byte)(2)));
            this.label1.Location = new System.Drawing.Point(16, 16);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(40, 32);
            this.label1.TabIndex = 1;
            this.label1.Text = "q";
            // 
            // okButton
            // 
            this.okButton.Location = new System.Drawing.Point(536, 472);
            this.okButton.Name = "okButton";
            this.okButton.Size = new System.Drawing.Size(80, 24);
            this.okButton.TabIndex = 2;
            this.okButton.Text = "OK";
            this.okButton.Click += new System.EventHandler(this.okButton_Click);
            // 
            // cancelButton
            // 
            this.cancelButton.Location = new System.Drawing.Point(632, 472);
            this.cancelButton.Name = "cancelButton";
            this.cancelButton.Size = new System.Drawing.Size(80, 24);
            this.cancelButton.TabIndex = 3;
            this.cancelButton.Text = "Cancel";
            this.cancelButton.Click += new System.EventHandler(this.cancelButton_Click);
            // 
            // mainMenu1
            // 
            this.mainMenu1.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
                                                                                      this.fileItem,
                                                                                      this.helpItem});
            // 
            // fileItem
            // 
            this.fileItem.Index = 0;
            this.fileItem.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
                                                                                      this.loadItem,
                                                                                      this.saveItem,
                                                                                      this.separatorItem,
                                                                                      this.exitItem});
            this.fileItem.Text = "File";
            // 
            // loadItem
            // 
            this.loadItem.Index = 0;
            this.loadItem.Text = "Load Configuration";
            this.loadItem.Click += new System.EventHandler(this.loadItem_Click);
            // 
            // saveItem
            // 
            this.saveItem.Index = 1;
            this.saveItem.Text = "Save Configuration";
            this.saveItem.Click += new System.EventHandler(this.saveItem_Click);
            // 
            // separatorItem
            // 
            this.separatorItem.Index = 2;
            this.separatorItem.Text = "-";
            // 
            // exitItem
            // 
            this.exitItem.Index = 3;
            this.exitItem.Text = "Exit";
            this.exitItem.Click += new System.EventHandler(this.exitItem_Click);
            // 
            // helpItem
            // 
            this.helpItem.Index = 1;
            this.helpItem.Text = "Help";
            this.helpItem.Click += new System.EventHandler(this.helpItem_Click);
            // 
            // ScreenConfigForm
            // 
            this.AutoScaleBaseSize = new System.Drawing.Size(5, 14);
            this.ClientSize = new System.Drawing.Size(738, 507);
            this.Controls.Add(this.cancelButton);
            this.Controls.Add(this.okButton);
            this.Controls.Add(this.groupBox1);
            this.Controls.Add(this.pictureBox1);
            this.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((System.Byte)(0)));
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.Menu = this.mainMenu1;
            this.Name = "ScreenConfigForm";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Tobii x50 Configuration Tool";
            this.Load += new System.EventHandler(this.ScreenConfigForm_Load);
            this.groupBox1.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.inchDistance)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.inchHeight)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.cmHeight)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.cmDistance)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.inchWidth)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.cmWidth)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.theta)).EndInit();
            this.ResumeLayout(false);

        }
		#endregion
        #region event handlers
        /// <summary>
        /// Runs once when the form is first shown. Each failed registry step shows a message and
        /// returns, which leaves the controls at their designer defaults and canConfigure false.
        /// </summary>
        private void ScreenConfigForm_Load(object sender, System.EventArgs e)
        {
            RegistryKey localMachineKey = Registry.LocalMachine;
            RegistryKey softwareKey, tobiiKey;
            
            // OpenSubKey without a writable flag opens read-only. Only the Configuration key
            // further down is opened for writing.
            softwareKey = localMachineKey.OpenSubKey("Software");
            tobiiKey = softwareKey.OpenSubKey("Tobii");
            
            // The flag stays false unless the whole read below succeeds. When it is false,
            // saveDataToRegistry does nothing.
            this.canConfigure = false;
            
            if(tobiiKey == null) {
                this.canConfigure = false;
                return;
            }

            //Open the TetKey
            tetKey = tobiiKey.OpenSubKey("TETServer");
            // The product currently connected is described by this subkey. Its state, name and
            // serial values are checked in turn below.
            connectedProduct = tetKey.OpenSubKey("ConnectedProduct");

            if(connectedProduct == null) { 
                MessageBox.Show ("Cannot get the registry key for the currently connected product," +
                    " is the TetServer properly connected?", "Error");
                return;
            }

            // Only state 3 counts as a running server with a product connected. The default of -1
            // makes a missing value fail this check.
            int state = (int)connectedProduct.GetValue("state", -1);
            if(state != 3) {
                MessageBox.Show("There is currently no TetServer running or the no product connected", "Error");
                return;
            }
            // The name must match exactly. If the value is missing, the "notfound" default fails
            // the comparison.
            string connectedProductName = (string) connectedProduct.GetValue("name", "notfound");
            if(connectedProductName != "Tobii x50") {
                MessageBox.Show("You must connect a Tobii x50 to run the x50 configuration tool", "Error");
                return;
            }
            //Fetch serialnumber from the connected product.
            string serialNumber = (string) connectedProduct.GetValue("serial");
            
            if(string.IsNullOrEmpty(serialNumber)) {
                MessageBox.Show ("Cannot find the serial of the currently connected product, cannot configure", "Error");
                return;
            }
            
            // The serial number doubles as the subkey name under the server key.
            RegistryKey serialKey = tetKey.OpenSubKey(serialNumber);

            if(serialKey == null) {
                MessageBox.Show ("Cannot find the serial of the currently connected product, cannot configure", "Error");
                return;
            }

            // The key is opened writable, because saveDataToRegistry writes Mapping back through
            // this same key.
            this.configKey = serialKey.OpenSubKey("Configuration", true);
            if(this.configKey == null) {
                MessageBox.Show ("Cannot find the configuration key for the currently connected" 
                    + " product, cannot configure", "Error");
                // serialKey is closed on both paths once configKey has been taken from it.
                serialKey.Close();
                return;
            }
            serialKey.Close();
            try {
                // reading configuration
                byte[] mappingArray = (byte[])this.configKey.GetValue("Mapping", new byte[]{8,0,0,0,2,0,0,0,84,1,0,0,48,2,0,0,156,230,255,255,
                                                                                     51,1,0,0,100,0,0,0,81,0,0,0});
                
                // check if the array is the correct size,
                // if not create a new longer array with default values and use    that.
                if (mappingArray.Length < 32) {
                    mappingArray = new byte[]{8,0,0,0,2,0,0,0,84,1,0,0,48,2,0,0,156,230,255,255,
                                       51,1,0,0,100,0,0,0,81,0,0,0};
                }
                
                // The Mapping value is read as eight little-endian Int32 fields at 4-byte steps:
                // size, M, W, H, G, D, Dy, C. Anything shorter than 32 bytes is replaced above so
                // that every read here stays in range.
                this.size = BitConverter.ToInt32(mappingArray,0);
                // Each int field is widened into a float field, so later arithmetic on them is
                // done in float.
                this.M =    BitConverter.ToInt32(mappingArray,4);
                this.W =    BitConverter.ToInt32(mappingArray,8);
                this.H =    BitConverter.ToInt32(mappingArray,12);
                this.G =    BitConverter.ToInt32(mappingArray,16);
                this.D =    BitConverter.ToInt32(mappingArray,20);
                this.Dy =   BitConverter.ToInt32(mappingArray,24);
                this.C =    BitConverter.ToInt32(mappingArray,28);
                // G holds the complement of the viewing angle in hundredths of a degree. For
                // example, G = 1234 gives theta = 90 - 12.34 = 77.66 degrees.
                this.theta.Value = (decimal)(90.0F - this.G/100F);
                // W and H are millimetres, so dividing by 10 gives centimetres. For example, W =
                // 425 becomes 42.5 cm. Setting each cm control fires its ValueChanged handler,
                // which fills in the matching inch control.
                this.cmWidth.Value = (decimal)(this.W/10F);
                this.cmHeight.Value = (decimal)(this.H/10F);
                // D is stored as a slant distance in millimetres, and the form shows its component
                // sin(theta)*D in centimetres. For example, D = 600 at theta = 90 gives 60.0 cm.
                // This must run after theta is set, because it reads theta.Value.
                this.cmDistance.Value = (decimal)(Math.Sin((double)theta.Value*DEG_TO_RAD)*(double)this.D/10);
                // Reached only if every control assignment above succeeded, so a save can only
                // write values that came from a fully loaded Mapping.
                this.canConfigure = true;
                
            } catch (System.Exception) {
                // Also a Mapping that is not binary, or whose values lie outside the controls'
                // ranges, ends here.
                this.canConfigure = false;
                MessageBox.Show("Failed to read current configuration. Report this error to support@vendor.example.",
                                "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                // All inputs are disabled so the user cannot edit values that saveDataToRegistry
                // would then silently not write.
                this.cmWidth.Enabled=false;
                this.inchWidth.Enabled=false;
                this.cmHeight.Enabled=false;
                this.inchHeight.Enabled=false;
                this.cmDistance.Enabled=false;
                this.inchDistance.Enabled=false;
                this.theta.Enabled=false;
            } 
        }

        /// <summary>
        /// Converts the control values back into Mapping fields and writes them to configKey. It
        /// does nothing when canConfigure is false, so after a failed load OK and Exit only close
        /// the form.
        /// </summary>
        private void saveDataToRegistry()
        {
            if (this.canConfigure)
            {
                // W and H are stored in millimetres, so 10 times the centimetre value. For
                // example, 42.5 cm becomes 425.
                W = (float)(10.0m * cmWidth.Value);
                H = (float)(10.0m * cmHeight.Value);
                // The viewing angle is stored as its complement in hundredths of a degree. For
                // example, theta 77.66 gives 100 * 12.34 = 1234.
                G = 100*(float)(90.0m - theta.Value);
                // This is the inverse of the load conversion: distance in cm * 10 / sin(theta)
                // gives D in millimetres. Theta's minimum of 1 keeps the divisor above zero.
                D = (float)(10.0m * cmDistance.Value/(decimal)Math.Sin((double)theta.Value*DEG_TO_RAD));
                // The buffer length comes from the stored size field, read as a count of 4-byte
                // words. The eight writes below need size to be at least 8 (32 bytes), or CopyTo
                // throws.
                byte[] mappingArray = new byte[size*4];
                // The size field is written back as it was read, so the record length stays the
                // same as the loaded one.
                BitConverter.GetBytes(this.size).CopyTo(mappingArray,0);
                // Every field is truncated to int on the way out. Fractions of a millimetre, and
                // of a hundredth of a degree, are dropped.
                BitConverter.GetBytes((int)M).CopyTo(mappingArray,4);
                BitConverter.GetBytes((int)W).CopyTo(mappingArray,8);
                BitConverter.GetBytes((int)H).CopyTo(mappingArray,12);
                BitConverter.GetBytes((int)G).CopyTo(mappingArray,16);
                BitConverter.GetBytes((int)D).CopyTo(mappingArray,20);
                BitConverter.GetBytes((int)Dy).CopyTo(mappingArray,24);
                BitConverter.GetBytes((int)C).CopyTo(mappingArray,28);
                
                // Passing a byte array makes SetValue store the value as registry binary data.
                this.configKey.SetValue("Mapping", mappingArray);
                // The key is closed after the first save. Another save on the same form instance
                // would then use a closed key.
                this.configKey.Close();
            }
        }

        //Synchronize value updates.
        private void cmWidth_ValueChanged(object sender, System.EventArgs e)
        {
            // Setting the paired control inside the guarded block fires its ValueChanged handler,
            // but that handler sees update false and returns at once.
            if(this.update) {
                try {
                    // The flag is cleared before setting the paired control. Without that, its
                    // ValueChanged handler would convert back and the two handlers would keep
                    // re-triggering each other.
                    this.update = false;
                    // Dividing by 2.54 converts centimetres to inches. For example, 25.4 cm
                    // becomes 10.0 in.
                    this.inchWidth.Value = (decimal)((float)cmWidth.Value / CM_PER_INCH);
                    this.update = true;
                } catch (ArgumentException expt) {
                    // Resetting update to true before the fallback assignment lets that assignment
                    // pass through inchWidth_ValueChanged, so the cm control is resynced to 25.4
                    // as well.
                    Console.WriteLine("Argument Exception: " + expt.Message);
                    this.update = true;
                    this.inchWidth.Value = 10;
                }
            }//update if
        }

        private void inchWidth_ValueChanged(object sender, System.EventArgs e)
        {
            if(this.update) {
                try {
                    this.update = false;
                    // For example, 10 in * 2.54 gives 25.4 cm. The cm controls allow 5 to 1000, so
                    // inch values that map outside that range land in the catch.
                    this.cmWidth.Value = (decimal)((float)this.inchWidth.Value * CM_PER_INCH);
                    this.update = true;
                } catch (ArgumentException expt) {
                    Console.WriteLine("Argument Exception: " + expt.Message);
                    this.update = true;
                    // 25.4 cm is 10 in, so after the re-sync the pair agrees on 10 inches.
                    this.cmWidth.Value = (decimal)(25.4);
                }
            }//update if
        }

        /// <summary>
        /// Both the Validating and ValueChanged paths go through the same guarded handler, so a
        /// typed value cannot bypass the update flag.
        /// </summary>
        private void cmWidth_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // Validating runs the same sync again, so the paired control matches whatever the user
            // typed once focus leaves this control.
            this.cmWidth_ValueChanged(sender,System.EventArgs.Empty);
        }

        private void inchWidth_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            this.inchWidth_ValueChanged(sender,System.EventArgs.Empty);
        }

        private void cmHeight_ValueChanged(object sender, System.EventArgs e)
        {
            // Same cm-to-inch sync as width, with the same fallback of 10 inches.
            if(this.update) {
                try {
                    this.update = false;
                    this.inchHeight.Value = (decimal)((float)cmHeight.Value / CM_PER_INCH);
                    this.update = true;
                } catch (ArgumentException expt) {
                    Console.WriteLine("Argument Exception: " + expt.Message);
                    this.update = true;
                    this.inchHeight.Value = 10;
                }
            }
        }
        
        private void inchHeight_ValueChanged(object sender, System.EventArgs e)
        {
            if(this.update) {
                try {
                    this.update = false;
                    // As with width, 394 in maps to 1000.76 cm and 1.96 in maps to about 4.98 cm.
                    // Both fall outside the cm range of 5 to 1000 and end in the catch.
                    this.cmHeight.Value = (decimal)((float)inchHeight.Value * CM_PER_INCH);
                    this.update = true;
                } catch (ArgumentException expt) {
                    Console.WriteLine("Argument Exception: " + expt.Message);
                    this.update = true;
                    this.cmHeight.Value = (decimal)(25.4);
                }
            }
        }

        private void cmHeight_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            this.cmHeight_ValueChanged(sender,System.EventArgs.Empty);
        }

        private void inchHeight_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            this.inchHeight_ValueChanged(sender,System.EventArgs.Empty);
        }

        private void cmDistance_ValueChanged(object sender, System.EventArgs e)
        {
            // The distance controls accept negative values, from -100 cm and -40 in, so the sync
            // also has to handle the sign.
            if(this.update) {
                try {
                    this.update = false;
                    this.inchDistance.Value = (decimal)((float)cmDistance.Value / CM_PER_INCH);
                    this.update = true;
                } catch (ArgumentException expt) {
                    Console.WriteLine("Argument Exception: " + expt.Message);
                    this.update = true;
                    this.inchDistance.Value = 10;
                }
            }
        }
        
        private void inchDistance_ValueChanged(object sender, System.EventArgs e)
        {
            if(this.update) {
                try {
                    this.update = false;
                    // For example, the inch minimum of -40 gives -101.6 cm, which is below the cm
                    // minimum of -100. The catch then resets the pair to 25.4 cm and about 10 in.
                    this.cmDistance.Value = (decimal)((float)this.inchDistance.Value * CM_PER_INCH);
                    this.update = true;
                } catch (ArgumentException expt) {
                    Console.WriteLine("Argument Exception: " + expt.Message);
                    this.update = true;
                    this.cmDistance.Value = (decimal)(25.4);
                }
            }
        }
        
        private void cmDistance_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            this.cmDistance_ValueChanged(sender, System.EventArgs.Empty);
        }

        private void inchDistance_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            this.inchDistance_ValueChanged(sender, System.EventArgs.Empty);
        }

        private void okButton_Click(object sender, System.EventArgs e)
        {
            // The registry is written before the form closes. configKey is closed inside the save,
            // so Dispose finds it already closed.
            this.saveDataToRegistry();
            this.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.Close();
        }

        private void cancelButton_Click(object sender, System.EventArgs e)
        {
            // Nothing is written. The Configuration key stays open until Dispose closes it.
            this.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.Close();
        }
        #endregion

        private void exitItem_Click(object sender, System.EventArgs e)
        {
            // The Yes and No branches repeat the OK and Cancel button paths, including the
            // DialogResult each one sets.
            DialogResult result = MessageBox.Show("Set current configuration?",
                                                  "",
                                                  MessageBoxButtons.YesNoCancel,
                                                  MessageBoxIcon.Question);
            // Cancel, or closing the box, leaves the form open and unchanged.
            if (result == DialogResult.Yes) {
                this.saveDataToRegistry();
                this.DialogResult = System.Windows.Forms.DialogResult.OK;
                this.Close();
            } else if(result == DialogResult.No) {
                this.DialogResult = System.Windows.Forms.DialogResult.Cancel;
                this.Close();
            }
        }

        /// <summary>
        /// Only the four visible values are written, not the Mapping fields. That makes the file
        /// independent of any one product's registry entry.
        /// </summary>
        private void saveConfigToFile(String configFile)
        {
            // FileMode.Create truncates any existing file. The layout is: Int32 version, then four
            // decimals (theta, width cm, height cm, distance cm). readConfigFromFile expects this
            // same order.
            FileStream fileStream = new FileStream(configFile,FileMode.Create);
            BinaryWriter writer = new BinaryWriter(fileStream);
            try {
                // FILEVERSION is written first so that readConfigFromFile can refuse files in a
                // different layout.
                writer.Write(FILEVERSION);
                writer.Write(this.theta.Value);
                writer.Write(this.cmWidth.Value);
                writer.Write(this.cmHeight.Value);
                writer.Write(this.cmDistance.Value);
                // Closing writes the data out, so a full disk fails here too.
                writer.Close();
            } catch (System.IO.IOException) {
                MessageBox.Show("Could not save file. IO Exception occured.","IO Error", 
                    MessageBoxButtons.OK, MessageBoxIcon.Error);
            } finally {
                // The stream is closed even when writing failed. An IOException leaves a truncated
                // or partial file on disk.
                fileStream.Close();
            }
        }

        /// <summary>
        /// Reads a file written by saveConfigToFile and applies it to the controls only if the
        /// version matches and all four values were read.
        /// </summary>
        private void readConfigFromFile(String configFile)
        {
            if(!File.Exists(configFile)) { 
                //Ok, not likely we'll get here but anyway ...
                return;
            }
            int version;
            decimal newTheta, newWidth, newHeight, newDistance;
            // Set by every failure path below, so the controls are assigned either all four values
            // or none.
            bool abort = false;
            FileStream fileStream = new FileStream(configFile,FileMode.Open);
            BinaryReader reader = new BinaryReader(fileStream);
            // The current values are kept as fallbacks. Nothing reaches the controls unless all
            // four fields were read.
            newTheta=this.theta.Value;
            newWidth=this.cmWidth.Value;
            newHeight=this.cmHeight.Value;
            newDistance=this.cmDistance.Value;
            
            try {
                version = reader.ReadInt32();
                
                // A version mismatch reads no further, because the layout of an unknown version
                // cannot be assumed.
                if (version == FILEVERSION) {
                    newTheta    =   reader.ReadDecimal();
                    newWidth    =   reader.ReadDecimal();
                    newHeight   =   reader.ReadDecimal();
                    newDistance =   reader.ReadDecimal();
                }
                else {
                    MessageBox.Show("Could not load file. Unknown version number.", "IO Error", 
                                    MessageBoxButtons.OK, MessageBoxIcon.Error);
                    abort = true;
                }
            } catch (EndOfStreamException) {
                MessageBox.Show("Could not read data. File is incomplete.", "IO Error", 
                                MessageBoxButtons.OK, MessageBoxIcon.Error);
                abort = true;
			} catch (ObjectDisposedException) {
				MessageBox.Show("Could not read data. File was unecpectedly closed.","IO Error", 
                    MessageBoxButtons.OK, MessageBoxIcon.Error);
                abort = true;
			} catch (System.IO.IOException) {
				MessageBox.Show("Could not load file. IO Exception occured.","IO Error", 
                    MessageBoxButtons.OK, MessageBoxIcon.Error);
                abort = true;
			}
			// Both the reader and the stream are closed on every path that reaches this point,
			// including after a caught exception.
			reader.Close();
            fileStream.Close();
            if (!abort) {
                // Only width and distance in cm are set here. Their ValueChanged handlers then
                // update the matching inch controls.
                this.theta.Value=newTheta;
                this.cmWidth.Value=newWidth;
                // Setting cmHeight likewise updates inchHeight through its handler. Theta has no
                // ValueChanged handler, so setting it changes no other control.
                this.cmHeight.Value=newHeight;
                this.cmDistance.Value=newDistance;
            }
        }

        private void saveItem_Click(object sender, System.EventArgs e)
        {
            //open dialog window.
            if(this.saveFileDialog1.ShowDialog() == DialogResult.OK)
            {
                // If the dialog is cancelled, nothing is written.
                saveConfigToFile(this.saveFileDialog1.FileName);
            }
        }

        private void loadItem_Click(object sender, System.EventArgs e)
        {
            //open dialog window
            if(this.openFileDialog1.ShowDialog() == DialogResult.OK)
            {
                // With the dialog's default settings the chosen file normally exists, so the
                // File.Exists check in readConfigFromFile rarely returns early.
                readConfigFromFile(this.openFileDialog1.FileName);
            }
        }

        private void helpItem_Click(object sender, System.EventArgs e)
        {
            try {
                Process myProcess = new Process();
                ProcessStartInfo info = new ProcessStartInfo();
                // ErrorDialog only has an effect together with UseShellExecute. It lets the system
                // show its own error dialog when the file cannot be opened.
                info.UseShellExecute  = true;
                info.ErrorDialog      = true;
                // The help document is expected next to the executable. With UseShellExecute, it
                // opens in whatever program is registered for its file type.
                info.FileName         = Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath) 
                                         + "\\" + HELP_FILE;
                myProcess.StartInfo   = info;
                // Every exception from starting the process is caught and ignored, so a missing
                // help file never closes the form.
                myProcess.Start();
            } catch (System.ComponentModel.Win32Exception){
            } catch (Exception) {
            }
	            
        }
	}
}
