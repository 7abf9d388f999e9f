/*
 * Shows a modal login dialog for one device and keeps the last accepted user name and password per
 * device address in a static list for as long as the process runs. The caller sets DialogLabel,
 * DeviceTitle, IpAddress and FlagLabelEMail before showing the form, because the Load handler
 * reads them to build the title and the user-name label. Load also prefills both boxes from a
 * stored entry. OK accepts only when both fields are filled: it stores them under the address and
 * closes with DialogResult.OK. Afterwards the caller reads the entered values through UserName and
 * Password.
 */
using Common;
using Common.Controls;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Text;
using System.Windows.Forms;

namespace DaliCommunication.Adapter.Lan.Forms
{
    public class LanIdentificationForm : Form
    {
        /// <summary>
        /// When non-empty it replaces the whole title, and Load then skips the title and label
        /// logic, so the user-name label keeps its designer text.
        /// </summary>
        public string DialogLabel
        {
            set
            {
                dialogLabel = value;
            }
        }

        /// <summary>
        /// Appended in parentheses to the localized log-in title, e.g. title T with device D1 gives
        /// "T (D1)"; ignored when DialogLabel is set.
        /// </summary>
        public string DeviceTitle
        {
            set
            {
                deviceTitle = value;
            }
        }

        /// <summary>
        /// Key for the stored credentials; when empty, nothing is prefilled on Load and nothing is
        /// stored on OK.
        /// </summary>
        public string IpAddress
        {
            set
            {
                ipAddress = value;
            }
        }

        /// <summary>
        /// Reads and writes the text box directly, so a value set before showing is overwritten in
        /// Load if an entry exists for the address.
        /// </summary>
        public string UserName
        {
            get
            {
                return textBoxControl_UserName.Text;
            }
            set
            {
                textBoxControl_UserName.Text = value;
            }
        }

        public string Password
        {
            get
            {
                return textBoxControl_Password.Text;
            }
            set
            {
                textBoxControl_Password.Text = value;
            }
        }

        /// <summary>
        /// Shows the literal "e-mail" as the user-name label instead of the localized one; only
        /// applies when DialogLabel is empty.
        /// </summary>
        public bool FlagLabelEMail
        {
            set
            {
                flagLabelEMail = value;
            }
        }

        string dialogLabel = string.Empty;
        string deviceTitle = string.Empty;
        string ipAddress = string.Empty;
        bool flagLabelEMail = false;
        #region LogIn tools

        /// <summary>
        /// One remembered login; UpdateItem keeps at most one per address.
        /// </summary>
        private class LogInItem
        {
            public string ipAddress;
            public string userName;
            public string password;
        }

        /// <summary>
        /// Static, so every dialog instance shares the same entries for the whole process lifetime;
        /// entries are only added or overwritten here.
        /// </summary>
        static List<LogInItem> data = new List<LogInItem>();
        #endregion

        public LanIdentificationForm()
        {
            InitializeComponent();
        }

        private void LanIdentificationForm_Load(object sender, EventArgs e)
        {
            // Fetched once because both title branches below use it.
            string deviceLogIn = Resource.GetString(TxtId.IDS_L_DeviceLogIn);

            if (!string.IsNullOrEmpty(dialogLabel))
            {
                Text = dialogLabel;
            }
            else
            {
                if (!string.IsNullOrEmpty(deviceTitle))
                {
                    Text = deviceLogIn + " (" + deviceTitle + ")";
                }
                else
                {
                    Text = deviceLogIn;
                }

                if (flagLabelEMail)
                {
                    label_UserName.Text = "e-mail";
                }
                else
                {
                    label_UserName.Text = Resource.GetString(Common.TxtId.IDS_UserName);
                }
            }

            label_Password.Text = Resource.GetString(Common.TxtId.IDS_Password);

            btn_Ok.Text = Resource.GetString(TxtId.IDS_B_Ok);
            btn_Cancel.Text = Resource.GetString(TxtId.IDS_B_Cancel);


            // Prefill from the last accepted login for this address, overriding anything the
            // caller put into the boxes.
            LogInItem item = GetItem(ipAddress);
            if (item != null)
            {
                textBoxControl_UserName.Text = item.userName;
                textBoxControl_Password.Text = item.password;
            }
        }


        private void btn_Cancel_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.Cancel;
            Close();
        }

        /// <summary>
        /// An empty user name or password just returns, so the dialog stays open without a message
        /// until both are filled.
        /// </summary>
        private void btn_Ok_Click(object sender, EventArgs e)
        {
            if (string.IsNullOrEmpty(textBoxControl_UserName.Text))
            {
                return;
            }
            if (string.IsNullOrEmpty(textBoxControl_Password.Text))
            {
                return;
            }

            // Stored before closing so the next dialog for the same address opens prefilled.
            UpdateItem(ipAddress, textBoxControl_UserName.Text, textBoxControl_Password.Text);

            DialogResult = DialogResult.OK;
            Close();
        }

        #region LogIn tools
        /// <summary>
        /// Returns null for an empty address; otherwise it scans the list linearly and returns the
        /// first entry whose address equals the form's current address.
        /// </summary>
        LogInItem GetItem(string parIpAddress)
        {
            if (string.IsNullOrEmpty(parIpAddress))
            {
                return null;
            }

            foreach (LogInItem logInItem in data)
            {
                if (logInItem.ipAddress == ipAddress)
                {
                    return logInItem;
                }
            }

            return null;
        }

        /// <summary>
        /// Overwrites the matching entry in place or appends a new one, which keeps one entry per
        /// address; an empty address stores nothing.
        /// </summary>
        void UpdateItem(string parIpAddress, string parUserName, string parPassword)
        {
            if (string.IsNullOrEmpty(parIpAddress))
            {
                return;
            }

            foreach (LogInItem logInItem in data)
            {
                if (logInItem.ipAddress == ipAddress)
                {
                    logInItem.userName = parUserName;
                    logInItem.password = parPassword;
                    return;
                }
            }

            LogInItem item = new LogInItem();
            item.ipAddress = ipAddress;
            item.userName = parUserName;
            item.password = parPassword;
            data.Add(item);
        }

        #endregion


        #region UI
        private IContainer components;

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private System.Windows.Forms.Button btn_Ok;
        private System.Windows.Forms.Button btn_Cancel;
        private System.Windows.Forms.Label label_Password;
        private TextBoxControl textBoxControl_Password;
        private TextBoxControl textBoxControl_UserName;
        private System.Windows.Forms.Label label_UserName;

        /// <summary>
        /// Designer texts are placeholders that Load replaces; AcceptButton and CancelButton map
        /// Enter and Esc to the two buttons, and with no control box the dialog can only be left
        /// through them.
        /// </summary>
        private void InitializeComponent()
        {
            this.btn_Ok = new System.Windows.Forms.Button();
            this.btn_Cancel = new System.Windows.Forms.Button();
            this.label_Password = new System.Windows.Forms.Label();
            this.textBoxControl_Password = new Common.Controls.TextBoxControl();
            this.label_UserName = new System.Windows.Forms.Label();
            this.textBoxControl_UserName = new Common.Controls.TextBoxControl();
            this.SuspendLayout();
            // 
            // btn_Ok
            // 
            this.btn_Ok.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.btn_Ok.Location = new System.Drawing.Point(21, 123);
            this.btn_Ok.Name = "btn_Ok";
            this.btn_Ok.Size = new System.Drawing.Size(88, 36);
            this.btn_Ok.TabIndex = 3;
            this.btn_Ok.Text = "IDS_OK";
            this.btn_Ok.UseVisualStyleBackColor = true;
            this.btn_Ok.Click += new System.EventHandler(this.btn_Ok_Click);
            // 
            // btn_Cancel
            // 
            this.btn_Cancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btn_Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btn_Cancel.Location = new System.Drawing.Point(225, 123);
            this.btn_Cancel.Name = "btn_Cancel";
            this.btn_Cancel.Size = new System.Drawing.Size(88, 36);
            this.btn_Cancel.TabIndex = 4;
            this.btn_Cancel.Text = "IDS_Cancel";
            this.btn_Cancel.UseVisualStyleBackColor = true;
            this.btn_Cancel.Click += new System.EventHandler(this.btn_Cancel_Click);
            // 
            // label_Password
            // 
            this.label_Password.AutoSize = true;
            this.label_Password.Location = new System.Drawing.Point(22, 64);
            this.label_Password.Name = "label_Password";
            this.label_Password.Size = new System.Drawing.Size(73, 17);
            this.label_Password.TabIndex = 8;
            this.label_Password.Text = "Password:";
            // 
            // textBoxControl_Password
            // 
            this.textBoxControl_Password.EnabledSave = true;
            this.textBoxControl_Password.Location = new System.Drawing.Point(100, 60);
            this.textBoxControl_Password.Name = "textBoxControl_Password";
            this.textBoxControl_Password.PasswordChar = '*';
            this.textBoxControl_Password.Size = new System.Drawing.Size(181, 22);
            this.textBoxControl_Password.TabIndex = 2;
            this.textBoxControl_Password.UseSystemPasswordChar = true;
            this.textBoxControl_Password.VisibleSave = true;
            // 
            // label_UserName
            // 
            this.label_UserName.AutoSize = true;
            this.label_UserName.Location = new System.Drawing.Point(22, 31);
            this.label_UserName.Name = "label_UserName";
            this.label_UserName.Size = new System.Drawing.Size(81, 17);
            this.label_UserName.TabIndex = 27;
            this.label_UserName.Text = "User name:";
            // 
            // textBoxControl_UserName
            // 
            this.textBoxControl_UserName.EnabledSave = true;
            this.textBoxControl_UserName.Location = new System.Drawing.Point(100, 31);
            this.textBoxControl_UserName.Name = "textBoxControl_UserName";
            this.textBoxControl_UserName.Size = new System.Drawing.Size(181, 22);
            this.textBoxControl_UserName.TabIndex = 1;
            this.textBoxControl_UserName.VisibleSave = true;
            // 
            // LanIdentificationForm
            // 
            this.AcceptButton = this.btn_Ok;
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.CancelButton = this.btn_Cancel;
            this.ClientSize = new System.Drawing.Size(332, 171);
            this.ControlBox = false;
            this.Controls.Add(this.btn_Cancel);
            this.Controls.Add(this.btn_Ok);
            this.Controls.Add(this.textBoxControl_Password);
            this.Controls.Add(this.label_Password);
            this.Controls.Add(this.textBoxControl_UserName);
            this.Controls.Add(this.label_UserName);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow;
            this.Name = "LanIdentificationForm";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Log on to the device";
            this.Load += new System.EventHandler(this.LanIdentificationForm_Load);
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion
    }
}
