using System;
using System.Diagnostics;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;


namespace UpdateTool
{
    public class AboutForm : Form
    {
        #region dispose handling

        /// <summary>Required designer variable.</summary>
        private System.ComponentModel.IContainer components;

        /// <summary>Clean up any resources being used.</summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #endregion dispose handling

        private Button btn_Close;
        private Label label_AboutAddress;
        private Label label_AboutDaliUnitAddressTitle;
        private Label label_AboutDaliUnitHomepageTitle;
        private LinkLabel label_AboutHomepage;
        private Label label_AboutSoftwareVersion;
        private Label label_AboutDaliUnitSoftwareVersionTitle;
        private Label label_AboutCopyright;
        private Label label2;
        private Label label3;
        private Label label_AboutName;

        public AboutForm()
        {
            String link = String.Empty;

            InitializeComponent();
            label_AboutSoftwareVersion.Text = Common.Version.GetProgVersion(false, false);
            label_AboutHomepage.Text = "www.vendor.example/dali-pro-2-iot";
            link = "www.vendor.example/dali-pro-2-iot#firmware_updates";
            // The target is stored as LinkData, which the click handler reads back instead of the
            // label text.
            label_AboutHomepage.Links.Add(0, link.Length, link);
        }

        private void btn_Close_Click(object sender, EventArgs e)
        {
            this.Close();
        }

        private void label_AboutDaliUnitHomepage_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            String target = e.Link.LinkData as string;
            startProcess(target);
        }

        private void startProcess(String target)
        {
            // Any exception from starting the target is swallowed, so a failed start leaves the
            // dialog unchanged and shows no message.
            try
            {
                Process.Start(target);
            }
            catch
            {

            }
        }

        private void InitializeComponent()
        {
            this.btn_Close = new System.Windows.Forms.Button();
            this.label_AboutAddress = new System.Windows.Forms.Label();
            this.label_AboutDaliUnitAddressTitle = new System.Windows.Forms.Label();
            this.label_AboutDaliUnitHomepageTitle = new System.Windows.Forms.Label();
            this.label_AboutHomepage = new System.Windows.Forms.LinkLabel();
            this.label_AboutSoftwareVersion = new System.Windows.Forms.Label();
            this.label_AboutDaliUnitSoftwareVersionTitle = new System.Windows.Forms.Label();
            this.label_AboutCopyright = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.label_AboutName = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // btn_Close
            // 
            this.btn_Close.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.btn_Close.Location = new System.Drawing.Point(218, 198);
            this.btn_Close.Margin = new System.Windows.Forms.Padding(2, 2, 2, 2);
            this.btn_Close.Name = "btn_Close";
            this.btn_Close.Size = new System.Drawing.Size(84, 38);
            this.btn_Close.TabIndex = 0;
            this.btn_Close.Text = "Close";
            this.btn_Close.UseVisualStyleBackColor = true;
            this.btn_Close.Click += new System.EventHandler(this.btn_Close_Click);
            // 
            // label_AboutAddress
            // 
            this.label_AboutAddress.AutoSize = true;
            this.label_AboutAddress.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label_AboutAddress.ForeColor = System.Drawing.Color.Black;
            this.label_AboutAddress.Location = new System.Drawing.Point(146, 107);
            this.label_AboutAddress.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.label_AboutAddress.Name = "label_AboutAddress";
            this.label_AboutAddress.Size = new System.Drawing.Size(326, 13);
            this.label_AboutAddress.TabIndex = 59;
            this.label_AboutAddress.Text = "Example Vendor GmbH, Sample Street 1, 12345 Sampletown, Germany";
            // 
            // label_AboutDaliUnitAddressTitle
            // 
            this.label_AboutDaliUnitAddressTitle.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label_AboutDaliUnitAddressTitle.ForeColor = System.Drawing.Color.Black;
            this.label_AboutDaliUnitAddressTitle.Location = new System.Drawing.Point(22, 107);
            this.label_AboutDaliUnitAddressTitle.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.label_AboutDaliUnitAddressTitle.Name = "label_AboutDaliUnitAddressTitle";
            this.label_AboutDaliUnitAddressTitle.Size = new System.Drawing.Size(94, 14);
            this.label_AboutDaliUnitAddressTitle.TabIndex = 58;
            this.label_AboutDaliUnitAddressTitle.Text = "Address";
            this.label_AboutDaliUnitAddressTitle.TextAlign = System.Drawing.ContentAlignment.TopRight;
            // 
            // label_AboutDaliUnitHomepageTitle
            // 
            this.label_AboutDaliUnitHomepageTitle.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label_AboutDaliUnitHomepageTitle.ForeColor = System.Drawing.Color.Black;
            this.label_AboutDaliUnitHomepageTitle.Location = new System.Drawing.Point(22, 84);
            this.label_AboutDaliUnitHomepageTitle.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.label_AboutDaliUnitHomepageTitle.Name = "label_AboutDaliUnitHomepageTitle";
            this.label_AboutDaliUnitHomepageTitle.Size = new System.Drawing.Size(94, 14);
            this.label_AboutDaliUnitHomepageTitle.TabIndex = 56;
            this.label_AboutDaliUnitHomepageTitle.Text = "Homepage";
            this.label_AboutDaliUnitHomepageTitle.TextAlign = System.Drawing.ContentAlignment.TopRight;
            // 
            // label_AboutHomepage
            // 
            this.label_AboutHomepage.AutoSize = true;
            this.label_AboutHomepage.Location = new System.Drawing.Point(146, 84);
            this.label_AboutHomepage.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.label_AboutHomepage.Name = "label_AboutHomepage";
            this.label_AboutHomepage.Size = new System.Drawing.Size(136, 13);
            this.label_AboutHomepage.TabIndex = 57;
            this.label_AboutHomepage.TabStop = true;
            this.label_AboutHomepage.Text = "www.vendor.example";
            this.label_AboutHomepage.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.label_AboutDaliUnitHomepage_LinkClicked);
            // 
            // label_AboutSoftwareVersion
            // 
            this.label_AboutSoftwareVersion.AutoSize = true;
            this.label_AboutSoftwareVersion.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label_AboutSoftwareVersion.ForeColor = System.Drawing.Color.Black;
            this.label_AboutSoftwareVersion.Location = new System.Drawing.Point(146, 62);
            this.label_AboutSoftwareVersion.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.label_AboutSoftwareVersion.Name = "label_AboutSoftwareVersion";
            this.label_AboutSoftwareVersion.Size = new System.Drawing.Size(17, 13);
            this.label_AboutSoftwareVersion.TabIndex = 61;
            this.label_AboutSoftwareVersion.Text = "xx";
            // 
            // label_AboutDaliUnitSoftwareVersionTitle
            // 
            this.label_AboutDaliUnitSoftwareVersionTitle.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label_AboutDaliUnitSoftwareVersionTitle.ForeColor = System.Drawing.Color.Black;
            this.label_AboutDaliUnitSoftwareVersionTitle.Location = new System.Drawing.Point(20, 62);
            this.label_AboutDaliUnitSoftwareVersionTitle.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.label_AboutDaliUnitSoftwareVersionTitle.Name = "label_AboutDaliUnitSoftwareVersionTitle";
            this.label_AboutDaliUnitSoftwareVersionTitle.Size = new System.Drawing.Size(97, 14);
            this.label_AboutDaliUnitSoftwareVersionTitle.TabIndex = 60;
            this.label_AboutDaliUnitSoftwareVersionTitle.Text = "Version";
            this.label_AboutDaliUnitSoftwareVersionTitle.TextAlign = System.Drawing.ContentAlignment.TopRight;
            // 
            // label_AboutCopyright
            // 
            this.label_AboutCopyright.AutoSize = true;
            this.label_AboutCopyright.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label_AboutCopyright.ForeColor = System.Drawing.Color.Black;
            this.label_AboutCopyright.Location = new System.Drawing.Point(146, 130);
            this.label_AboutCopyright.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.label_AboutCopyright.Name = "label_AboutCopyright";
            this.label_AboutCopyright.Size = new System.Drawing.Size(151, 13);
            this.label_AboutCopyright.TabIndex = 63;
            this.label_AboutCopyright.Text = "Copyright © Example Vendor 2025";
            // 
            // label2
            // 
            this.label2.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label2.ForeColor = System.Drawing.Color.Black;
            this.label2.Location = new System.Drawing.Point(22, 130);
            this.label2.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(94, 14);
            this.label2.TabIndex = 62;
            this.label2.Text = "Copyright";
            this.label2.TextAlign = System.Drawing.ContentAlignment.TopRight;
            // 
            // label3
            // 
            this.label3.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label3.ForeColor = System.Drawing.Color.Black;
            this.label3.Location = new System.Drawing.Point(20, 39);
            this.label3.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(97, 14);
            this.label3.TabIndex = 64;
            this.label3.Text = "Application";
            this.label3.TextAlign = System.Drawing.ContentAlignment.TopRight;
            // 
            // label_AboutName
            // 
            this.label_AboutName.AutoSize = true;
            this.label_AboutName.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label_AboutName.ForeColor = System.Drawing.Color.Black;
            this.label_AboutName.Location = new System.Drawing.Point(146, 39);
            this.label_AboutName.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.label_AboutName.Name = "label_AboutName";
            this.label_AboutName.Size = new System.Drawing.Size(173, 13);
            this.label_AboutName.TabIndex = 65;
            this.label_AboutName.Text = "DALI PRO 2 IoT - FW Update Tool";
            // 
            // AboutForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(506, 264);
            this.Controls.Add(this.label_AboutName);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.label_AboutCopyright);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.label_AboutSoftwareVersion);
            this.Controls.Add(this.label_AboutDaliUnitSoftwareVersionTitle);
            this.Controls.Add(this.label_AboutAddress);
            this.Controls.Add(this.label_AboutDaliUnitAddressTitle);
            this.Controls.Add(this.label_AboutDaliUnitHomepageTitle);
            this.Controls.Add(this.label_AboutHomepage);
            this.Controls.Add(this.btn_Close);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Margin = new System.Windows.Forms.Padding(2, 2, 2, 2);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "AboutForm";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "About";
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
