/*
 * Changes the device's update schedule with a single PATCH of softwareSettings.updateSchedule, run
 * on a BackgroundWorker that Start launches. The value sent depends on autoUpdate, which the
 * worker reads when it builds the request, so AutoUpdate has to be set before Start.
 * DlgRestDeviceChangeSettings turns the answer into state text and a true or false result. Cancel
 * sets a flag that makes that handler report a cancel instead.
 */
using DravaZa;
using Common;

namespace UpdateTool
{
    public class UpdateStepSetAutoUpdate
    {
        RestDeviceAdapter           restDeviceAdapter;
        System.ComponentModel.BackgroundWorker backgroundWorker;
        bool                        flagCancel;
        UpdateStepResultHandler     dlgUpdateStepResult;
        UpdateStepStateInfoHandler  dlgUpdateStepStateInfo;
        /// <summary>
        /// True sends "default" and false sends "managed". The same flag also chooses the enable or
        /// disable wording of every message.
        /// </summary>
        bool                        autoUpdate = true;

        //-----------------------------------------------------------------------------------------------------------
        public bool Start(RestDeviceAdapter parRestDeviceAdapter, UpdateStepResultHandler parDlgUpdateStepResult, UpdateStepStateInfoHandler parDlgUpdateStepStateInfo) {
            // A null adapter rejects the call, so no worker starts and no delegate is called.
            if (parRestDeviceAdapter == null) {
                return false;
            }

            this.restDeviceAdapter = parRestDeviceAdapter;
            this.dlgUpdateStepResult = parDlgUpdateStepResult;
            this.dlgUpdateStepStateInfo = parDlgUpdateStepStateInfo;

            this.backgroundWorker = new System.ComponentModel.BackgroundWorker();
            this.backgroundWorker.DoWork += new System.ComponentModel.DoWorkEventHandler(this.DlgBackgroundWorker_DoWork);
            this.backgroundWorker.WorkerSupportsCancellation = false;
            this.backgroundWorker.RunWorkerAsync();

            return true;
        }

        //-----------------------------------------------------------------------------------------------------------
        public bool Cancel() {
            // The flag is checked only in the result handler, and nothing is undone on the device
            // here. The return value is whatever the adapter's CancelRequest reports.
            this.flagCancel = true;
            return this.restDeviceAdapter.CancelRequest();
        }

        //-----------------------------------------------------------------------------------------------------------
        private void DlgBackgroundWorker_DoWork(object sender, System.ComponentModel.DoWorkEventArgs e)
        {
            JsonItem body = new JsonItem();
            JsonItem jSoftwareSettings = new JsonItem();

            if (autoUpdate == true) {
                jSoftwareSettings.BuildAddProperty("updateSchedule", "default");
            } else {
                jSoftwareSettings.BuildAddProperty("updateSchedule", "managed");
            }

            body.BuildAddProperty("softwareSettings", jSoftwareSettings);
            RestDeviceResult rdResult = restDeviceAdapter.DoCallRestPatch("/api/v1/management/system-settings", "5000", body, RestDeviceAdapter.conCompression_GZip, DlgRestDeviceChangeSettings);

            // Ok and Error both go to the handler, which decides by result. On Wait, the handler
            // passed with the call is left to continue.
            switch (rdResult.result) {
                case RestDeviceResult.TypeResult.Wait: {
                        break;
                    }
                case RestDeviceResult.TypeResult.Ok: {
                        DlgRestDeviceChangeSettings(rdResult);
                        break;
                    }
                case RestDeviceResult.TypeResult.Error: {
                        DlgRestDeviceChangeSettings(rdResult);
                        break;
                    }
            }
        }

        //-----------------------------------------------------------------------------------------------------------
        public void DlgRestDeviceChangeSettings(RestDeviceResult parRestDeviceResult) {
            // Cancel overrides the answer: even a successful patch then reports only the Cancel
            // state and no result.
            if (this.flagCancel == true) {
                if (this.dlgUpdateStepStateInfo != null) {
                    this.dlgUpdateStepStateInfo(null, null, true, TypeProgressAction.Cancel, 0);
                }
                return;
            }

            // Success is judged only by result Ok, not by the HTTP status.
            if ((parRestDeviceResult != null) && (parRestDeviceResult.result == RestDeviceResult.TypeResult.Ok)) {
                if (this.dlgUpdateStepStateInfo != null) {
                    if (autoUpdate == true) {
                        this.dlgUpdateStepStateInfo("Enable auto update", "Enable auto update", true, TypeProgressAction.Value, 0);
                    } else {
                        this.dlgUpdateStepStateInfo("Disable auto update", "Disable auto update", true, TypeProgressAction.Value, 0);
                    }
                }
                if (this.dlgUpdateStepResult != null) {
                    this.dlgUpdateStepResult(true);
                }
            }
            else {
                if (this.dlgUpdateStepStateInfo != null) {
                    if (autoUpdate == true) {
                        this.dlgUpdateStepStateInfo("Error: Enable auto update not possible", "Auto update can not be enabled", false, TypeProgressAction.NoAction, 0);
                    } else {
                        this.dlgUpdateStepStateInfo("Error: Disable auto update not possible", "Auto update can not be disabled", false, TypeProgressAction.NoAction, 0);
                    }
                }
                if (this.dlgUpdateStepResult != null) {
                    this.dlgUpdateStepResult(false);
                }
            }
        }

        public bool AutoUpdate {
            get {
                return this.autoUpdate;
            }
            set {
                this.autoUpdate = value;
            }
        }
    }
}
