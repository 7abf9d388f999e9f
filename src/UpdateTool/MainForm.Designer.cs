using System;
using System.Collections.Generic;
using System.Drawing;
using System.Text;
using System.Windows.Forms;

namespace UpdateTool
{
    public class MainForm : Form
    {

        /// <summary>
        /// Erforderliche Designervariable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        private delegate void TypeDlgProgressBarAction();
        private delegate void TypeDlgProgressBarValue(int parValue);
        private delegate void TypeDlgPropertyControl(Control parControl, bool parProperty);

        private enum TypeState
        {
            NotConnected,
            TryConnect,
            Connected,
            Updating,
            Finish
        };
        private TypeState state = TypeState.NotConnected;
        private DravaZa.RestDeviceAdapter restDeviceAdapter = null;
        private ComponentTarget componentTarget = new ComponentTarget();
        private List<string> updateList = null;
        private int updateCount = 0;
        private UpdateResult updateResult = new UpdateResult();
        private int updateStepIndex = -1;

        private string defaultUsername = string.Empty;
        private string defaultPassword = string.Empty;

        private bool updateCancel = false;

        private bool flagSizeBig = false;
        private ComponentTargetItem currentTargetItem = null;

        Common.SimpleLogFile logFile = new Common.SimpleLogFile();
        private UpdateStepGetSnapList updateStepGetSnapList = null;
        private UpdateStepSetAutoUpdate updateStepSetAutoUpdate = null;
        private UpdateStepUpdateSnap updateStepUpdateSnap = null;
        private UpdateStepDeviceRestart updateStepDeviceRestart = null;
        const int conWidth = 1031;
        const int conHeight_Small = 149;
        const int conHeight_Large = 589;
        private Button btn_Connect;
        private Label label1;
        private System.Windows.Forms.TextBox textBox_IpAddress;
        private Common.Controls.TextOutControl textOutControl;
        private Label label_ConnectionState;
        private ProgressBar progressBar;
        private Button btn_Update;
        private Button btn_Cancel;
        private Common.Controls.LabelControl label_Status;
        private Common.Controls.LabelControl label_UpdateCount;
        private Button btn_Close;
        private Button btn_ShowMore;
        private Button btn_About;

        public MainForm(string[] args)
        {
            InitializeComponent();

            if (args != null)
            {
                if (args.Length >= 1)
                {
                    textBox_IpAddress.Text = args[0];
                    if (args.Length >= 2)
                    {
                        this.defaultUsername = args[1];
                    }

                    if (args.Length >= 3)
                    {
                        this.defaultPassword = args[2];
                    }
                }
            }
        }

        private void MainForm_Load(object sender, EventArgs e)
        {
            Size = new Size(conWidth, conHeight_Small);

            this.Text = "DALI PRO 2 IoT - FW Update Tool" + " (" + Common.Version.GetProgVersion(false, false) + ")";

            logFile.Open(@"Logfile.txt");

            this.MakeComponentTargetList();
            string s = componentTarget.ToString();
            this.TextOut(s);

            this.TextOut("");
        }

        private void MainForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            logFile.Close();
            if (restDeviceAdapter != null)
            {
                restDeviceAdapter.Dispose();
            }
        }

        public void MakeComponentTargetList()
        {
            StringBuilder errorOut = new System.Text.StringBuilder();
            componentTarget.ReadJsonFile(@"TargetList.json", 1, errorOut);
            string s = errorOut.ToString();
            if (!string.IsNullOrEmpty(s))
            {
                TextOut(s);
            }

            for (int i = componentTarget.Count; i >= 0 ; i--)
            {
                ComponentTargetItem targetItem = componentTarget.GetItemByIndex(i);
                if (targetItem != null)
                {
                    if (targetItem.CheckExistUpdateFile() != true)
                    {
                        TextOut("Error: local update file " + targetItem.fileName + " missing for " + targetItem.name + ". Item will be removed.");
                        componentTarget.RemoveItem(targetItem.name);
                    }
                }
            }
            TextOut("");
        }

        private void ProgressBarShowAnyAction()
        {
            try
            {
                if (this.InvokeRequired == true)
                {
                    TypeDlgProgressBarAction action = new TypeDlgProgressBarAction(DlgProgressBarShowAnyAction);
                    this.Invoke(action);  // so to solve the cross thread problem
                }
                else
                {
                    DlgProgressBarShowAnyAction();
                }
            }
            catch { ;}
        }

        private void DlgProgressBarShowAnyAction()
        {
            this.progressBar.Style = ProgressBarStyle.Marquee;
            this.progressBar.Visible = true;
            btn_Cancel.Visible = true;
        }

        private void ProgressBarShowValue(int parValue)
        {
            try
            {
                if (this.InvokeRequired == true)
                {
                    TypeDlgProgressBarValue action = new TypeDlgProgressBarValue(DlgProgressBarShowAnyValue);
                    this.Invoke(action, new object[] { parValue });  // so to solve the cross thread problem
                }
                else
                {
                    DlgProgressBarShowAnyValue(parValue);
                }
            }
            catch { ;}
        }

        private void DlgProgressBarShowAnyValue(int parValue)
        {
            if (parValue < 20)
            {
                parValue = 20;
            }

            if (parValue > 1000)
            {
                parValue = 1000;
            }

            progressBar.Value = parValue;
            progressBar.Style = ProgressBarStyle.Blocks;
            progressBar.Visible = true;
            btn_Cancel.Visible = true;
        }


        private void ProgressBarStop()
        {
            try
            {
                if (this.InvokeRequired == true)
                {
                    TypeDlgProgressBarAction action = new TypeDlgProgressBarAction(DlgProgressBarStop);
                    this.Invoke(action);  // so to solve the cross thread problem
                }
                else
                {
                    DlgProgressBarStop();
                }
            }
            catch { ;}
        }

        private void DlgProgressBarStop()
        {
            progressBar.Visible = false;
            btn_Cancel.Visible = false;
        }

        private void btn_Connect_Click(object sender, EventArgs e)
        {
            string username = this.defaultUsername;
            string password = this.defaultPassword;
            int maxTrials = 5;
            textBox_IpAddress.Text = StringUtil.CleanUpIpAddressString(textBox_IpAddress.Text);
            if ((string.IsNullOrEmpty(username) == true) || (string.IsNullOrEmpty(password) == true))
            {
                DaliCommunication.Adapter.Lan.Forms.LanIdentificationForm lanIdentificationForm = new DaliCommunication.Adapter.Lan.Forms.LanIdentificationForm();
                lanIdentificationForm.IpAddress = textBox_IpAddress.Text;
                if (lanIdentificationForm.ShowDialog() == DialogResult.OK)
                {
                    this.textBox_IpAddress.Enabled = false;
                    btn_Cancel.Visible = true;
                    this.updateCancel = false;
                    if (restDeviceAdapter != null)
                    {
                        restDeviceAdapter.Dispose();
                    }
                    username = lanIdentificationForm.UserName;
                    password = lanIdentificationForm.Password;
                }
                else
                {
                    return;
                }
            }
            else
            {
                maxTrials = 1;
            }

            restDeviceAdapter = new DravaZa.RestDeviceAdapter(username, password, textBox_IpAddress.Text, null);
            restDeviceAdapter.RestTimeOut = 5000;  // 5000 is 5 seconds 
            btn_Connect.Enabled = false;
            GetSnapList(maxTrials);
        }

        private void GetSnapList(int parConnectionTrialsMax)
        {
            state = TypeState.TryConnect;
            if (this.updateStepGetSnapList == null)
            {
                this.updateStepGetSnapList = new UpdateStepGetSnapList();
            }

            if (updateStepGetSnapList.Start(restDeviceAdapter, new UpdateStepResultHandler(this.DlgGetOriginalSnapListResult), new UpdateStepStateInfoHandler(this.DlgStepStateInfo), 300, parConnectionTrialsMax) == false)
            {
                TextOut("Error start");
            }
        }

        private void DlgGetOriginalSnapListResult(bool parResult)
        {
            if (this.InvokeRequired == true)
            {
                this.Invoke(new UpdateStepResultHandler(DlgGetOriginalSnapListResult), new object[] { parResult });  // so to solve the cross thread problem
                return;
            }

            ProgressBarStop();

            if (parResult == true)
            {
                if (this.state == TypeState.TryConnect)
                {
                    state = TypeState.Connected;
                }

                TextOut(updateStepGetSnapList.componentList.ToString());

                if (updateStepIndex < 0)
                {
                    // Updater feture not present
                    if (updateStepGetSnapList.componentList.GetItemByName("dp2i-updater") == null)
                    {
                        TextOut("Update feature not present on the device!");
                        TextOut("Update not possible!");
                        TextOut("Please connect the device to the internet!");
                        TextOut("(Or manual reflashing of the device required.)");
                        return;
                    }

                    updateList = updateStepGetSnapList.componentList.CalculateUpdateList(this.componentTarget);
                    if (updateList.Count == 0)
                    {
                        TextOut("No updates needed");
                        this.label_Status.Text = "No updates needed";
                        this.VisibleControl(btn_Connect, false);
                        this.VisibleControl(btn_Close, true);
                    }
                    else
                    {
                        TextOut("Updates needed for:");
                        for (int index = 0; index < updateList.Count; index++)
                        {
                            TextOut("  -> " + updateList[index]);
                        }
                        if (updateList.Count == 1)
                        {
                            this.label_Status.Text = "Update necessary for 1 Component";
                        }
                        else
                        {
                            this.label_Status.Text = "Update necessary for " + updateList.Count.ToString() + " Components";
                        }
                        this.VisibleControl(btn_Connect, false);
                        this.VisibleControl(btn_Update, true);
                    }
                }
                else   // important because before get 1 is in use
                {
                    bool updateCheckOk = updateStepGetSnapList.componentList.CheckUpdateResult(updateStepIndex, componentTarget, this.updateResult);
                    if (updateCheckOk == true)
                    {
                        TextOut("Update successful");
                    }
                    else
                    {
                        TextOut("Update not successful");
                    }
                    StartNextUpdateStep();
                }
            }
            else
            {
                if (updateStepIndex < 0)
                {
                    this.EnableControl(textBox_IpAddress, true);
                    this.EnableControl(btn_Connect, true);
                    this.defaultUsername = string.Empty;
                    this.defaultPassword = string.Empty;
                }
                else
                {
                    this.VisibleControl(btn_Connect, false);
                    this.VisibleControl(btn_Update, false);
                    this.VisibleControl(btn_Close, true);
                }
            }
        }

        private void btn_Update_Click(object sender, EventArgs e)
        {
            if (updateStepIndex < 0)
            {
                btn_Update.Enabled = false;
                updateCancel = false;
                this.updateResult.Clear();

                if ((componentTarget.FlagAutoUpdateDisable == true) || (componentTarget.FlagAutoUpdateEnable == true))
                {
                    StartSetAutoUpdate();
                }
                else
                {
                    StartNextUpdateStep();
                }
            }
        }

        private bool StartSetAutoUpdate()
        {
            this.updateStepSetAutoUpdate = new UpdateStepSetAutoUpdate();
            if (componentTarget.FlagAutoUpdateEnable == true)
            {
                this.updateStepSetAutoUpdate.AutoUpdate = true;
            }
            else
            {
                this.updateStepSetAutoUpdate.AutoUpdate = false;
            }

            if (this.updateStepSetAutoUpdate.Start(restDeviceAdapter, new UpdateStepResultHandler(this.DlgSetAutoUpdateResult), new UpdateStepStateInfoHandler(this.DlgStepStateInfo)) == false)
            {
                TextOut("Error: set auto update state");
            }

            return false;
        }

        private void DlgSetAutoUpdateResult(bool parResult)
        {
            if (this.InvokeRequired == true)
            {
                this.Invoke(new UpdateStepResultHandler(DlgSetAutoUpdateResult), new object[] { parResult });  // so to solve the cross thread problem
                return;
            }

            if (parResult == true)
            {
                StartNextUpdateStep();   // Update Start for first item in list
            }
            else
            {
                TextOut("Error: set auto update state");
            }
        }

        private bool StartNextUpdateStep()
        {
            if (this.updateCancel == true)
            {
                TextOut("Cancel update");
                return false;
            }

            for (; ; )
            {
                if (updateStepIndex < 0)
                {
                    updateStepIndex = 0;
                }
                else
                {
                    updateStepIndex++;
                }

                string targetName = ComponentTarget.GetUpdateOrderByIndex(updateStepIndex);

                if (string.IsNullOrEmpty(targetName) == true)
                {
                    TextOut("Finish, all updates done");
                    string result = this.updateResult.GetResult();
                    TextOut(result);
                    this.label_Status.Text = "Finish";
                    this.ProgressBarStop();
                    this.VisibleControl(label_UpdateCount, false);
                    this.VisibleControl(btn_Update, false);
                    this.VisibleControl(btn_Close, true);
                    break;
                }

                if (updateList.Contains(targetName) == true)
                {
                    currentTargetItem = componentTarget.GetItemByName(targetName);
                    if (currentTargetItem != null)
                    {
                        if (this.updateStepUpdateSnap == null)
                        {
                            updateStepUpdateSnap = new UpdateStepUpdateSnap();
                        }

                        TextOut("");
                        TextOut("Update snap: " + targetName);
                        state = TypeState.Updating;
                        updateCount++;
                        this.label_UpdateCount.Text = updateCount.ToString() + "/" + updateList.Count.ToString();
                        label_UpdateCount.SetVisible(true);
                        bool res = updateStepUpdateSnap.Start(restDeviceAdapter, new UpdateStepResultHandler(this.DlgUpdateSnapResult), new UpdateStepStateInfoHandler(this.DlgStepStateInfo), currentTargetItem.fileName,
                            currentTargetItem.updateTime, currentTargetItem.flagNoProgress);
                        if (res == false)
                        {
                            TextOut("Error: start update");
                            continue;   // Error start -> try next -> loop
                        }

                        return true;   // normal return 
                    }

                    TextOut("Error: no update infos for snap " + targetName);
                }
            }

            updateStepIndex = -1;
            return false;
        }

        private void DlgUpdateSnapResult(bool parResult)
        {
            if (parResult == true)
            {
                if (currentTargetItem != null)
                {
                    if (currentTargetItem.flagRestart == true)
                    {
                        if (this.updateStepDeviceRestart == null)
                        {
                            updateStepDeviceRestart = new UpdateStepDeviceRestart();
                        }

                        if (updateStepDeviceRestart.Start(restDeviceAdapter, new UpdateStepResultHandler(this.DlgDeviceRestartListResult), new UpdateStepStateInfoHandler(this.DlgStepStateInfo)) == false)
                        {
                            TextOut("Error: start restart");
                        }
                    }
                    else
                    {
                        GetSnapList(5);   // Update Start for next item in list -> get device infos 
                    }
                }
                else
                {
                    TextOut("Error: no target data --- Stop");
                }
            }
            else
            {
                TextOut("Error: error update --- Stop");
                updateStepIndex = -1;
                this.ProgressBarStop();
                this.VisibleControl(label_UpdateCount, false);
                this.VisibleControl(btn_Update, false);
                this.VisibleControl(btn_Close, true);
            }
        }

        private void DlgDeviceRestartListResult(bool parResult)
        {
            if (parResult == true)
            {
                GetSnapList(5);   // Update Start for next item in list -> get device infos 
            }
            else
            {
                TextOut("Error: error update --- Stop");
                this.ProgressBarStop();
                this.VisibleControl(label_UpdateCount, false);
                this.VisibleControl(btn_Update, false);
                this.VisibleControl(btn_Close, true);
            }

        }

        private void btn_Cancel_Click(object sender, EventArgs e)
        {
            bool cancelResult = false;
            this.updateCancel = true;
            if (this.updateStepGetSnapList != null)
            {
                cancelResult = this.updateStepGetSnapList.Cancel();
            }

            if (this.updateStepUpdateSnap != null)
            {
                cancelResult = this.updateStepUpdateSnap.Cancel();
            }

            if (this.updateStepDeviceRestart != null)
            {
                cancelResult = this.updateStepDeviceRestart.Cancel();
            }

            if (cancelResult == true)
            {
                AfterCancel();
            }
        }

        private void DlgStepStateInfo(string parText, string parStatus, bool parConnect, TypeProgressAction parProgressAction, int parProgressValue)
        {
            if (this.InvokeRequired == true)
            {
                this.Invoke(new UpdateStepStateInfoHandler(DlgStepStateInfo), new object[] { parText, parStatus, parConnect, parProgressAction, parProgressValue });  // so to solve the cross thread problem
                return;
            }

            if (this.updateCancel == true)
            {
                AfterCancel();
                return;
            }

            if (parStatus != null)
            {
                this.label_Status.Text = parStatus;
            }

            TextOut(parText);

            if (parConnect == true)
            {
                label_ConnectionState.BackColor = System.Drawing.Color.Green;
            }
            else
            {
                label_ConnectionState.BackColor = System.Drawing.Color.Red;
            }

            switch (parProgressAction)
            {
                case TypeProgressAction.NoAction:
                    ProgressBarStop();
                    break;

                case TypeProgressAction.AnyAction:
                    ProgressBarShowAnyAction();
                    break;

                case TypeProgressAction.Value:
                    ProgressBarShowValue(parProgressValue);
                    break;

                case TypeProgressAction.Cancel:
                    AfterCancel();
                    break;

                case TypeProgressAction.Error:
                    {
                        this.ProgressBarStop();
                        VisibleControl(btn_Connect, false);
                        VisibleControl(btn_Update, false);
                        VisibleControl(btn_Close, true);
                        VisibleControl(btn_Cancel, false);
                        VisibleControl(label_UpdateCount, false);
                    }
                    break;

                case TypeProgressAction.Noting:
                    break;
            }
        }

        private void AfterCancel()
        {
            switch (state)
            {
                case TypeState.TryConnect:
                    this.ProgressBarStop();
                    this.label_Status.Text = "Canceled";
                    btn_Connect.Enabled = true;
                    EnableControl(textBox_IpAddress, true);
                    VisibleControl(btn_Cancel, false);
                    break;

                case TypeState.Updating:
                    this.ProgressBarStop();
                    this.label_Status.Text = "Canceled";
                    VisibleControl(btn_Connect, false);
                    VisibleControl(btn_Update, false);
                    VisibleControl(btn_Close, true);
                    VisibleControl(btn_Cancel, false);
                    VisibleControl(label_UpdateCount, false);
                    break;
            }
        }

        private void btn_Close_Click(object sender, EventArgs e)
        {
            Close();
        }

        private void btn_ShowMore_Click(object sender, EventArgs e)
        {
            if (flagSizeBig == true)
            {
                flagSizeBig = false;
                this.btn_ShowMore.Text = "Show more";
                this.Size = new Size(conWidth, conHeight_Small);
            }
            else
            {
                flagSizeBig = true;
                this.btn_ShowMore.Text = "Show less";
                this.Size = new Size(conWidth, conHeight_Large);
            }

        }

        private void btn_About_Click(object sender, EventArgs e)
        {
            AboutForm aboutForm = new AboutForm();
            aboutForm.ShowDialog();
        }

        public void TextOut(string parText)
        {
            if (parText != null)
            {
                this.textOutControl.TextOut(parText);
                this.logFile.Write(parText);
            }
        }

        private void VisibleControl(Control parControl, bool parVisible)
        {
            if (this.InvokeRequired == true)
            {
                TypeDlgPropertyControl action = new TypeDlgPropertyControl(DlgVisibleControl);
                this.Invoke(action, new object[] { parControl, parVisible });  // so to solve the cross thread problem
            }
            else
            {
                DlgVisibleControl(parControl, parVisible);
            }
        }
        private void DlgVisibleControl(Control parControl, bool parVisible)
        {
            if (parControl != null)
            {
                parControl.Visible = parVisible;
            }
        }

        private void EnableControl(Control parControl, bool parEnable)
        {
            if (this.InvokeRequired == true)
            {
                TypeDlgPropertyControl action = new TypeDlgPropertyControl(DlgEnableControl);
                this.Invoke(action, new object[] { parControl, parEnable });  // so to solve the cross thread problem
            }
            else
            {
                DlgEnableControl(parControl, parEnable);
            }
        }

        private void DlgEnableControl(Control parControl, bool parEnable)
        {
            if (parControl != null)
            {
                parControl.Enabled = parEnable;
            }
        }

        /// <summary>
        /// Verwendete Ressourcen bereinigen.
        /// </summary>
        /// <param name="disposing">True, wenn verwaltete Ressourcen gelöscht werden sollen; andernfalls False.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Vom Windows Form-Designer generierter Code

        /// <summary>
        /// Erforderliche Methode für die Designerunterstützung.
        /// Der Inhalt der Methode darf nicht mit dem Code-Editor geändert werden.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(MainForm));
            this.btn_Connect = new System.Windows.Forms.Button();
            this.label1 = new System.Windows.Forms.Label();
            this.textBox_IpAddress = new System.Windows.Forms.TextBox();
            this.label_ConnectionState = new System.Windows.Forms.Label();
            this.progressBar = new System.Windows.Forms.ProgressBar();
            this.btn_Update = new System.Windows.Forms.Button();
            this.btn_Cancel = new System.Windows.Forms.Button();
            this.btn_Close = new System.Windows.Forms.Button();
            this.btn_ShowMore = new System.Windows.Forms.Button();
            this.btn_About = new System.Windows.Forms.Button();
            this.label_UpdateCount = new Common.Controls.LabelControl();
            this.label_Status = new Common.Controls.LabelControl();
            this.textOutControl = new Common.Controls.TextOutControl();
            this.SuspendLayout();
            //
            // btn_Connect
            //
            this.btn_Connect.Location = new System.Drawing.Point(239, 36);
            this.btn_Connect.Margin = new System.Windows.Forms.Padding(2);
            this.btn_Connect.Name = "btn_Connect";
            this.btn_Connect.Size = new System.Drawing.Size(74, 31);
            this.btn_Connect.TabIndex = 0;
            this.btn_Connect.Text = "Connect";
            this.btn_Connect.UseVisualStyleBackColor = true;
            this.btn_Connect.Click += new System.EventHandler(this.btn_Connect_Click);
            //
            // label1
            //
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(22, 45);
            this.label1.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(61, 13);
            this.label1.TabIndex = 1;
            this.label1.Text = "IP-Address:";
            //
            // textBox_IpAddress
            //
            this.textBox_IpAddress.Location = new System.Drawing.Point(87, 42);
            this.textBox_IpAddress.Margin = new System.Windows.Forms.Padding(2);
            this.textBox_IpAddress.Name = "textBox_IpAddress";
            this.textBox_IpAddress.Size = new System.Drawing.Size(108, 20);
            this.textBox_IpAddress.TabIndex = 2;
            this.textBox_IpAddress.Text = "192.168.8.1";
            //
            // label_ConnectionState
            //
            this.label_ConnectionState.BackColor = System.Drawing.SystemColors.ActiveBorder;
            this.label_ConnectionState.Location = new System.Drawing.Point(206, 42);
            this.label_ConnectionState.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.label_ConnectionState.Name = "label_ConnectionState";
            this.label_ConnectionState.Size = new System.Drawing.Size(23, 20);
            this.label_ConnectionState.TabIndex = 4;
            //
            // progressBar
            //
            this.progressBar.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.progressBar.Location = new System.Drawing.Point(330, 14);
            this.progressBar.Margin = new System.Windows.Forms.Padding(2);
            this.progressBar.Maximum = 1000;
            this.progressBar.Minimum = 1;
            this.progressBar.Name = "progressBar";
            this.progressBar.Size = new System.Drawing.Size(515, 17);
            this.progressBar.Style = System.Windows.Forms.ProgressBarStyle.Continuous;
            this.progressBar.TabIndex = 5;
            this.progressBar.Value = 1;
            this.progressBar.Visible = false;
            //
            // btn_Update
            //
            this.btn_Update.Location = new System.Drawing.Point(239, 36);
            this.btn_Update.Margin = new System.Windows.Forms.Padding(2);
            this.btn_Update.Name = "btn_Update";
            this.btn_Update.Size = new System.Drawing.Size(74, 31);
            this.btn_Update.TabIndex = 7;
            this.btn_Update.Text = "Update";
            this.btn_Update.UseVisualStyleBackColor = true;
            this.btn_Update.Visible = false;
            this.btn_Update.Click += new System.EventHandler(this.btn_Update_Click);
            //
            // btn_Cancel
            //
            this.btn_Cancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btn_Cancel.ForeColor = System.Drawing.Color.Red;
            this.btn_Cancel.Location = new System.Drawing.Point(850, 11);
            this.btn_Cancel.Margin = new System.Windows.Forms.Padding(2);
            this.btn_Cancel.Name = "btn_Cancel";
            this.btn_Cancel.Size = new System.Drawing.Size(33, 24);
            this.btn_Cancel.TabIndex = 8;
            this.btn_Cancel.Text = "X";
            this.btn_Cancel.UseVisualStyleBackColor = true;
            this.btn_Cancel.Visible = false;
            this.btn_Cancel.Click += new System.EventHandler(this.btn_Cancel_Click);
            //
            // btn_Close
            //
            this.btn_Close.Location = new System.Drawing.Point(239, 36);
            this.btn_Close.Margin = new System.Windows.Forms.Padding(2);
            this.btn_Close.Name = "btn_Close";
            this.btn_Close.Size = new System.Drawing.Size(74, 31);
            this.btn_Close.TabIndex = 16;
            this.btn_Close.Text = "Close";
            this.btn_Close.UseVisualStyleBackColor = true;
            this.btn_Close.Visible = false;
            this.btn_Close.Click += new System.EventHandler(this.btn_Close_Click);
            //
            // btn_ShowMore
            //
            this.btn_ShowMore.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btn_ShowMore.Location = new System.Drawing.Point(772, 71);
            this.btn_ShowMore.Margin = new System.Windows.Forms.Padding(2);
            this.btn_ShowMore.Name = "btn_ShowMore";
            this.btn_ShowMore.Size = new System.Drawing.Size(74, 24);
            this.btn_ShowMore.TabIndex = 18;
            this.btn_ShowMore.Text = "Show more";
            this.btn_ShowMore.UseVisualStyleBackColor = true;
            this.btn_ShowMore.Click += new System.EventHandler(this.btn_ShowMore_Click);
            //
            // btn_About
            //
            this.btn_About.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btn_About.Location = new System.Drawing.Point(693, 71);
            this.btn_About.Margin = new System.Windows.Forms.Padding(2);
            this.btn_About.Name = "btn_About";
            this.btn_About.Size = new System.Drawing.Size(74, 24);
            this.btn_About.TabIndex = 17;
            this.btn_About.Text = "About";
            this.btn_About.UseVisualStyleBackColor = true;
            this.btn_About.Click += new System.EventHandler(this.btn_About_Click);
            //
            // label_UpdateCount
            //
            this.label_UpdateCount.BackColor = System.Drawing.SystemColors.Control;
            this.label_UpdateCount.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.label_UpdateCount.Location = new System.Drawing.Point(330, 71);
            this.label_UpdateCount.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.label_UpdateCount.Name = "label_UpdateCount";
            this.label_UpdateCount.SaveBackColor = System.Drawing.SystemColors.Control;
            this.label_UpdateCount.SaveEnabled = true;
            this.label_UpdateCount.Size = new System.Drawing.Size(58, 24);
            this.label_UpdateCount.TabIndex = 15;
            this.label_UpdateCount.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.label_UpdateCount.Visible = false;
            //
            // label_Status
            //
            this.label_Status.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.label_Status.BackColor = System.Drawing.SystemColors.Control;
            this.label_Status.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.label_Status.Location = new System.Drawing.Point(330, 40);
            this.label_Status.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.label_Status.Name = "label_Status";
            this.label_Status.SaveBackColor = System.Drawing.SystemColors.Control;
            this.label_Status.SaveEnabled = true;
            this.label_Status.Size = new System.Drawing.Size(516, 24);
            this.label_Status.TabIndex = 14;
            this.label_Status.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            //
            // textOutControl
            //
            this.textOutControl.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
            | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.textOutControl.BackColor = System.Drawing.SystemColors.Control;
            this.textOutControl.ClearByClick = true;
            this.textOutControl.Font = new System.Drawing.Font("Courier New", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.textOutControl.Location = new System.Drawing.Point(1, 128);
            this.textOutControl.Margin = new System.Windows.Forms.Padding(2);
            this.textOutControl.MaxCharakter = 32000;
            this.textOutControl.Name = "textOutControl";
            this.textOutControl.Size = new System.Drawing.Size(899, 421);
            this.textOutControl.TabIndex = 3;
            //
            // MainForm
            //
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(901, 550);
            this.Controls.Add(this.btn_About);
            this.Controls.Add(this.btn_ShowMore);
            this.Controls.Add(this.btn_Close);
            this.Controls.Add(this.label_UpdateCount);
            this.Controls.Add(this.label_Status);
            this.Controls.Add(this.btn_Cancel);
            this.Controls.Add(this.btn_Update);
            this.Controls.Add(this.progressBar);
            this.Controls.Add(this.label_ConnectionState);
            this.Controls.Add(this.textOutControl);
            this.Controls.Add(this.textBox_IpAddress);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.btn_Connect);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Margin = new System.Windows.Forms.Padding(2);
            this.Name = "MainForm";
            this.Text = "SYROVIO - DALI PRO 2 IoT - UpdateTool";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.MainForm_FormClosing);
            this.Load += new System.EventHandler(this.MainForm_Load);
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion
    }
}
