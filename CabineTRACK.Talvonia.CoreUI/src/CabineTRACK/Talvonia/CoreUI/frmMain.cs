/*
 * Shows a grid of stations and a status strip for a core service and two database services, all
 * fed by a client connection object and a static callback handler. On load the form restores the
 * saved bounds, window state, on-top and tray options. AppRestart then resets the logger, marks
 * every status as stopped, creates the client, subscribes to its connection event and to the
 * handler's station and service events, and starts the client. Callbacks that arrive on another
 * thread are re-posted with BeginInvoke before they touch any control. When the connection comes
 * up, service statuses and the full station list are pulled and merged into the grid; when it
 * drops, the grid is cleared and the statuses reset. Closing the form saves window state and then
 * shuts the client down, and the Options dialog restarts the client.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using RenleTro.Logger;
using RenleTro.Threading;
using RenleTro.CabineTRACK.PRITAVIK.Comm;
using RenleTro.CabineTRACK.PRITAVIK.Comm.UI;
using RenleTro.Windows.Forms;
using System.Text.RegularExpressions;

namespace CabineTRACK.Talvonia.CoreUI {
    [global::Microsoft.VisualBasic.CompilerServices.DesignerGenerated()]
    public class frmMain : System.Windows.Forms.Form {
        /// <summary>
        /// Display names that UpdateStatusbarItem puts in front of " Running." or " Stopped." on
        /// the two database status labels.
        /// </summary>
        private const string CABINETRACK_DB = "CabineTRACK DB";
        private const string PRITAVIK_DB = "PRITAVIK ODBC";

        /// <summary>
        /// Backing value for MinimizeToSysTray, held here as well as in the manager so the property
        /// can be read and saved even when mMinToSysTray is null.
        /// </summary>
        private bool mMinToSysTrayEnabled = false;
        private MinToSysTrayMgr mMinToSysTray;
        private List<StationMaster> mStationMasters;
        /// <summary>
        /// Created anew by each AppRestart, and null until OnLoad first calls AppRestart.
        /// </summary>
        private CoreUIClientControl mCoreUIClient;

        public frmMain() {
            InitializeComponent();
        }

        //Form overrides dispose to clean up the component list.
        [System.Diagnostics.DebuggerNonUserCode()]
        protected override void Dispose(bool disposing) {
            // base.Dispose sits in finally so the form is still disposed even if disposing the
            // component container throws.
            try {
                if (disposing && components != null) {
                    components.Dispose();
                }
            }
            finally {
                base.Dispose(disposing);
            }
        }

        // NOTE: The following procedure is required by the Windows Form Designer
        // It can be modified using the Windows Form Designer.  
        // Do not modify it using the code editor.
        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent() {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmMain));
            this.MenuBar = new System.Windows.Forms.MenuStrip();
            this.mnuFile = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuFileLogin = new System.Windows.Forms.ToolStripMenuItem();
            this.ToolStripMenuItem1 = new System.Windows.Forms.ToolStripSeparator();
            this.mnuFileExit = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuTools = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuToolsEditStations = new System.Windows.Forms.ToolStripMenuItem();
            this.ToolStripMenuItem2 = new System.Windows.Forms.ToolStripSeparator();
            this.mnuToolsOptions = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuHelp = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuHelpContents = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuHelpIndex = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuHelpSearch = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuHelpSeparator1 = new System.Windows.Forms.ToolStripSeparator();
            this.mnuHelpAbout = new System.Windows.Forms.ToolStripMenuItem();
            this.StatusBar = new System.Windows.Forms.StatusStrip();
            this.tsslCoreServiceStatus = new System.Windows.Forms.ToolStripStatusLabel();
            this.tsslCabineTRACKDBStatus = new System.Windows.Forms.ToolStripStatusLabel();
            this.tsslCWSDBStatus = new System.Windows.Forms.ToolStripStatusLabel();
            this.ToolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.pnlStationStatus = new System.Windows.Forms.Panel();
            this.dgvStationStatus = new System.Windows.Forms.DataGridView();
            this.colName = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colDescription = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colIPAddress = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colIPStatus = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colState = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colStatus = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colReader = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.chkMinimizeToSysTray = new System.Windows.Forms.CheckBox();
            this.chkKeepWindowOnTop = new System.Windows.Forms.CheckBox();
            this.MenuBar.SuspendLayout();
            this.StatusBar.SuspendLayout();
            this.pnlStationStatus.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dgvStationStatus)).BeginInit();
            this.SuspendLayout();
            //
            //MenuBar
            //
            this.MenuBar.Items.AddRange(new System.Windows.Forms.ToolStripItem[] { this.mnuFile, this.mnuTools, this.mnuHelp });
            this.MenuBar.Location = new System.Drawing.Point(0, 0);
            this.MenuBar.Name = "MenuBar";
            this.MenuBar.Size = new System.Drawing.Size(730, 24);
            this.MenuBar.TabIndex = 3;
            this.MenuBar.Text = "Menu";
            //
            //mnuFile
            //
            this.mnuFile.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] { this.mnuFileLogin, this.ToolStripMenuItem1, this.mnuFileExit });
            this.mnuFile.Name = "mnuFile";
            this.mnuFile.Size = new System.Drawing.Size(37, 20);
            this.mnuFile.Text = "&File";
            //
            //mnuFileLogin
            //
            this.mnuFileLogin.Name = "mnuFileLogin";
            this.mnuFileLogin.Size = new System.Drawing.Size(104, 22);
            this.mnuFileLogin.Text = "&Login...";
            //
            //ToolStripMenuItem1
            //
            this.ToolStripMenuItem1.Name = "ToolStripMenuItem1";
            this.ToolStripMenuItem1.Size = new System.Drawing.Size(101, 6);
            //
            //mnuFileExit
            //
            this.mnuFileExit.Name = "mnuFileExit";
            this.mnuFileExit.Size = new System.Drawing.Size(104, 22);
            this.mnuFileExit.Text = "E&xit";
            this.mnuFileExit.Click += new System.EventHandler(this.mnuFileExit_Click);
            //
            //mnuTools
            //
            this.mnuTools.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] { this.mnuToolsEditStations, this.ToolStripMenuItem2, this.mnuToolsOptions });
            this.mnuTools.Name = "mnuTools";
            this.mnuTools.Size = new System.Drawing.Size(48, 20);
            this.mnuTools.Text = "&Tools";
            //
            //mnuToolsEditStations
            //
            this.mnuToolsEditStations.Name = "mnuToolsEditStations";
            this.mnuToolsEditStations.Size = new System.Drawing.Size(139, 22);
            this.mnuToolsEditStations.Text = "&Edit Stations...";
            this.mnuToolsEditStations.Click += new System.EventHandler(this.mnuToolsEditStations_Click);
            //
            //ToolStripMenuItem2
            //
            this.ToolStripMenuItem2.Name = "ToolStripMenuItem2";
            this.ToolStripMenuItem2.Size = new System.Drawing.Size(136, 6);
            //
            //mnuToolsOptions
            //
            this.mnuToolsOptions.Name = "mnuToolsOptions";
            this.mnuToolsOptions.Size = new System.Drawing.Size(139, 22);
            this.mnuToolsOptions.Text = "&Options...";
            this.mnuToolsOptions.Click += new System.EventHandler(this.mnuToolsOptions_Click);
            //
            //mnuHelp
            //
            this.mnuHelp.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] { this.mnuHelpContents, this.mnuHelpIndex, this.mnuHelpSearch, this.mnuHelpSeparator1, this.mnuHelpAbout });
            this.mnuHelp.Name = "mnuHelp";
            this.mnuHelp.Size = new System.Drawing.Size(44, 20);
            this.mnuHelp.Text = "&Help";
            //
            //mnuHelpContents
            //
            this.mnuHelpContents.Name = "mnuHelpContents";
            this.mnuHelpContents.Size = new System.Drawing.Size(122, 22);
            this.mnuHelpContents.Text = "&Contents";
            //
            //mnuHelpIndex
            //
            this.mnuHelpIndex.Name = "mnuHelpIndex";
            this.mnuHelpIndex.Size = new System.Drawing.Size(122, 22);
            this.mnuHelpIndex.Text = "&Index";
            //
            //mnuHelpSearch
            //
            this.mnuHelpSearch.Name = "mnuHelpSearch";
            this.mnuHelpSearch.Size = new System.Drawing.Size(122, 22);
            this.mnuHelpSearch.Text = "&Search";
            //
            //mnuHelpSeparator1
            //
            this.mnuHelpSeparator1.Name = "mnuHelpSeparator1";
            this.mnuHelpSeparator1.Size = new System.Drawing.Size(119, 6);
            //
            //mnuHelpAbout
            //
            this.mnuHelpAbout.Name = "mnuHelpAbout";
            this.mnuHelpAbout.Size = new System.Drawing.Size(122, 22);
            this.mnuHelpAbout.Text = "&About...";
            this.mnuHelpAbout.Click += new System.EventHandler(this.mnuHelpAbout_Click);
            //
            //StatusBar
            //
            this.StatusBar.Items.AddRange(new System.Windows.Forms.ToolStripItem[] { this.tsslCoreServiceStatus, this.tsslCabineTRACKDBStatus, this.tsslCWSDBStatus });
            this.StatusBar.Location = new System.Drawing.Point(0, 251);
            this.StatusBar.Name = "StatusBar";
            this.StatusBar.ShowItemToolTips = true;
            this.StatusBar.Size = new System.Drawing.Size(730, 31);
            this.StatusBar.TabIndex = 4;
            this.StatusBar.Text = "StatusBar";
            //
            //tsslCoreServiceStatus
            //
            this.tsslCoreServiceStatus.AutoSize = false;
            this.tsslCoreServiceStatus.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All;
            this.tsslCoreServiceStatus.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter;
            this.tsslCoreServiceStatus.Font = new System.Drawing.Font("Verdana", 9.75f, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.tsslCoreServiceStatus.Margin = new System.Windows.Forms.Padding(0, 6, 0, 2);
            this.tsslCoreServiceStatus.Name = "tsslCoreServiceStatus";
            this.tsslCoreServiceStatus.Size = new System.Drawing.Size(170, 23);
            //
            //tsslCabineTRACKDBStatus
            //
            this.tsslCabineTRACKDBStatus.AutoSize = false;
            this.tsslCabineTRACKDBStatus.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All;
            this.tsslCabineTRACKDBStatus.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter;
            this.tsslCabineTRACKDBStatus.Font = new System.Drawing.Font("Verdana", 9.75f, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.tsslCabineTRACKDBStatus.ForeColor = System.Drawing.SystemColors.ControlText;
            this.tsslCabineTRACKDBStatus.Margin = new System.Windows.Forms.Padding(0, 6, 0, 2);
            this.tsslCabineTRACKDBStatus.Name = "tsslCabineTRACKDBStatus";
            this.tsslCabineTRACKDBStatus.Size = new System.Drawing.Size(270, 23);
            //
            //tsslCWSDBStatus
            //
            this.tsslCWSDBStatus.AutoSize = false;
            this.tsslCWSDBStatus.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All;
            this.tsslCWSDBStatus.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter;
            this.tsslCWSDBStatus.Font = new System.Drawing.Font("Verdana", 9.75f, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.tsslCWSDBStatus.ForeColor = System.Drawing.SystemColors.ControlText;
            this.tsslCWSDBStatus.Margin = new System.Windows.Forms.Padding(0, 6, 0, 2);
            this.tsslCWSDBStatus.Name = "tsslCWSDBStatus";
            this.tsslCWSDBStatus.Size = new System.Drawing.Size(270, 23);
            //
            //pnlStationStatus
            //
            this.pnlStationStatus.Anchor = (System.Windows.Forms.AnchorStyles)(System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right);
            this.pnlStationStatus.Controls.Add(this.dgvStationStatus);
            this.pnlStationStatus.Controls.Add(this.chkMinimizeToSysTray);
            this.pnlStationStatus.Controls.Add(this.chkKeepWindowOnTop);
            this.pnlStationStatus.Location = new System.Drawing.Point(0, 30);
            this.pnlStationStatus.Name = "pnlStationStatus";
            this.pnlStationStatus.Size = new System.Drawing.Size(730, 221);
            this.pnlStationStatus.TabIndex = 5;
            //
            //dgvStationStatus
            //
            this.dgvStationStatus.AllowUserToAddRows = false;
            this.dgvStationStatus.AllowUserToDeleteRows = false;
            this.dgvStationStatus.Anchor = (System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles)(System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right);
            this.dgvStationStatus.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.DisplayedCellsExceptHeaders;
            this.dgvStationStatus.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgvStationStatus.Columns.AddRange(new DataGridViewColumn[] { this.colName, this.colDescription, this.colIPAddress, this.colIPStatus, this.colState, this.colStatus, this.colReader });
            this.dgvStationStatus.Location = new System.Drawing.Point(12, 12);
            this.dgvStationStatus.MultiSelect = false;
            this.dgvStationStatus.Name = "dgvStationStatus";
            this.dgvStationStatus.ReadOnly = true;
            this.dgvStationStatus.RowHeadersVisible = false;
            this.dgvStationStatus.Size = new System.Drawing.Size(706, 167);
            this.dgvStationStatus.TabIndex = 3;
            this.dgvStationStatus.CellContentClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.dgvStationStatus_CellContentClick);
            this.dgvStationStatus.CellContentDoubleClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.dgvStationStatus_CellContentDoubleClick);
            //
            //colName
            //
            this.colName.HeaderText = "Name";
            this.colName.Name = "colName";
            this.colName.ReadOnly = true;
            //
            //colDescription
            //
            this.colDescription.HeaderText = "Description";
            this.colDescription.Name = "colDescription";
            this.colDescription.ReadOnly = true;
            //
            //colIPAddress
            //
            this.colIPAddress.HeaderText = "IP Address";
            this.colIPAddress.Name = "colIPAddress";
            this.colIPAddress.ReadOnly = true;
            //
            //colIPStatus
            //
            this.colIPStatus.HeaderText = "IP Status";
            this.colIPStatus.Name = "colIPStatus";
            this.colIPStatus.ReadOnly = true;
            //
            //colState
            //
            this.colState.HeaderText = "State";
            this.colState.Name = "colState";
            this.colState.ReadOnly = true;
            //
            //colStatus
            //
            this.colStatus.HeaderText = "Status";
            this.colStatus.Name = "colStatus";
            this.colStatus.ReadOnly = true;
            //
            //colReader
            //
            this.colReader.HeaderText = "Reader";
            this.colReader.Name = "colReader";
            this.colReader.ReadOnly = true;
            //
            //chkMinimizeToSysTray
            //
            this.chkMinimizeToSysTray.Anchor = (System.Windows.Forms.AnchorStyles)(System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left);
            this.chkMinimizeToSysTray.AutoSize = true;
            this.chkMinimizeToSysTray.Location = new System.Drawing.Point(170, 194);
            this.chkMinimizeToSysTray.Name = "chkMinimizeToSysTray";
            this.chkMinimizeToSysTray.Size = new System.Drawing.Size(139, 17);
            this.chkMinimizeToSysTray.TabIndex = 2;
            this.chkMinimizeToSysTray.Text = "Minimize to System Tray";
            this.chkMinimizeToSysTray.UseVisualStyleBackColor = true;
            this.chkMinimizeToSysTray.CheckedChanged += new System.EventHandler(this.chkMinimizeToSysTray_CheckedChanged);
            //
            //chkKeepWindowOnTop
            //
            this.chkKeepWindowOnTop.Anchor = (System.Windows.Forms.AnchorStyles)(System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left);
            this.chkKeepWindowOnTop.AutoSize = true;
            this.chkKeepWindowOnTop.Location = new System.Drawing.Point(17, 194);
            this.chkKeepWindowOnTop.Name = "chkKeepWindowOnTop";
            this.chkKeepWindowOnTop.Size = new System.Drawing.Size(130, 17);
            this.chkKeepWindowOnTop.TabIndex = 1;
            this.chkKeepWindowOnTop.Text = "Keep Window on Top";
            this.chkKeepWindowOnTop.UseVisualStyleBackColor = true;
            this.chkKeepWindowOnTop.CheckedChanged += new System.EventHandler(this.chkKeepWindowOnTop_CheckedChanged);
            //
            //frmMain
            //
            this.AutoScaleDimensions = new System.Drawing.SizeF(6f, 13f);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(730, 282);
            this.Controls.Add(this.pnlStationStatus);
            this.Controls.Add(this.MenuBar);
            this.Controls.Add(this.StatusBar);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MinimumSize = new System.Drawing.Size(746, 320);
            this.Name = "frmMain";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "CabineTRACK Core - Talvonia";
            this.MenuBar.ResumeLayout(false);
            this.MenuBar.PerformLayout();
            this.StatusBar.ResumeLayout(false);
            this.StatusBar.PerformLayout();
            this.pnlStationStatus.ResumeLayout(false);
            this.pnlStationStatus.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dgvStationStatus)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        /// <summary>
        /// Owns ToolTip1, which is created with this container, and is disposed in Dispose.
        /// </summary>
        private System.ComponentModel.IContainer components;
        internal MenuStrip MenuBar;

        internal ToolStripMenuItem mnuFile;

        internal ToolStripMenuItem mnuFileExit;

        internal ToolStripMenuItem mnuTools;

        internal ToolStripMenuItem mnuToolsEditStations;

        internal ToolStripMenuItem mnuToolsOptions;

        internal ToolStripMenuItem mnuHelp;

        internal ToolStripMenuItem mnuHelpContents;

        internal ToolStripMenuItem mnuHelpIndex;

        internal ToolStripMenuItem mnuHelpSearch;

        internal ToolStripSeparator mnuHelpSeparator1;

        internal ToolStripMenuItem mnuHelpAbout;
        internal StatusStrip StatusBar;

        internal ToolStripStatusLabel tsslCabineTRACKDBStatus;
        internal ToolTip ToolTip1;
        internal Panel pnlStationStatus;

        internal CheckBox chkMinimizeToSysTray;

        internal CheckBox chkKeepWindowOnTop;

        internal ToolStripStatusLabel tsslCoreServiceStatus;
        internal DataGridView dgvStationStatus;

        internal ToolStripStatusLabel tsslCWSDBStatus;

        internal ToolStripMenuItem mnuFileLogin;

        internal ToolStripSeparator ToolStripMenuItem1;

        internal ToolStripSeparator ToolStripMenuItem2;

        internal DataGridViewTextBoxColumn colName;

        internal DataGridViewTextBoxColumn colDescription;

        internal DataGridViewTextBoxColumn colIPAddress;

        internal DataGridViewTextBoxColumn colIPStatus;

        internal DataGridViewTextBoxColumn colState;

        internal DataGridViewTextBoxColumn colStatus;

        internal DataGridViewTextBoxColumn colReader;

        /// <summary>
        /// Order matters here: the tray manager must exist before RestoreWindowState so that
        /// setting MinimizeToSysTray reaches it, and AppRestart comes last so client events land in
        /// an already cleared grid.
        /// </summary>
        protected override void OnLoad(EventArgs e) {
            base.OnLoad(e);

            dgvStationStatus.Rows.Clear();

            //Set Up Minimize to System Tray Manager
            mMinToSysTray = new MinToSysTrayMgr(this, true);


            //Restore Previous Window State
            RestoreWindowState();

            //Present information that is driven by the current window state and settings.
            chkKeepWindowOnTop.Checked = this.TopMost;
            // Assigning Checked raises CheckedChanged only when the value changes, and the
            // handler's write-back through MinimizeToSysTray is skipped when it already matches
            // mMinToSysTrayEnabled.
            chkMinimizeToSysTray.Checked = (mMinToSysTray != null ? mMinToSysTray.Enabled : false);

            this.Refresh();

            //Start/Restart Application
            AppRestart();
        }

        protected override void OnFormClosing(FormClosingEventArgs e) {
            base.OnFormClosing(e);
        }

        /// <summary>
        /// Window state is written before AppShutdown, which waits on the client's threads.
        /// </summary>
        protected override void OnFormClosed(FormClosedEventArgs e) {
            base.OnFormClosed(e);

            //Save Window State
            SaveWindowState();

            //Shutdown CoreUIClient
            AppShutdown();
        }

        #region " Properties "
        /// <summary>
        /// The setter and chkKeepWindowOnTop_CheckedChanged call each other, and the inequality
        /// guard ends that loop after one round.
        /// </summary>
        protected bool KeepWindowOnTop {
            get { return TopMost; }
            set {
                if (value != TopMost) {
                    TopMost = value;
                    // This raises CheckedChanged, which sets this property again; TopMost already
                    // equals that value, so the guard returns at once.
                    chkKeepWindowOnTop.Checked = this.TopMost;
                }
            }
        }

        /// <summary>
        /// Pushes the value into the tray manager when one exists, then syncs the checkbox, which
        /// comes back through the same guard.
        /// </summary>
        protected bool MinimizeToSysTray {
            get { return mMinToSysTrayEnabled; }
            set {
                if (value != mMinToSysTrayEnabled) {
                    mMinToSysTrayEnabled = value;
                    if (mMinToSysTray != null) {
                        mMinToSysTray.Enabled = mMinToSysTrayEnabled;
                    }
                    chkMinimizeToSysTray.Checked = MinimizeToSysTray;
                }
            }
        }
        #endregion

        #region Menu File Handlers

        /// <summary>
        /// Close leads to OnFormClosed, which saves window state and shuts the client down.
        /// </summary>
        private void mnuFileExit_Click(object sender, System.EventArgs e) {
            this.Close();
        }

        #endregion
        #region Menu Tools Handlers

        /// <summary>
        /// Both checks run after the modal dialog closes. The menu item is disabled while the
        /// client reports no connection, so mCoreUIClient is expected to be connected here.
        /// </summary>
        private void mnuToolsEditStations_Click(object sender, System.EventArgs e) {
            using (var frmEditStn = new frmEditStations()) {
                frmEditStn.ShowDialog();

                if (frmEditStn.StnViewOrderChanged) {
                    //Update Station View Order
                    UpdateStationViewOrder();
                }

                // The core is asked to reload its station list first, so GetAllStations returns
                // the updated configuration.
                if (frmEditStn.StnConfigChanged) {
                    //Update Station Configuration and UI
                    mCoreUIClient.UpdateStationList();

                    //Sync Internal List and UI Stations with Core
                    var stnList = mCoreUIClient.GetAllStations();
                    if (stnList != null) {
                        foreach (var s in stnList) {
                            // This updates existing rows or appends new ones. Rows for stations
                            // missing from stnList stay as they are and go away only through a
                            // Removed station event.
                            StationMasterChanged(s);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// The client is torn down and rebuilt after every close of the dialog, whatever was
        /// changed, and AppRestart reads App.Configuration again, CoreEndpointName included.
        /// </summary>
        private void mnuToolsOptions_Click(object sender, System.EventArgs e) {
            using (var frmOpt = new frmOptions()) {
                frmOpt.ShowDialog();

                //Stop the running client, then Start/Restart Application
                AppShutdown();
                // AppShutdown has just removed the static event subscriptions, so re-adding them
                // here doesn't attach the handlers twice.
                AppRestart();
            }
        }


        #endregion
        #region Menu Help Handlers

        private void mnuHelpAbout_Click(object sender, System.EventArgs e) {
            AboutBox.Show();
        }
        #endregion
        #region Check Control Handlers

        /// <summary>
        /// Forwards to the property, whose guard stops the echo when the property itself set
        /// Checked.
        /// </summary>
        private void chkKeepWindowOnTop_CheckedChanged(object sender, System.EventArgs e) {
            KeepWindowOnTop = chkKeepWindowOnTop.Checked;
        }


        /// <summary>
        /// Same round trip as the on-top checkbox, through MinimizeToSysTray.
        /// </summary>
        private void chkMinimizeToSysTray_CheckedChanged(object sender, System.EventArgs e) {
            MinimizeToSysTray = chkMinimizeToSysTray.Checked;
        }

        #endregion
        #region CoreUIClient Returned Events

        /// <summary>
        /// Handles station callbacks, which may come from a background thread. The call is
        /// re-posted to the UI thread, and then the event type picks the grid update; types not
        /// listed are ignored.
        /// </summary>
        private void stationEvent(StationEventType evtType, StationInfo StnInfo) {
            try {
                //Check for Cross References (Events Originating from a Background Thread and need to be thread safe back to this thread.)
                if (this.InvokeRequired) {
                    // BeginInvoke queues the same call with the same arguments and returns without
                    // waiting, so the calling thread never blocks on the UI.
                    this.BeginInvoke(new StationChangedDelegate(stationEvent), new object[] { evtType, StnInfo });
                    return;
                }

                switch (evtType) {
                    case StationEventType.Added:
                        StationAdded(StnInfo);
                        break;
                    case StationEventType.IsOnLineChanged:
                        StationIsOnLineChanged(StnInfo);
                        break;
                    case StationEventType.MasterChanged:
                        StationMasterChanged(StnInfo);
                        break;
                    case StationEventType.Removed:
                        StationRemoved(StnInfo);
                        break;
                    case StationEventType.StatusChanged:
                        StationStatusChanged(StnInfo);
                        break;
                }
            }
            catch (Exception ex) {
                // Errors are logged, not rethrown, so one bad event can't break the callback
                // thread's loop.
                AppLogger.LogMsg(LogLevel.Error, "Error handling a station event: {0}", ex);
            }
        }

        /// <summary>
        /// Only the two database service names are mapped to labels; statuses for any other
        /// ServiceName are dropped.
        /// </summary>
        private void serviceStateStateChanged(ServiceStatus svcStatus) {
            try {
                //Check for Cross References (Events Originating from a Background Thread and need to be thread safe back to this thread.)
                if (this.InvokeRequired) {
                    this.BeginInvoke(new ServiceStateChangedDelegate(serviceStateStateChanged), new object[] { svcStatus });
                    return;
                }

                switch (svcStatus.ServiceName) {
                    case CoreUICallbackHandler.SVC_CABINETRACK_DB:
                        UpdateStatusbarItem(tsslCabineTRACKDBStatus, CABINETRACK_DB, svcStatus.State);
                        break;
                    case CoreUICallbackHandler.SVC_PRITAVIK_DB:
                        UpdateStatusbarItem(tsslCWSDBStatus, PRITAVIK_DB, svcStatus.State);
                        break;
                }
            }
            catch (Exception) {
            }
        }

        #endregion

        #region CoreUIClient Methods
        /// <summary>
        /// Clearing the logger first keeps a restart from stacking a second FileLogger.
        /// </summary>
        private void AppRestart() {
            //Start Application Logger
            AppLogger.Clear();
            AppLogger.Add(new FileLogger(LogLevel.Debug));
            AppLogger.LogMsgUncond(LogLevel.Info, "{0} Version {1} BuildType {2} Starting...", My.MyProject.Application.Info.Title, My.MyProject.Application.Info.Version, (ControlApp.IsDebugBuild() == true ? "Debug" : "Release"));

            //Disable Services Status
            UpdateStatusbarItem(tsslCoreServiceStatus, "Core Service", false);
            // Unknown takes the non-Running branch of UpdateStatusbarItem, so both labels read
            // "... Stopped." in red until a real status arrives.
            UpdateStatusbarItem(tsslCabineTRACKDBStatus, CABINETRACK_DB, ServiceStatus.ServiceState.Unknown);
            UpdateStatusbarItem(tsslCWSDBStatus, PRITAVIK_DB, ServiceStatus.ServiceState.Unknown);

            //Create CoreClient CallBack
            mCoreUIClient = new CoreUIClientControl(App.Configuration.CoreEndpointName);
            mCoreUIClient.ConnectionStatusChanged += coreClientConnectionStatusChanged;
            // The handlers are attached before Start so callbacks raised as soon as the client
            // runs are not missed.
            CoreUICallbackHandler.StationEvent += stationEvent;
            CoreUICallbackHandler.ServiceStateStateChanged += serviceStateStateChanged;

            //Start Client
            mCoreUIClient.Start();
        }

        /// <summary>
        /// Unsubscribes only when a client exists, then passes the client to
        /// ThreadManager.ShutdownThreads with a value of 3000 and logs the shutdown line.
        /// </summary>
        private void AppShutdown() {
            if (mCoreUIClient != null) {
                mCoreUIClient.ConnectionStatusChanged -= coreClientConnectionStatusChanged;
                CoreUICallbackHandler.StationEvent -= stationEvent;
                CoreUICallbackHandler.ServiceStateStateChanged -= serviceStateStateChanged;
            }

            //Terminate Tasks
            ThreadManager.ShutdownThreads(3000, new ThreadManager[] { mCoreUIClient });

            AppLogger.LogMsgUncond(LogLevel.Info, "{0}  Shutting Down...", My.MyProject.Application.Info.Title);
        }

        /// <summary>
        /// CreateCells builds the cells from the grid's columns, so cell indexes 0 to 6 match Name
        /// through Reader.
        /// </summary>
        private void StationAdded(StationInfo stnInfo) {
            var row = new DataGridViewRow();
            row.CreateCells(dgvStationStatus);

            this.SuspendLayout();
            updateStationInfo(row, stnInfo);
            dgvStationStatus.Rows.Add(row);

            // The new row was appended at the end, so the configured order is applied again to
            // move it into place.
            UpdateStationViewOrder();

            this.ResumeLayout();
        }

        /// <summary>
        /// Updates the row if one matches, otherwise adds it, so repeated MasterChanged events
        /// never create duplicate rows.
        /// </summary>
        private void StationMasterChanged(StationInfo stnInfo) {
            var row = GetStationRow(stnInfo.UniqueID);
            if (row != null) {
                updateStationInfo(row, stnInfo);
            }
            else {
                StationAdded(stnInfo);
            }
        }

        /// <summary>
        /// An unmatched station is ignored.
        /// </summary>
        private void StationRemoved(StationInfo stnInfo) {
            var row = GetStationRow(stnInfo.UniqueID);
            if (row != null) {
                dgvStationStatus.Rows.Remove(row);
            }
        }

        /// <summary>
        /// The IP Status column always changes; columns 4 to 6 show live values only when the
        /// station is online and are greyed and blanked otherwise.
        /// </summary>
        private void StationIsOnLineChanged(StationInfo stnInfo) {
            var row = GetStationRow(stnInfo.UniqueID);
            if (row != null) {
                updateStationIPStatus(row, stnInfo);
                if (stnInfo.IsOnLine) {
                    updateStationStatus(row, stnInfo.StnStatus);
                }
                else {
                    updateStationDefaults(row);
                }
            }
        }

        /// <summary>
        /// Unlike MasterChanged, a status change for a station with no row is dropped rather than
        /// added.
        /// </summary>
        private void StationStatusChanged(StationInfo stnInfo) {
            var row = GetStationRow(stnInfo.UniqueID);
            if (row != null) {
                updateStationMaster(row, stnInfo.StnMaster);
                updateStationStatus(row, stnInfo.StnStatus);
            }
        }

        /// <summary>
        /// Full row refresh used by StationAdded and StationMasterChanged: master fields, IP
        /// status, then live status or grey defaults.
        /// </summary>
        private void updateStationInfo(DataGridViewRow row, StationInfo stnInfo) {
            updateStationMaster(row, stnInfo.StnMaster);
            updateStationIPStatus(row, stnInfo);

            if (stnInfo.IsOnLine) {
                updateStationStatus(row, stnInfo.StnStatus);
            }
            else {
                updateStationDefaults(row);
            }
        }

        /// <summary>
        /// A null master leaves the row untouched, including its Tag and the Name, Description and
        /// IP cells.
        /// </summary>
        private void updateStationMaster(DataGridViewRow row, StationMaster stnMaster) {
            if (stnMaster is null)
                return;

            this.SuspendLayout();

            row.Tag = stnMaster.Name;

            //Name
            row.Cells[0].Value = stnMaster.Name;
            // A station with an alias is shown white on black, with the alias in the tooltip;
            // otherwise the colours are reset and the tooltip cleared.
            if (!string.IsNullOrEmpty(stnMaster.StationAlias)) {
                row.Cells[0].Style.BackColor = Color.Black;
                row.Cells[0].Style.ForeColor = Color.White;
                row.Cells[0].ToolTipText = "Alias: " + stnMaster.StationAlias;
            }
            else {
                row.Cells[0].Style.BackColor = Color.White;
                row.Cells[0].Style.ForeColor = Color.Black;
                row.Cells[0].ToolTipText = null;
            }
            //Description
            row.Cells[1].Value = stnMaster.Description;
            //IP
            row.Cells[2].Value = stnMaster.IPAddress;

            this.ResumeLayout();
        }

        /// <summary>
        /// Writes only column 3, IP Status: green "On-Line" or red "Off-Line".
        /// </summary>
        private void updateStationIPStatus(DataGridViewRow row, StationInfo stnInfo) {
            this.SuspendLayout();

            if (stnInfo.IsOnLine) {
                applyCellStyle(row.Cells[3], "On-Line", Color.Black, Color.LimeGreen);
            }
            else {
                applyCellStyle(row.Cells[3], "Off-Line", Color.White, Color.Red);
            }

            this.ResumeLayout();
        }

        private void updateStationStatus(DataGridViewRow row, RenleTro.CabineTRACK.PRITAVIK.Comm.StationStatus stnStatus) {
            this.SuspendLayout();

            // A null status is replaced by a default-constructed one so the three flag reads below
            // don't fail.
            if (stnStatus is null) {
                stnStatus = new RenleTro.CabineTRACK.PRITAVIK.Comm.StationStatus();
            }

            // Column 4 is State, 5 is Status and 6 is Reader; each flag picks green for true and
            // red for false.
            if (stnStatus.IsEnabled) {
                applyCellStyle(row.Cells[4], StationSvcStatus.Enabled, Color.Black, Color.LimeGreen);
            }
            else {
                applyCellStyle(row.Cells[4], StationSvcStatus.Disabled, Color.White, Color.Red);
            }

            if (stnStatus.IsRunning) {
                applyCellStyle(row.Cells[5], "Running", Color.Black, Color.LimeGreen);
            }
            else {
                applyCellStyle(row.Cells[5], "Stopped", Color.White, Color.Red);
            }

            if (stnStatus.ReaderIsOnLine) {
                applyCellStyle(row.Cells[6], "On-Line", Color.Black, Color.LimeGreen);
            }
            else {
                applyCellStyle(row.Cells[6], "Off-Line", Color.White, Color.Red);
            }

            this.ResumeLayout();
        }

        /// <summary>
        /// Clears the values of columns 4 to 6 and greys them; Name, Description, IP and IP Status
        /// are untouched.
        /// </summary>
        private void updateStationDefaults(DataGridViewRow row) {
            this.SuspendLayout();

            applyCellStyle(row.Cells[4], null, Color.Black, Color.LightGray);
            applyCellStyle(row.Cells[5], null, Color.Black, Color.LightGray);
            applyCellStyle(row.Cells[6], null, Color.Black, Color.LightGray);

            this.ResumeLayout();
        }

        /// <summary>
        /// Moves configured stations to the top in list order. For "B,,A" the split gives
        /// ["B","A"]: B goes to index 0 and ndx becomes 1, then A goes to index 1. Names with no
        /// row are skipped without advancing ndx, and unlisted rows keep their relative order
        /// below.
        /// </summary>
        private void UpdateStationViewOrder() {
            this.SuspendLayout();

            //Set Station Order from Configuration
            var stnOrder = new List<string>(App.Configuration.StationViewOrder.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries));
            int ndx = 0;
            for (int i = 0, loopTo = stnOrder.Count - 1; i <= loopTo; i++) {
                string stnName = stnOrder[i];
                var row = GetStationRowFromName(stnName);
                if (row != null) {
                    dgvStationStatus.Rows.Remove(row);
                    dgvStationStatus.Rows.Insert(ndx, row);
                    ndx += 1;
                }
            }

            // Column widths are refitted after every reorder, which also covers text from newly
            // added rows.
            dgvStationStatus.AutoResizeColumns();

            this.ResumeLayout();
        }

        /// <summary>
        /// Compares trimmed Name cells with the trimmed name and returns the first matching index,
        /// or -1. A null cell value becomes an empty string through Convert.ToString.
        /// </summary>
        private int getStationRow(string stnName) {
            int ndx = -1;
            for (int i = 0, loopTo = dgvStationStatus.Rows.Count - 1; i <= loopTo; i++) {
                if (Convert.ToString(dgvStationStatus.Rows[i].Cells[0].Value).Trim() == stnName.Trim()) {
                    ndx = i;
                    break;
                }
            }

            return ndx;
        }

        /// <summary>
        /// Returns the first row whose IP Address cell text equals the argument exactly, or null.
        /// Callers pass stnInfo.UniqueID, so a row is found only when that value matches the column
        /// 2 text.
        /// </summary>
        private DataGridViewRow GetStationRow(string stnIP) {
            foreach (DataGridViewRow row in dgvStationStatus.Rows) {
                if (Convert.ToString(row.Cells[2].Value) == stnIP) {
                    return row;
                }
            }

            return null;
        }

        /// <summary>
        /// The match is exact and untrimmed, so a configured order of "A, B" yields " B", which
        /// matches no row named "B".
        /// </summary>
        private DataGridViewRow GetStationRowFromName(string stnName) {
            foreach (DataGridViewRow row in dgvStationStatus.Rows) {
                if (Convert.ToString(row.Cells[0].Value) == stnName) {
                    return row;
                }
            }

            return null;
        }

        /// <summary>
        /// Any state other than Running, Unknown included, shows as stopped. AutoToolTip is turned
        /// off in that case so the explanatory ToolTipText is shown instead of the label text.
        /// </summary>
        private void UpdateStatusbarItem(ToolStripStatusLabel tss, string svcName, ServiceStatus.ServiceState state) {
            this.SuspendLayout();

            if (state == ServiceStatus.ServiceState.Running) {
                tss.Text = svcName + " Running.";
                tss.ForeColor = Color.Black;
                tss.BackColor = Color.LimeGreen;
                tss.ToolTipText = null;
                tss.AutoToolTip = true;
            }
            else {
                tss.Text = svcName + " Stopped.";
                tss.ForeColor = Color.White;
                tss.BackColor = Color.Red;
                tss.ToolTipText = "You can not make changes to Stations until the " + svcName + " Service is fully Utilized.";
                tss.AutoToolTip = false;
            }

            this.ResumeLayout();

            // Refresh repaints at once, since this can run several times in a row before the
            // message loop gets control back.
            this.Refresh();
        }

        /// <summary>
        /// Same display as the state overload, but this one leaves ToolTipText unchanged in the
        /// stopped branch.
        /// </summary>
        private void UpdateStatusbarItem(ToolStripStatusLabel tss, string svcName, bool isRunning) {
            this.SuspendLayout();

            if (isRunning) {
                tss.Text = svcName + " Running.";
                tss.ForeColor = Color.Black;
                tss.BackColor = Color.LimeGreen;
                tss.ToolTipText = null;
                tss.AutoToolTip = true;
            }
            else {
                tss.Text = svcName + " Stopped.";
                tss.ForeColor = Color.White;
                tss.BackColor = Color.Red;
                tss.AutoToolTip = false;
            }

            this.ResumeLayout();

            this.Refresh();
        }

        protected void SaveWindowState() {
            // When the form is minimized or maximized, Bounds reflects that state, so
            // RestoreBounds is saved to keep the normal-size rectangle.
            if (this.WindowState == FormWindowState.Normal) {
                App.Configuration.Bounds = this.Bounds;
            }
            else {
                App.Configuration.Bounds = this.RestoreBounds;
            }

            App.Configuration.WindowState = this.WindowState;
            App.Configuration.KeepWindowOnTop = this.KeepWindowOnTop;
            App.Configuration.MinimizeToSysTray = MinimizeToSysTray;
            App.Configuration.Write();
        }

        protected void RestoreWindowState() {
            // An empty saved rectangle keeps the designer's centred default. Bounds are applied
            // before WindowState, so a maximized window still restores to the saved normal size.
            if (!App.Configuration.Bounds.IsEmpty) {
                this.Bounds = App.Configuration.Bounds;
            }
            this.WindowState = App.Configuration.WindowState;
            this.KeepWindowOnTop = App.Configuration.KeepWindowOnTop;
            this.MinimizeToSysTray = App.Configuration.MinimizeToSysTray;
        }

        /// <summary>
        /// A null strValue clears the cell's text but still applies the colours.
        /// </summary>
        private static void applyCellStyle(DataGridViewCell dgvCell, string strValue, Color fgColor, Color bgColor) {
            dgvCell.Value = strValue;
            applyCellStyle(dgvCell, fgColor, bgColor);
        }

        private static void applyCellStyle(DataGridViewCell dgvCell, Color fgColor, Color bgColor) {
            dgvCell.Style.ForeColor = fgColor;
            dgvCell.Style.BackColor = bgColor;
        }

        #endregion

        #region Event Handlers

        private void PictureBox2_Click(object sender, System.EventArgs e) {
        }

        /// <summary>
        /// On connect, Edit Stations is enabled and the statuses and stations are pulled in one
        /// pass. On disconnect, the grid is emptied and all three labels are reset.
        /// </summary>
        private void coreClientConnectionStatusChanged(object sender, bool isConnected) {
            //Check for Cross References (Events Originating from a Background Thread and need to be thread safe back to this thread.)
            if (this.InvokeRequired) {
                this.BeginInvoke(new CoreUIClientControl.ConnectionStatusChangedDelegate(coreClientConnectionStatusChanged), new object[] { sender, isConnected });
                return;
            }

            //Update Core Service Status
            UpdateStatusbarItem(tsslCoreServiceStatus, "Core Service", isConnected);
            if (isConnected) {
                mnuToolsEditStations.Enabled = true;

                //Update Other Core Service Statuses...
                var svcStatuses = mCoreUIClient.GetServiceStatuses();
                if (svcStatuses != null) {
                    foreach (var s in svcStatuses) {
                        // By now this runs on the UI thread, so serviceStateStateChanged handles
                        // each status at once instead of re-posting it.
                        serviceStateStateChanged(s);
                    }
                }

                //Update Station Views
                var stnsList = mCoreUIClient.GetAllStations();
                if (stnsList != null) {
                    foreach (var s in stnsList) {
                        StationMasterChanged(s);
                    }
                }
            }
            else {
                mnuToolsEditStations.Enabled = false;
                // Rows are dropped so the next connect rebuilds them from GetAllStations instead
                // of showing stale data.
                dgvStationStatus.Rows.Clear();

                //Disable Services Status
                UpdateStatusbarItem(tsslCoreServiceStatus, "Core Service", false);
                UpdateStatusbarItem(tsslCabineTRACKDBStatus, CABINETRACK_DB, ServiceStatus.ServiceState.Unknown);
                UpdateStatusbarItem(tsslCWSDBStatus, PRITAVIK_DB, ServiceStatus.ServiceState.Unknown);
            }
        }

        private void dgvStationStatus_CellContentClick(object sender, DataGridViewCellEventArgs e) {
        }

        private void dgvStationStatus_CellContentDoubleClick(object sender, DataGridViewCellEventArgs e) {
            // Only column 2, IP Address, reacts. The double-clicked cell is the current cell, and
            // its text plus "/" is passed as the argument to the process named iexplore.
            if (e.ColumnIndex == 2) {
                //Display a browser page to the IP Address
                string ipStr = dgvStationStatus.CurrentCell.Value.ToString();
                Regex.IsMatch(ipStr, @" 
    ^(?:(?<Byte>1?\d?\d|2(?:[0-4]\d|5[0-5]))\.){3}
    (?<Byte>1?\d?\d|2(?:[0-4]\d|5[0-5]))$");

                System.Diagnostics.Process.Start(@"iexplore", ipStr + @"/");
            }
        }

        #endregion

    }
}
