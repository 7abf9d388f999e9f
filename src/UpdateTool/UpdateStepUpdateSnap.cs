/*
 * Installs an update file on the device. It reads the file from the application's folder, uploads
 * it as multipart form data and triggers the update with a PUT. It then polls progress on a 4 s
 * one-shot timer until progress reaches 100, the time limit passes or Cancel is called. Start
 * hands the first stage to a BackgroundWorker, and later stages run directly on Ok or through the
 * handler passed with the call on Wait. Cancel, the timer callback and the progress handler share
 * checkProgressTimer, flagCancel, flagShowError and lastProgress.
 */
using System;
using System.IO;
using System.Reflection;
using System.Threading;
using DravaZa;
using Common;

namespace UpdateTool
{
    public class UpdateStepUpdateSnap {
        RestDeviceAdapter           restDeviceAdapter;
        System.ComponentModel.BackgroundWorker backgroundWorker;
        UpdateStepResultHandler     dlgUpdateStepResult;
        UpdateStepStateInfoHandler  dlgUpdateStepStateInfo;

        string                      fileName = string.Empty;
        /// <summary>
        /// Polling timer, created anew for every poll. It is disposed under lock(this) by its own
        /// callback and by Cancel.
        /// </summary>
        System.Threading.Timer      checkProgressTimer = null;
        /// <summary>
        /// Limit in seconds counted from Start. A value of 0 or less means no time limit and no
        /// per-mille progress.
        /// </summary>
        int                         timeOut;
        System.DateTime             timeStart;
        /// <summary>
        /// Last progress value shown, -1 before any answer, so each distinct value is shown only
        /// once.
        /// </summary>
        int                         lastProgress = -1;
        /// <summary>
        /// When set, the device is never asked for progress; the timer keeps re-arming until the
        /// time limit passes or Cancel is called.
        /// </summary>
        bool flagNoProgress;
        /// <summary>
        /// Set by the first error the device reports. It limits the error text to one showing and
        /// makes a later timeout report false.
        /// </summary>
        bool                        flagShowError;
        bool                        flagCancel;

        //-----------------------------------------------------------------------------------------------------------
        public bool Start(RestDeviceAdapter parRestDeviceAdapter, UpdateStepResultHandler parDlgUpdateStepResult, UpdateStepStateInfoHandler parDlgUpdateStepStateInfo, string parFileName, int parTimeOut, bool parFlagNoProgress) {
            if (parRestDeviceAdapter == null) {
                return false;
            }
            // A null or empty file name is rejected before any state is stored.
            if (string.IsNullOrEmpty(parFileName) == true) {
                return false;
            }
            this.restDeviceAdapter = parRestDeviceAdapter;
            this.dlgUpdateStepResult = parDlgUpdateStepResult;
            this.dlgUpdateStepStateInfo = parDlgUpdateStepStateInfo;
            this.fileName = parFileName;
            this.timeOut = parTimeOut;
            this.flagNoProgress = parFlagNoProgress;
            // Taken here, so upload and trigger time also count against timeOut.
            this.timeStart = System.DateTime.Now;
            this.lastProgress = -1;
            this.flagShowError = false;

            this.backgroundWorker = new System.ComponentModel.BackgroundWorker();
            this.backgroundWorker.DoWork += new System.ComponentModel.DoWorkEventHandler(this.DlgBackgroundWorker_DoWork);
            this.backgroundWorker.WorkerSupportsCancellation = false;
            this.backgroundWorker.RunWorkerAsync();

            return true;
        }

        //-----------------------------------------------------------------------------------------------------------
        public bool Cancel() {
            bool flagResult = false;

            this.flagCancel = true;
            // Returns true if the adapter cancelled a request or a pending poll timer was
            // disposed.
            flagResult = restDeviceAdapter.CancelRequest();

            lock (this) {
                if (checkProgressTimer != null) {
                    checkProgressTimer.Dispose();
                    checkProgressTimer = null;
                    flagResult = true;
                }
            }
            return flagResult;
        }

        //-----------------------------------------------------------------------------------------------------------
        private void DlgBackgroundWorker_DoWork(object sender, System.ComponentModel.DoWorkEventArgs e) {
            // Read Update file into buffer
            string sPathApp = Assembly.GetExecutingAssembly().Location;
            // Path.Combine returns fileName itself when it is an absolute path, so the application
            // folder only applies to relative names.
            sPathApp = Path.GetDirectoryName(sPathApp);
            string sPathFile = string.Empty;
            byte[] buffer = null;
            try {
                sPathFile = Path.Combine(sPathApp, fileName);
                // Any read failure ends the step with false. If Combine itself threw, sPathFile is
                // still empty in the message.
                buffer = File.ReadAllBytes(sPathFile);
            }
            catch {
                if (dlgUpdateStepStateInfo != null) {
                    dlgUpdateStepStateInfo("Error: File " + sPathFile + " can not be read", "Error update file not found", true, TypeProgressAction.NoAction, 0);
                }
                if (dlgUpdateStepResult != null) {
                    dlgUpdateStepResult(false);
                }
                return;
            }

            // Upload file
            if (dlgUpdateStepStateInfo != null) {
                dlgUpdateStepStateInfo("Transfer file...", "Transfer file...", true, TypeProgressAction.AnyAction, 0);
            }

            // The whole file is sent uncompressed in one request. On Wait,
            // DlgRestDeviceResultUpload is left to continue; on Ok it is called directly.
            RestDeviceResult rdResult = restDeviceAdapter.DoCallRestPostMultipartFormData("/updater/v1/upload", "5050", buffer, fileName, RestDeviceAdapter.conCompression_None, DlgRestDeviceResultUpload);

            switch (rdResult.result) {
                case RestDeviceResult.TypeResult.Wait: {
                        break;
                    }
                case RestDeviceResult.TypeResult.Error: {
                        if (dlgUpdateStepStateInfo != null) {
                            dlgUpdateStepStateInfo("Error: File upload", "Error transfer update file", false, TypeProgressAction.NoAction, 0);
                        }
                        if (dlgUpdateStepResult != null) {
                            dlgUpdateStepResult(false);
                        }
                        break;
                    }
                case RestDeviceResult.TypeResult.Ok: {
                        DlgRestDeviceResultUpload(rdResult);
                        break;
                    }
            }
        }

        //-----------------------------------------------------------------------------------------------------------
        public void DlgRestDeviceResultUpload(RestDeviceResult parRestDeviceResult) {
            // After Cancel, only the Cancel state is reported, whatever the answer was.
            if (flagCancel == true) {
                if (dlgUpdateStepStateInfo != null) {
                    dlgUpdateStepStateInfo(null, null, true, TypeProgressAction.Cancel, 0);
                }
                return;
            }
            // A null result reports nothing and ends nothing here.
            if (parRestDeviceResult != null) {
                if (parRestDeviceResult.result == RestDeviceResult.TypeResult.Ok) {
                    if (dlgUpdateStepStateInfo != null) {
                        dlgUpdateStepStateInfo("File uploaded", null, true, TypeProgressAction.Noting, 0);
                    }

                    // Trigger update
                    if (dlgUpdateStepStateInfo != null) {
                        dlgUpdateStepStateInfo("Trigger update...", "Start Update", true, TypeProgressAction.Value, 0);
                    }

                    // The trigger is a PUT without a body. Its answer reaches
                    // DlgRestDeviceResultStartUpdate directly on Ok, or through the handler on
                    // Wait.
                    RestDeviceResult rdResult = restDeviceAdapter.DoCallRestPut("/updater/v1/upload/update", "5050", null, RestDeviceAdapter.conCompression_GZip, this.DlgRestDeviceResultStartUpdate);
                    switch (rdResult.result) {
                        case RestDeviceResult.TypeResult.Wait: {
                                break;
                            }
                        case RestDeviceResult.TypeResult.Error: {
                                if (dlgUpdateStepStateInfo != null) {
                                    dlgUpdateStepStateInfo("Error: Update start not possible", "Error update not possible", false, TypeProgressAction.Noting, 0);
                                }
                                if (dlgUpdateStepResult != null) {
                                    dlgUpdateStepResult(false);
                                }
                                break;
                            }
                        case RestDeviceResult.TypeResult.Ok: {
                                DlgRestDeviceResultStartUpdate(rdResult);
                                break;
                            }
                    }
                }
                else {
                    // Upload file error
                    if (dlgUpdateStepStateInfo != null) {
                        dlgUpdateStepStateInfo("Error: File upload", "Error file transfer", false, TypeProgressAction.Noting, 0);
                    }
                    if (dlgUpdateStepResult != null) {
                        dlgUpdateStepResult(false);
                    }
                }
            }
        }

        //-----------------------------------------------------------------------------------------------------------
        public void DlgRestDeviceResultStartUpdate(RestDeviceResult parRestDeviceResult) {
            if (flagCancel == true) {
                if (dlgUpdateStepStateInfo != null) {
                    dlgUpdateStepStateInfo(null, null, true, TypeProgressAction.Cancel, 0);
                }
                return;
            }
            if ((parRestDeviceResult != null) && (parRestDeviceResult.result == RestDeviceResult.TypeResult.Ok)) {

                // Start update
                if (dlgUpdateStepStateInfo != null) {
                    // The two texts differ only by trailing dots, which mark the no-progress mode.
                    if (flagNoProgress == false) {
                        dlgUpdateStepStateInfo("Update started", "Update started", true, TypeProgressAction.Value, 0);
                    }
                    else {
                        dlgUpdateStepStateInfo("Update started...", "Update started", true, TypeProgressAction.Value, 0);
                    }
                }
                // Polling begins 4 s later on a timer thread, and this call returns without
                // waiting.
                TriggerCheckUpdateTimer();
            } else {
                if (dlgUpdateStepStateInfo != null) {
                    dlgUpdateStepStateInfo("Error: Update start not possible", "Update can not be started", false, TypeProgressAction.NoAction, 0);
                }
                if (dlgUpdateStepResult != null) {
                    dlgUpdateStepResult(false);
                }
            }
        }

        //-----------------------------------------------------------------------------------------------------------
        private void TriggerCheckUpdateTimer() {

            // Each poll gets a new single-shot timer (period Infinite), so each call schedules
            // exactly one callback. The callback disposes the timer before doing any work.
            checkProgressTimer = new System.Threading.Timer(this.DlgCheckProgressTimer, null, 4000, Timeout.Infinite);
        }

        //-----------------------------------------------------------------------------------------------------------
        private void DlgCheckProgressTimer(Object state) {
            // Releases the timer that has just fired, under the same lock Cancel uses, so it is
            // disposed only once.
            lock (this) {
                if (checkProgressTimer != null) {
                    checkProgressTimer.Dispose();
                    checkProgressTimer = null;
                }
            }

            if (this.flagCancel == true) {
                if (this.dlgUpdateStepStateInfo != null) {
                    this.dlgUpdateStepStateInfo(null, null, true, TypeProgressAction.Cancel, 0);
                }
                return;
            }

            bool flagTimerActive = false;
            // With a limit set, each tick reports elapsed time as per mille of timeOut: 30 s
            // elapsed of 120 gives 30000 / 120 = 250. Once past the limit, the step ends with true
            // unless the device reported an error.
            if (this.timeOut > 0) {
                DateTime dtNow = System.DateTime.Now;
                TimeSpan tsDiff = dtNow.Subtract(timeStart);
                if (tsDiff.TotalSeconds <= this.timeOut) {
                    if (this.dlgUpdateStepStateInfo != null) {
                        int i = (int) ((tsDiff.TotalSeconds * 1000) / this.timeOut);
                        this.dlgUpdateStepStateInfo(null, null, true, TypeProgressAction.Value, i);
                    }
                    // Marks that time remains, which lets connection and request errors below
                    // retry instead of failing. With timeOut 0 or less it stays false, and such
                    // errors end the step.
                    flagTimerActive = true;
                }
                else {
                    if (dlgUpdateStepResult != null) {
                        this.dlgUpdateStepResult(flagShowError == false);
                    }
                    return;
                }

            }
            // In no-progress mode the device is not queried and the timer is simply re-armed.
            if (flagNoProgress == false) {
                if (restDeviceAdapter.CheckConnection() == true) {
                    RestDeviceResult rdResult = this.restDeviceAdapter.DoCallRestGet("/updater/v1/upload/progress", "5050", RestDeviceAdapter.conCompression_GZip, DlgRestDeviceResultCheckProgress);
                    // On Wait, DlgRestDeviceResultCheckProgress is left to continue; on Ok it is
                    // called directly.
                    switch (rdResult.result) {
                        case RestDeviceResult.TypeResult.Wait: {
                                break;
                            }
                        case RestDeviceResult.TypeResult.Error: {
                                if (flagTimerActive == true) {
                                    TriggerCheckUpdateTimer();
                                }
                                else {
                                    if (this.dlgUpdateStepResult != null) {
                                        this.dlgUpdateStepResult(false);
                                    }
                                }
                                break;
                            }
                        case RestDeviceResult.TypeResult.Ok: {
                                DlgRestDeviceResultCheckProgress(rdResult);
                                break;
                            }
                    }
                }
                else if (flagTimerActive == true) {
                    TriggerCheckUpdateTimer();
                }
                else if (this.dlgUpdateStepResult != null) {
                    this.dlgUpdateStepResult(false);
                }
            }
            else {
                TriggerCheckUpdateTimer();
            }
        }

        //-----------------------------------------------------------------------------------------------------------
        public void DlgRestDeviceResultCheckProgress(RestDeviceResult parRestDeviceResult) {
            if (flagCancel == true) {
                if (dlgUpdateStepStateInfo != null) {
                    dlgUpdateStepStateInfo(null, null, true, TypeProgressAction.Cancel, 0);
                }
                return;
            }

            // A missing "progress" reads as -1 and a missing "isError" reads as false.
            if ((parRestDeviceResult != null) && (parRestDeviceResult.bodyAsJsonItem != null)) {
                int i = parRestDeviceResult.bodyAsJsonItem.GetPropertyInt("progress", -1);
                string action = parRestDeviceResult.bodyAsJsonItem.GetPropertyString("action");
                bool flagIsError = parRestDeviceResult.bodyAsJsonItem.GetPropertyBool("isError",false);
                string sMessage = parRestDeviceResult.bodyAsJsonItem.GetPropertyString("message");
                
                // A device error is shown once but does not end the step. Polling continues, and
                // with a time limit set the eventual timeout reports false.
                if (flagIsError == true) {
                    if (flagShowError == false) {
                        flagShowError = true;
                        if (this.dlgUpdateStepStateInfo != null) {
                            if (string.IsNullOrEmpty (sMessage) == true) {
                                this.dlgUpdateStepStateInfo("Error: Update error", "Update error", false, TypeProgressAction.Noting, 0);
                            }
                            else {
                                this.dlgUpdateStepStateInfo("Error: Update error " + System.Environment.NewLine + sMessage, "Update error", false, TypeProgressAction.Noting, 0);
                            }
                        }
                    }
                    TriggerCheckUpdateTimer();
                }
                else {

                    // Example: answers of 40, 40, 75, 100 show "Progress 40 %" once, then 75 and
                    // 100, and the 100 ends the step with true. A missing value shows as -1 and
                    // keeps polling.
                    if (this.lastProgress != i) {
                        this.lastProgress = i;
                        string sText = "Progress " + i.ToString() + " %";

                        if (this.dlgUpdateStepStateInfo != null) {
                            this.dlgUpdateStepStateInfo(sText , null, true, TypeProgressAction.Noting, 0);
                        }
                    }

                    // Any value of 100 or more stops polling and reports success.
                    if (i < 100) {
                        TriggerCheckUpdateTimer();
                    }
                    else {

                        if (dlgUpdateStepResult != null) {
                            dlgUpdateStepResult(true);
                        }
                    }
                }
            }
            else {
                // A null result or missing body only shows text and keeps polling; it never fails
                // the step by itself.
                if (this.dlgUpdateStepStateInfo != null) {
                    this.dlgUpdateStepStateInfo("Error: Get progress not possible", null, false, TypeProgressAction.Noting, 0);
                }
                TriggerCheckUpdateTimer();
            }
        }
    }
}
