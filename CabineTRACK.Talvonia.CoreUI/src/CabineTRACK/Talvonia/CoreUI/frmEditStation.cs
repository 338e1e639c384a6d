/*
 * Provides a dialog for adding or editing one station profile. The constructor takes the station
 * to edit, or null for a new one, plus the list of existing stations. OnLoad sets the title, and
 * InitializeValidators fills the fields and wires FormValidator instances whose ControlValidated
 * events toggle the OK button. Clicking OK needs both validators to pass and IsStationUnique to
 * find no name or IP clash. SaveStation then builds a new StationMaster from the fields, exposes
 * it through StnMaster and sets DialogResult to OK.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using Microsoft.VisualBasic.CompilerServices;
using RenleTro.CabineTRACK.PRITAVIK.Comm.UI;
using RenleTro.Logger;
using RenleTro.Windows.Forms;

namespace CabineTRACK.Talvonia.CoreUI
{
    [DesignerGenerated]
    public class frmEditStation : Form
    {
        private IContainer components;
        private Button _btnOK;
        private Button _btnCancel;
        private CheckBox _cbEnableStationAlias;

        [DebuggerNonUserCode]
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Assigns through the btnOK, btnCancel and cbEnableStationAlias properties, whose setters
        /// attach their click and checked handlers, so those handlers are live from construction
        /// on. The form title is filled in later, in OnLoad.
        /// </summary>
        [DebuggerStepThrough]
        private void InitializeComponent()
        {
            ComponentResourceManager resources = new ComponentResourceManager(typeof(frmEditStation));
            lblName = new Label();
            txtName = new TextBox();
            lblIPAddress = new Label();
            txtIPAddress = new TextBox();
            btnOK = new Button();
            btnCancel = new Button();
            lblSeparator = new Label();
            rtxActivationKey = new RichTextBox();
            rtxLicenseKey = new RichTextBox();
            Label1 = new Label();
            lblDescription = new Label();
            Label2 = new Label();
            txtDescription = new TextBox();
            pnlAliasName = new Panel();
            txtStationAliasName = new TextBox();
            Label3 = new Label();
            cbEnableStationAlias = new CheckBox();
            Label6 = new Label();
            txtStationId = new TextBox();
            pnlAliasName.SuspendLayout();
            SuspendLayout();
            lblName.AutoSize = true;
            lblName.Location = new Point(57, 15);
            lblName.Name = "lblName";
            lblName.Size = new Size(38, 13);
            lblName.TabIndex = 0;
            lblName.Text = "";
            txtName.Location = new Point(101, 12);
            txtName.MaxLength = 20;
            txtName.Name = "txtName";
            txtName.Size = new Size(100, 20);
            txtName.TabIndex = 1;
            lblIPAddress.AutoSize = true;
            lblIPAddress.Location = new Point(34, 67);
            lblIPAddress.Name = "lblIPAddress";
            lblIPAddress.Size = new Size(61, 13);
            lblIPAddress.TabIndex = 4;
            lblIPAddress.Text = "";
            txtIPAddress.Location = new Point(101, 64);
            txtIPAddress.MaxLength = 18;
            txtIPAddress.Name = "txtIPAddress";
            txtIPAddress.Size = new Size(100, 20);
            txtIPAddress.TabIndex = 5;
            btnOK.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            btnOK.Location = new Point(502, 369);
            btnOK.Name = "btnOK";
            btnOK.Size = new Size(75, 23);
            btnOK.TabIndex = 7;
            btnOK.Text = "";
            btnOK.UseVisualStyleBackColor = true;
            btnCancel.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            btnCancel.DialogResult = DialogResult.Cancel;
            btnCancel.Location = new Point(583, 369);
            btnCancel.Name = "btnCancel";
            btnCancel.Size = new Size(75, 23);
            btnCancel.TabIndex = 8;
            btnCancel.Text = "";
            btnCancel.UseVisualStyleBackColor = true;
            lblSeparator.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            lblSeparator.BorderStyle = BorderStyle.Fixed3D;
            lblSeparator.Location = new Point(14, 354);
            lblSeparator.Name = "lblSeparator";
            lblSeparator.Size = new Size(642, 2);
            lblSeparator.TabIndex = 6;
            rtxActivationKey.Anchor = AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            rtxActivationKey.Location = new Point(101, 182);
            rtxActivationKey.MaxLength = 100;
            rtxActivationKey.Name = "rtxActivationKey";
            rtxActivationKey.Size = new Size(552, 48);
            rtxActivationKey.TabIndex = 14;
            rtxActivationKey.Text = "";
            rtxLicenseKey.Anchor = AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            rtxLicenseKey.Location = new Point(101, 236);
            rtxLicenseKey.MaxLength = 1250;
            rtxLicenseKey.Name = "rtxLicenseKey";
            rtxLicenseKey.Size = new Size(552, 96);
            rtxLicenseKey.TabIndex = 13;
            rtxLicenseKey.Text = "";
            Label1.Anchor = AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            Label1.AutoSize = true;
            Label1.Location = new Point(17, 185);
            Label1.Name = "Label1";
            Label1.Size = new Size(78, 13);
            Label1.TabIndex = 11;
            Label1.Text = "";
            lblDescription.Anchor = AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            lblDescription.AutoSize = true;
            lblDescription.Location = new Point(27, 239);
            lblDescription.Name = "lblDescription";
            lblDescription.Size = new Size(68, 13);
            lblDescription.TabIndex = 12;
            lblDescription.Text = "";
            Label2.AutoSize = true;
            Label2.Font = new Font(FontFamily.GenericSansSerif, 9f, FontStyle.Regular, GraphicsUnit.Point, (byte)0);
            Label2.Location = new Point(23, 38);
            Label2.Name = "Label2";
            Label2.Size = new Size(72, 15);
            Label2.TabIndex = 15;
            Label2.Text = "";
            txtDescription.Location = new Point(101, 38);
            txtDescription.MaxLength = 18;
            txtDescription.Name = "txtDescription";
            txtDescription.Size = new Size(283, 20);
            txtDescription.TabIndex = 16;
            pnlAliasName.Anchor = AnchorStyles.Bottom | AnchorStyles.Left;
            pnlAliasName.Controls.Add(txtStationAliasName);
            pnlAliasName.Controls.Add(Label3);
            pnlAliasName.Location = new Point(43, 147);
            pnlAliasName.Name = "pnlAliasName";
            pnlAliasName.Size = new Size(169, 29);
            pnlAliasName.TabIndex = 18;
            txtStationAliasName.Location = new Point(52, 5);
            txtStationAliasName.MaxLength = 20;
            txtStationAliasName.Name = "txtStationAliasName";
            txtStationAliasName.Size = new Size(100, 20);
            txtStationAliasName.TabIndex = 10;
            Label3.AutoSize = true;
            Label3.Location = new Point(14, 8);
            Label3.Name = "Label3";
            Label3.Size = new Size(32, 13);
            Label3.TabIndex = 9;
            Label3.Text = "";
            cbEnableStationAlias.Anchor = AnchorStyles.Bottom | AnchorStyles.Left;
            cbEnableStationAlias.AutoSize = true;
            cbEnableStationAlias.Location = new Point(92, 126);
            cbEnableStationAlias.Name = "cbEnableStationAlias";
            cbEnableStationAlias.Size = new Size(120, 17);
            cbEnableStationAlias.TabIndex = 17;
            cbEnableStationAlias.Text = "";
            cbEnableStationAlias.UseVisualStyleBackColor = true;
            Label6.AutoSize = true;
            Label6.Location = new Point(40, 93);
            Label6.Name = "Label6";
            Label6.Size = new Size(55, 13);
            Label6.TabIndex = 20;
            Label6.Text = "";
            txtStationId.Location = new Point(101, 90);
            txtStationId.MaxLength = 2;
            txtStationId.Name = "txtStationId";
            txtStationId.Size = new Size(53, 20);
            txtStationId.TabIndex = 19;
            AcceptButton = btnOK;
            AutoScaleDimensions = new SizeF(6f, 13f);
            AutoScaleMode = AutoScaleMode.Font;
            CancelButton = btnCancel;
            ClientSize = new Size(670, 404);
            ControlBox = false;
            Controls.Add(Label6);
            Controls.Add(txtStationId);
            Controls.Add(pnlAliasName);
            Controls.Add(cbEnableStationAlias);
            Controls.Add(txtDescription);
            Controls.Add(Label2);
            Controls.Add(rtxActivationKey);
            Controls.Add(rtxLicenseKey);
            Controls.Add(Label1);
            Controls.Add(lblDescription);
            Controls.Add(lblName);
            Controls.Add(txtName);
            Controls.Add(lblIPAddress);
            Controls.Add(txtIPAddress);
            Controls.Add(lblSeparator);
            Controls.Add(btnOK);
            Controls.Add(btnCancel);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            Icon = (Icon)resources.GetObject("$this.Icon");
            Name = "frmEditStation";
            StartPosition = FormStartPosition.CenterParent;
            Text = "";
            pnlAliasName.ResumeLayout(false);
            pnlAliasName.PerformLayout();
            ResumeLayout(false);
            PerformLayout();
        }

        internal virtual Label lblName { get; set; }
        internal virtual TextBox txtName { get; set; }
        internal virtual Label lblIPAddress { get; set; }
        internal virtual TextBox txtIPAddress { get; set; }
        /// <summary>
        /// The setter attaches the click handler to the assigned button.
        /// </summary>
        internal virtual Button btnOK
        {
            get { return _btnOK; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                EventHandler handler = delegate (object p, EventArgs e)
                {
                    // Saves and closes only when the main validator passes, the alias validator
                    // passes or is absent (alias box unchecked), and the name and IP are unique;
                    // otherwise the dialog stays open with _stnMaster unchanged.
                    if (_formValidator.AllControlsAreValid() && (_aliasValidator == null || _aliasValidator.AllControlsAreValid()) && IsStationUnique())
                    {
                        SaveStation();
                        DialogResult = DialogResult.OK;
                        Close();
                    }
                };
                Button button = _btnOK;
                if (button != null)
                {
                    button.Click -= handler;
                }
                _btnOK = value;
                button = _btnOK;
                if (button != null)
                {
                    button.Click += handler;
                }
            }
        }
        internal virtual Button btnCancel
        {
            get { return _btnCancel; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                // The button's DialogResult is Cancel, so ShowDialog callers get Cancel and
                // StnMaster keeps its original value.
                EventHandler handler = delegate (object p, EventArgs e)
                {
                    Close();
                };
                Button button = _btnCancel;
                if (button != null)
                {
                    button.Click -= handler;
                }
                _btnCancel = value;
                button = _btnCancel;
                if (button != null)
                {
                    button.Click += handler;
                }
            }
        }
        internal virtual Label lblSeparator { get; set; }
        internal virtual RichTextBox rtxActivationKey { get; set; }
        internal virtual RichTextBox rtxLicenseKey { get; set; }
        internal virtual Label Label1 { get; set; }
        internal virtual Label lblDescription { get; set; }
        internal virtual Label Label2 { get; set; }
        internal virtual TextBox txtDescription { get; set; }
        internal virtual Panel pnlAliasName { get; set; }
        internal virtual TextBox txtStationAliasName { get; set; }
        internal virtual Label Label3 { get; set; }
        internal virtual CheckBox cbEnableStationAlias
        {
            get { return _cbEnableStationAlias; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                // Checking the box builds an alias validator from the box's current text and ties
                // it to OK's enabled state. Unchecking unhooks and drops it, so an unused alias no
                // longer counts in the OK check.
                EventHandler handler = delegate
                {
                    pnlAliasName.Enabled = cbEnableStationAlias.Checked;
                    if (cbEnableStationAlias.Checked)
                    {
                        if (_aliasValidator == null)
                        {
                            _aliasValidator = new FormValidator();
                            _aliasValidator.AddCustomRegEx(txtStationAliasName, txtStationAliasName.Text, StationAliasNamePattern);
                            _aliasValidator.ControlValidated += FormValidator_ControlValidated;
                        }
                    }
                    else if (_aliasValidator != null)
                    {
                        _aliasValidator.ControlValidated -= FormValidator_ControlValidated;
                        _aliasValidator = null;
                    }
                };
                CheckBox checkBox = _cbEnableStationAlias;
                if (checkBox != null)
                {
                    checkBox.CheckedChanged -= handler;
                }
                _cbEnableStationAlias = value;
                checkBox = _cbEnableStationAlias;
                if (checkBox != null)
                {
                    checkBox.CheckedChanged += handler;
                }
            }
        }
        internal virtual Label Label6 { get; set; }
        internal virtual TextBox txtStationId { get; set; }
        /// <summary>
        /// A letter followed by up to 19 letters, digits, '_' or '-'. E.g. "A1-b" passes, while
        /// "1AB" fails and so does any 21-character value. The same pattern is applied to the
        /// station name.
        /// </summary>
        private const string StationAliasNamePattern = "^[A-Za-z][A-Za-z0-9_-]{0,19}$";
        /// <summary>
        /// Null in add mode. After OK it is replaced by a new object built from the fields, so
        /// callers must read the result from StnMaster, not from the instance they passed in.
        /// </summary>
        private StationMaster _stnMaster;
        public StationMaster StnMaster
        {
            get { return _stnMaster; }
            set { _stnMaster = value; }
        }
        /// <summary>
        /// Existing stations, read only by IsStationUnique.
        /// </summary>
        private readonly List<StationMaster> _stnList;
        private FormValidator _formValidator;
        /// <summary>
        /// Null whenever the alias box is off; the OK handler treats null as passing.
        /// </summary>
        private FormValidator _aliasValidator;
        public frmEditStation(StationMaster StnMaster, List<StationMaster> StnList)
        {
            InitializeComponent();
            _stnMaster = StnMaster;
            _stnList = StnList;
        }
        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            // A null station means add mode, giving the title "COMM - Add New Station Profile".
            Text = (((object)_stnMaster == null) ? "COMM - Add New Station" : "COMM - Modify Station") + " Profile";
            InitializeValidators();
        }
        /// <summary>
        /// OK's enabled state follows the most recent ControlValidated result from either
        /// validator; the click handler still rechecks all controls before saving.
        /// </summary>
        private void FormValidator_ControlValidated(Control ctrl, bool isValid)
        {
            btnOK.Enabled = isValid;
        }
        private void InitializeValidators()
        {
            _formValidator = new FormValidator();
            _formValidator.ControlValidated += FormValidator_ControlValidated;
            // The name can be typed only when adding, and IsStationUnique uses this enabled flag
            // to decide whether to check name clashes.
            txtName.Enabled = (object)_stnMaster == null;
            // In add mode an empty StationMaster supplies the starting values.
            StationMaster stationMaster = new StationMaster();
            if ((object)_stnMaster != null)
            {
                stationMaster = _stnMaster;
            }
            _formValidator.AddCustomRegEx(txtName, stationMaster.Name, "^[A-Za-z][A-Za-z0-9_-]{0,19}$");
            _formValidator.AddCustomRegEx(txtDescription, stationMaster.Description);
            _formValidator.AddIPAddress(txtIPAddress, stationMaster.IPAddress);
            // The station id must be an integer from 1 to 31 and may not be empty.
            _formValidator.AddInteger(txtStationId, stationMaster.StationId, 1, 31, empty: false);
            // An unset id below 1, such as the -1 that SaveStation stores for an empty box, shows
            // as a blank box instead of the number.
            if (stationMaster.StationId < 1)
            {
                txtStationId.Text = "";
            }
            // With no alias, the box stays unchecked and the panel disabled. Assigning false to an
            // already unchecked box raises no CheckedChanged, so no alias validator is made.
            if (string.IsNullOrEmpty(stationMaster.StationAlias))
            {
                pnlAliasName.Enabled = false;
                cbEnableStationAlias.Checked = false;
                return;
            }
            // Checking the box makes the alias validator from the box's text, so the alias goes there first
            txtStationAliasName.Text = stationMaster.StationAlias;
            cbEnableStationAlias.Checked = true;
            pnlAliasName.Enabled = true;
            // Setting Checked to true above raises CheckedChanged, whose handler normally creates
            // the alias validator. This block runs only if that did not happen, and the validator
            // made here is not subscribed to ControlValidated.
            if (_aliasValidator == null)
            {
                _aliasValidator = new FormValidator();
                _aliasValidator.AddCustomRegEx(txtStationAliasName, stationMaster.StationAlias, StationAliasNamePattern);
            }
        }
        /// <summary>
        /// Trims the control's text in place and accepts it only if DecodeActivationKey yields a
        /// non-empty string; empty text fails without decoding.
        /// </summary>
        protected bool ValidateActivationKey(Control Ctrl)
        {
            if (string.IsNullOrEmpty(Ctrl.Text))
            {
                return false;
            }

            string text = Ctrl.Text.Trim();
            Ctrl.Text = text;
            return !string.IsNullOrEmpty(DecodeActivationKey(text));
        }
        /// <summary>
        /// Treats the key as Base64 holding UTF-8 text split on '|'. With one or two fields the
        /// first is returned, and with three or more the result is null; e.g. decoded "AB|CD" gives
        /// "AB" and "A|B|C" gives null. Invalid Base64 is logged and also gives null.
        /// </summary>
        private string DecodeActivationKey(string e)
        {
            string result = null;
            try
            {
                byte[] bytes = Convert.FromBase64String(e);
                string[] source = System.Text.Encoding.UTF8.GetString(bytes).Split('|');
                if (source.Count() <= 2)
                {
                    result = source[0];
                    return result;
                }
                result = null;
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception ex2 = ex;
                AppLogger.LogMsg(LogLevel.Error, "Error: Decoding Activation Key. Error: {0}", ex2.Message);
                ProjectData.ClearProjectError();
            }
            return result;
        }
        /// <summary>
        /// Name clashes are checked only in add mode, comparing the trimmed name case-sensitively
        /// against every listed station.
        /// </summary>
        private bool IsStationUnique()
        {
            string stationName = txtName.Text.Trim();
            if (txtName.Enabled)
            {
                foreach (StationMaster station in _stnList)
                {
                    if (Operators.CompareString(stationName, station.Name, false) == 0)
                    {
                        MessageBox.Show(string.Format("The new station name '{0}' already exists. Please use a different Station Name.", stationName), "COMM - Add New Station", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                        return false;
                    }
                }
            }
            string ipAddress = txtIPAddress.Text.Trim();
            if (Operators.CompareString(ipAddress, "255.255.255.255", false) != 0)
            {
                foreach (StationMaster station in _stnList)
                {
                    if (Operators.CompareString(stationName, station.Name, false) != 0 && Operators.CompareString(ipAddress, station.IPAddress, false) == 0)
                    {
                        MessageBox.Show(string.Format("The new IP address '{0}' is already assigned to station '{1}'. Please use a different IP Address.", ipAddress, station.Name), "COMM - Add New Station", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                        return false;
                    }
                }
            }
            return true;
        }
        /// <summary>
        /// Replaces _stnMaster instead of updating it, so only name, description, IP, alias and id
        /// are carried into the result. The alias is kept only when its box is checked. An empty id
        /// box stores -1, which InitializeValidators later shows as blank.
        /// </summary>
        private void SaveStation()
        {
            if (_formValidator.AllControlsAreValid())
            {
                _stnMaster = new StationMaster();
                _stnMaster.Name = txtName.Text.Trim();
                _stnMaster.Description = txtDescription.Text.Trim();
                _stnMaster.IPAddress = txtIPAddress.Text.Trim();
                if (cbEnableStationAlias.Checked)
                {
                    _stnMaster.StationAlias = txtStationAliasName.Text.Trim();
                }
                else
                {
                    _stnMaster.StationAlias = null;
                }

                if (!string.IsNullOrWhiteSpace(txtStationId.Text))
                    _stnMaster.StationId = Conversions.ToInteger(txtStationId.Text);
                else
                    _stnMaster.StationId = -1;
            }
        }
    }
}
