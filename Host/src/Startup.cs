/*
 * Runs a tray-only Windows Forms host that starts and stops a SELRALIO.Base instance. Main runs an
 * invisible Startup form. Its constructor creates the notify icon and menu objects, and Load first
 * starts the middleware, then builds the Start, ShutDown and Exit menu. Menu clicks go through
 * StartApp, EndApp and ExitApp, and selralioRunning records whether a Shutdown is owed. The icon
 * shows the state: gears.ico from the startup folder while running, filters.ico after a stop, and
 * each start, stop and menu method reports its own exceptions in a message box headed by the
 * method name.
 */
namespace Host
{
    using System;
    using System.ComponentModel;
    using System.Data.Odbc;
    using System.Diagnostics;
    using System.Drawing;
    using System.Management;
    using System.Runtime.CompilerServices;
    using System.Security.Cryptography;
    using System.Windows.Forms;
    using Microsoft.VisualBasic;
    using Microsoft.VisualBasic.CompilerServices;

    /// <summary>
    /// The form is never shown to the user, so the NotifyIcon and its context menu are the only
    /// interface.
    /// </summary>
    public class Startup : System.Windows.Forms.Form
    {
        /// <summary>
        /// Starting comes before the menu is built, and both calls catch their own errors, so a
        /// failed start still leaves a working tray menu from which Start can be chosen later.
        /// </summary>
        private void Startup_Load(System.Object sender, System.EventArgs e)
        {
            try
            {
                this.StartSELRALIO();
                this.InitializeSELRALIO();
            }
            catch (System.Exception ex)
            {
                // SetProjectError and ClearProjectError keep the Visual Basic Err object in step
                // with the caught exception around the message box.
                ProjectData.SetProjectError(ex);
                Interaction.MsgBox("Startup_Load " + ex.Message);
                ProjectData.ClearProjectError();
            }
        }

        private void StartApp(object sender, System.EventArgs e)
        {

            try
            {
                // With every item off, no command can be chosen until StartSELRALIO returns and
                // the final state is set.
                this.mnuEnd.Enabled = false;
                this.mnuStart.Enabled = false;
                this.mnuExit.Enabled = false;
                // StartSELRALIO catches its own errors, so the re-enable lines below always run
                // and leave ShutDown and Exit on, Start off.
                this.StartSELRALIO();
                this.mnuEnd.Enabled = true;
                this.mnuStart.Enabled = false;
                this.mnuExit.Enabled = true;
            }
            catch (System.Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Interaction.MsgBox("StartApp " + ex.Message);
                ProjectData.ClearProjectError();
            }

        }
        /// <summary>
        /// Run this once per form: a second call would attach StartApp, EndApp and ExitApp again,
        /// so one click would run each handler twice.
        /// </summary>
        public void InitializeSELRALIO()
        {
            try
            {
                this.mnuStart.Text = "Start";
                this.mnuEnd.Text = "ShutDown";
                this.mnuExit.Text = "Exit";
                this.mnuStart.Click += StartApp;
                this.mnuEnd.Click += EndApp;
                this.mnuExit.Click += ExitApp;
                this.mnu.MenuItems.Add(this.mnuStart);
                this.mnu.MenuItems.Add(this.mnuEnd);
                this.mnu.MenuItems.Add(this.mnuExit);
                this.systray.ContextMenu = this.mnu;
                this.systray.Icon = null;
                // If gears.ico is missing from the startup folder the Icon constructor throws, and
                // the catch skips making the icon visible and turning Start off.
                this.systray.Icon = new System.Drawing.Icon(Application.StartupPath + "\\gears.ico");
                this.systray.Visible = true;
                // Load has already started the middleware, so only ShutDown and Exit stay on;
                // MenuItem items are enabled by default.
                this.mnuStart.Enabled = false;
            }
            catch (System.Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Interaction.MsgBox("InitializeSELRALIO " + ex.Message);
                ProjectData.ClearProjectError();
            }

        }
        public void StartSELRALIO()
        {
            try
            {
                this.mnuStart.Enabled = false;
                // One Base serves every Start: it holds the notification listener from its
                // construction on, and Initialize guards a second call.
                if (this.selralio == null)
                {
                    this.selralio = new SELRALIO.Base();
                }
                this.selralio.Initialize();
                // Set only after Initialize returns, so a start that throws leaves the flag false
                // and a later stop skips Shutdown.
                this.selralioRunning = true;
                // The icon shown so far is let go before the next one is loaded.
                if (this.systray.Icon != null) this.systray.Icon.Dispose();
                this.systray.Icon = null;
                this.systray.Icon = new System.Drawing.Icon(Application.StartupPath + "\\gears.ico");
            }
            catch (System.Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Interaction.MsgBox("StartSELRALIO " + ex.Message);
                ProjectData.ClearProjectError();
            }
        }

        private void EndApp(System.Object sender, System.EventArgs e)
        {
            try
            {
                this.mnuEnd.Enabled = false;
                this.mnuStart.Enabled = false;
                this.mnuExit.Enabled = false;
                // StopSELRALIO catches its own errors, so the menu always ends in the stopped
                // state: Start and Exit on, ShutDown off.
                this.StopSELRALIO();
                this.mnuEnd.Enabled = false;
                this.mnuStart.Enabled = true;
                this.mnuExit.Enabled = true;
            }
            catch (System.Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Interaction.MsgBox("EndApp " + ex.Message);
                ProjectData.ClearProjectError();
            }

        }

        /// <summary>
        /// Everything is disabled for good here, because Application.Exit ends the message loop
        /// Main is running.
        /// </summary>
        private void ExitApp(System.Object sender, System.EventArgs e)
        {
            try
            {
                this.mnuEnd.Enabled = false;
                this.mnuStart.Enabled = false;
                this.mnuExit.Enabled = false;
                this.StopSELRALIO();
                // Hiding the NotifyIcon first removes it from the notification area, instead of
                // leaving it there until the mouse passes over it.
                this.systray.Visible = false;
                Application.Exit();
            }
            catch (System.Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Interaction.MsgBox("ExitApp " + ex.Message);
                ProjectData.ClearProjectError();
            }

        }

        /// <summary>
        /// Used both by the ShutDown item and on exit; the Base object is kept afterwards, so the
        /// next start reuses it rather than building a new one.
        /// </summary>
        public void StopSELRALIO()
        {
            try
            {
                // Start is re-enabled before Shutdown, so it stays on even if Shutdown throws and
                // the rest of the method is skipped.
                this.mnuStart.Enabled = true;
                // Shutdown runs only once per successful start; stopping twice, or after a failed
                // start, just swaps the icon.
                if (this.selralioRunning)
                {
                    this.selralio.Shutdown();
                    this.selralioRunning = false;
                }
                if (this.systray.Icon != null) this.systray.Icon.Dispose();
                this.systray.Icon = null;
                // filters.ico marks the stopped state until StartSELRALIO loads gears.ico again.
                this.systray.Icon = new System.Drawing.Icon(Application.StartupPath + "\\filters.ico");
            }
            catch (System.Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Interaction.MsgBox("StopSELRALIO " + ex.Message);
                ProjectData.ClearProjectError();
            }
        }

        private void ButOK_Click(object sender, System.EventArgs e)
        {           
        }

        /// <summary>
        /// Lays out a user-name and password panel with OK, Cancel and a hidden red error label,
        /// then makes the form itself invisible: no border, opacity 0, minimized and kept off the
        /// taskbar.
        /// </summary>
        [DebuggerStepThrough()]
        private void InitializeComponent()
        {
            this.txtUserName = new System.Windows.Forms.TextBox();
            this.Label1 = new System.Windows.Forms.Label();
            this.Label2 = new System.Windows.Forms.Label();
            this.txtPwd = new System.Windows.Forms.TextBox();
            this.ButOK = new System.Windows.Forms.Button();
            this.butCancel = new System.Windows.Forms.Button();
            this.lblMsg = new System.Windows.Forms.Label();
            this.SuspendLayout();

            this.txtUserName.Location = new System.Drawing.Point(149, 40);
            this.txtUserName.Name = "txtUserName";
            this.txtUserName.Size = new System.Drawing.Size(176, 20);
            this.txtUserName.TabIndex = 0;
            this.txtUserName.Text = "";

            // Label1
            this.Label1.Font = new System.Drawing.Font("Verdana", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
            this.Label1.Location = new System.Drawing.Point(37, 40);
            this.Label1.Name = "Label1";
            this.Label1.Size = new System.Drawing.Size(104, 16);
            this.Label1.TabIndex = 1;
            this.Label1.Text = "User Name";

            // Label2
            this.Label2.Font = new System.Drawing.Font("Verdana", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
            this.Label2.Location = new System.Drawing.Point(37, 72);
            this.Label2.Name = "Label2";
            this.Label2.Size = new System.Drawing.Size(104, 16);
            this.Label2.TabIndex = 3;
            this.Label2.Text = "Password";
            // txtPwd
            this.txtPwd.Location = new System.Drawing.Point(149, 72);
            this.txtPwd.Name = "txtPwd";
            this.txtPwd.PasswordChar = '*';
            this.txtPwd.Size = new System.Drawing.Size(176, 20);
            this.txtPwd.TabIndex = 2;
            this.txtPwd.Text = "";

            // ButOK
            this.ButOK.Font = new System.Drawing.Font("Verdana", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
            this.ButOK.Location = new System.Drawing.Point(85, 120);
            this.ButOK.Name = "ButOK";
            this.ButOK.TabIndex = 4;
            this.ButOK.Text = "OK";
            // butCancel
            this.butCancel.Font = new System.Drawing.Font("Verdana", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
            this.butCancel.Location = new System.Drawing.Point(181, 120);
            this.butCancel.Name = "butCancel";
            this.butCancel.TabIndex = 5;
            this.butCancel.Text = "Cancel";
            // lblMsg
            this.lblMsg.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
            this.lblMsg.ForeColor = System.Drawing.Color.Red;
            this.lblMsg.Location = new System.Drawing.Point(8, 8);
            this.lblMsg.Name = "lblMsg";
            this.lblMsg.Size = new System.Drawing.Size(352, 16);
            this.lblMsg.TabIndex = 6;
            this.lblMsg.Text = "Invalid User Name or Password";
            this.lblMsg.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.lblMsg.Visible = false;
            // Startup
            this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
            this.BackColor = System.Drawing.Color.WhiteSmoke;
            this.ClientSize = new System.Drawing.Size(464, 224);
            this.Controls.Add(this.lblMsg);
            this.Controls.Add(this.butCancel);
            this.Controls.Add(this.ButOK);
            this.Controls.Add(this.Label2);
            this.Controls.Add(this.txtPwd);
            this.Controls.Add(this.Label1);
            this.Controls.Add(this.txtUserName);
            this.ForeColor = System.Drawing.Color.Black;
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.Name = "Startup";
            this.Opacity = 0;
            this.ShowInTaskbar = false;
            this.Text = "SELRALIO Middleware";
            this.WindowState = System.Windows.Forms.FormWindowState.Minimized;
            this.ResumeLayout(false);

        }

        /// <summary>
        /// Control properties give synchronized setters over the private fields below.
        /// </summary>
        internal virtual System.Windows.Forms.Label lblMsg
        {
            get
            {
                return this._lblMsg;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                this._lblMsg = value;
            }
        }

        internal virtual System.Windows.Forms.Label Label2
        {
            get
            {
                return this._Label2;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                this._Label2 = value;
            }
        }

        internal virtual System.Windows.Forms.Button ButOK
        {
            get
            {
                return this._ButOK;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                // The setter moves the Click subscription from the old button to the new one, so
                // only the button now assigned raises ButOK_Click.
                if (this._ButOK != null)
                {
                    this._ButOK.Click -= new System.EventHandler(this.ButOK_Click);
                }
                this._ButOK = value;
                if (this._ButOK != null)
                {
                    this._ButOK.Click += new System.EventHandler(this.ButOK_Click);
                }
            }
        }

        internal virtual System.Windows.Forms.TextBox txtUserName
        {
            get
            {
                return this._txtUserName;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                this._txtUserName = value;
            }
        }

        internal virtual System.Windows.Forms.Button butCancel
        {
            get
            {
                return this._butCancel;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                this._butCancel = value;
            }
        }

        internal virtual System.Windows.Forms.Label Label1
        {
            get
            {
                return this._Label1;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                this._Label1 = value;
            }
        }

        internal virtual System.Windows.Forms.TextBox txtPwd
        {
            get
            {
                return this._txtPwd;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                this._txtPwd = value;
            }
        }

        /// <summary>
        /// Each attribute ties a backing field to the property that wraps it.
        /// </summary>
        [AccessedThroughProperty("lblMsg")]
        private System.Windows.Forms.Label _lblMsg;
        [AccessedThroughProperty("Label2")]
        private System.Windows.Forms.Label _Label2;
        [AccessedThroughProperty("ButOK")]
        private System.Windows.Forms.Button _ButOK;
        [AccessedThroughProperty("txtUserName")]
        private System.Windows.Forms.TextBox _txtUserName;
        [AccessedThroughProperty("butCancel")]
        private System.Windows.Forms.Button _butCancel;
        [AccessedThroughProperty("Label1")]
        private System.Windows.Forms.Label _Label1;
        [AccessedThroughProperty("txtPwd")]
        private System.Windows.Forms.TextBox _txtPwd;
        private System.ComponentModel.IContainer components;
        /// <summary>
        /// Created in the constructor; its icon, menu and visibility are set once Load runs
        /// InitializeSELRALIO.
        /// </summary>
        private System.Windows.Forms.NotifyIcon systray;
        private static System.Data.Odbc.OdbcConnection myODBCconnection;
        private bool bolAdmin;
        private System.Windows.Forms.ContextMenu mnu;
        private System.Windows.Forms.MenuItem mnuStart;
        private System.Windows.Forms.MenuItem mnuEnd;
        private System.Windows.Forms.MenuItem mnuExit;
        /// <summary>
        /// Null until the first start, then kept for the life of the form.
        /// </summary>
        private SELRALIO.Base selralio;
        /// <summary>
        /// True from a successful Initialize until Shutdown, and read by StopSELRALIO to decide
        /// whether Shutdown is due.
        /// </summary>
        private bool selralioRunning;
        public Startup()
        {
            // Subscribed before the form is shown, so the start and the menu setup run when
            // Application.Run first shows it.
            this.Load += Startup_Load;
            this.systray = new System.Windows.Forms.NotifyIcon();
            this.bolAdmin = false;
            // The menu and its items must exist before Load, since InitializeSELRALIO fills and
            // attaches them.
            this.mnu = new System.Windows.Forms.ContextMenu();
            this.mnuStart = new System.Windows.Forms.MenuItem();
            this.mnuEnd = new System.Windows.Forms.MenuItem();
            this.mnuExit = new System.Windows.Forms.MenuItem();
            InitializeComponent();
        }

        /// <summary>
        /// Windows Forms needs a single-threaded apartment on the UI thread.
        /// </summary>
        [System.STAThread()]
        public static void Main()
        {
            // Blocks in the message loop until ExitApp calls Application.Exit.
            System.Windows.Forms.Application.Run(new Startup());
        }

        [System.Diagnostics.DebuggerNonUserCode()]
        protected override void Dispose(bool disposing)
        {
            // components is never assigned in this form, so only the base class disposal does
            // work.
            if (disposing && this.components != null)
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }

    }
}
