/*
 * Checks that the device can be reached, retrying on a timer, then reads the controller clock and
 * corrects it once if it is far off, and finally fetches a component list and parses it into
 * componentList. Start runs DlgTryConnect on a BackgroundWorker. Each later stage is reached in
 * one of two ways: directly, when a REST call returns Ok at once, or through the handler passed
 * with the call when it returns Wait. A clock correction loops back into DlgTryConnect, so the
 * connection check and the clock read run again under the same start time and trial count. Success
 * or failure goes to dlgUpdateStepResult and progress text goes to dlgUpdateStepStateInfo. Cancel
 * and the retry path share flagCancel and delayTimer.
 */
using System;
using System.IO;
using System.Threading;
using DravaZa;
using Common;

namespace UpdateTool
{
    /// <summary>
    /// One instance holds the state of a run. Start resets the cancel flag, the start time and the
    /// trial count, but it does not reset componentList or flagFixTime.
    /// </summary>
    public class UpdateStepGetSnapList {

        RestDeviceAdapter           restDeviceAdapter;
        System.ComponentModel.BackgroundWorker backgroundWorker;
        UpdateStepResultHandler     dlgUpdateStepResult;
        UpdateStepStateInfoHandler  dlgUpdateStepStateInfo;
        /// <summary>
        /// Overall limit in seconds, counted from timeStart. Once it has passed, the next failed
        /// connection check ends the step.
        /// </summary>
        int                         timeOut;

        /// <summary>
        /// One-shot timer that re-enters DlgTryConnect after a failed check. It is null when no
        /// retry is pending, and it is disposed under lock(this) both when it fires and by Cancel.
        /// </summary>
        System.Threading.Timer      delayTimer = null;
        DateTime                    timeStart;
        /// <summary>
        /// Local time taken just before the system-settings request. It is the reference the
        /// controller clock is compared against.
        /// </summary>
        DateTime                    currentDateTime = DateTime.MinValue;
        /// <summary>
        /// Set by Cancel and read by DlgTryConnect at entry and again before it counts a failed
        /// trial. Start clears it.
        /// </summary>
        bool                        flagCancel;
        /// <summary>
        /// Number of failed connection checks since Start. It is not reset by the reconnect that
        /// follows a clock correction.
        /// </summary>
        int                         connectionTrials;
        /// <summary>
        /// The initial 10 is replaced by the value passed to Start.
        /// </summary>
        int                         connectionTrialsMax = 10;
        /// <summary>
        /// Filled by DlgUpdateComponentsList from the snaps-list response. It is public so the
        /// caller can read it after a true result.
        /// </summary>
        public ComponentList        componentList = new ComponentList();
        /// <summary>
        /// Set by the first clock correction. If the clock is still out of range on the following
        /// read, the step fails instead of patching again.
        /// </summary>
        bool                        flagFixTime = false;

        //-----------------------------------------------------------------------------------------------------------
        public bool Start(RestDeviceAdapter parRestDeviceAdapter, UpdateStepResultHandler parDlgUpdateStepResult, UpdateStepStateInfoHandler parDlgUpdateStepStateInfo, int parTimeOut, int parConnectionTrialsMax) {
            // A null adapter rejects the call before any state changes, so no worker starts and no
            // delegate is called.
            if (parRestDeviceAdapter == null) {
                return false;
            }
            this.flagCancel = false;
            this.restDeviceAdapter = parRestDeviceAdapter;
            this.dlgUpdateStepResult = parDlgUpdateStepResult;
            this.dlgUpdateStepStateInfo = parDlgUpdateStepStateInfo;
            this.timeOut = parTimeOut;
            this.connectionTrialsMax = parConnectionTrialsMax;
            // timeStart and connectionTrials bound every retry of this run, including the
            // reconnect after a clock correction.
            this.timeStart = DateTime.Now;
            this.connectionTrials = 0;

            // The worker only hosts the first DlgTryConnect call. Later retries run on thread-pool
            // timer callbacks and REST handlers, so cancellation goes through flagCancel and not
            // through the worker.
            this.backgroundWorker = new System.ComponentModel.BackgroundWorker();
            this.backgroundWorker.DoWork += new System.ComponentModel.DoWorkEventHandler(this.DlgBackgroundWorker_DoWork);
            this.backgroundWorker.WorkerSupportsCancellation = false;
            this.backgroundWorker.RunWorkerAsync();

            return true;
        }

        //-----------------------------------------------------------------------------------------------------------
        public bool Cancel() {
            // Returns true when something was stopped: either the adapter reports a cancelled
            // request or a pending retry timer was disposed.
            bool flagResult = false;
            // The flag is set first, so any DlgTryConnect that reaches its cancel checks
            // afterwards stops without scheduling another retry.
            flagCancel = true;

            if (restDeviceAdapter != null) {
                if (restDeviceAdapter.CancelRequest() == true) {
                    flagResult = true;
                }
            }

            // Locking on this matches DlgTryConnect, so only one of the two disposes the timer and
            // clears the field.
            lock (this) {
                if (delayTimer != null) {
                    delayTimer.Dispose();
                    delayTimer = null;
                    flagResult = true;
                }
            }
            return flagResult;
        }

        //-----------------------------------------------------------------------------------------------------------
        private void DlgBackgroundWorker_DoWork(object sender, System.ComponentModel.DoWorkEventArgs e) {
            // The null argument fills the timer-state parameter, which DlgTryConnect does not use.
            DlgTryConnect(null);
        }

        //-----------------------------------------------------------------------------------------------------------
        private void DlgTryConnect(Object state) {
            // Records that the device was disconnected on entry. "Connected" is announced only
            // after such a wait, not when the link was already up.
            bool flagWaitState = false;

            // When entered from the timer, this releases the one-shot timer that has just fired.
            // On the first call the field is normally null.
            lock (this) {
                if (delayTimer != null) {
                    delayTimer.Dispose();
                    delayTimer = null;
                }
            }

            if (this.flagCancel == true) {
                if (this.dlgUpdateStepStateInfo != null) {
                    this.dlgUpdateStepStateInfo("Try to connect canceled", "Cancel", false, TypeProgressAction.Cancel, 0);
                }
                return;
            }

            if (restDeviceAdapter.IsConnected() == false) {
                flagWaitState = true;

                if (dlgUpdateStepStateInfo != null) {
                    string sInfo = "Try to connect to " + restDeviceAdapter.IpAddress + " ...";
                    dlgUpdateStepStateInfo(sInfo, sInfo , false, TypeProgressAction.AnyAction, 0);
                }
            }

            // On failure, the overall timeout is checked before cancel and before the trial count.
            // Example: with timeOut 60, connectionTrialsMax 10 and checks 10 s apart (ignoring
            // check duration), the check near 70 s finds more than 60 s elapsed and fails after
            // only seven trials were counted.
            if (restDeviceAdapter.CheckConnection() == false) {

                if (DateTime.Now.Subtract(timeStart).TotalSeconds > this.timeOut) {
                    if (dlgUpdateStepStateInfo != null) {
                        dlgUpdateStepStateInfo("Connection not possible", "Connection not possible", false, TypeProgressAction.NoAction, 0);
                    }
                    if (this.dlgUpdateStepResult != null) {
                        this.dlgUpdateStepResult(false);
                    }
                    return;
                }

                if (this.flagCancel == true) {
                    if (this.dlgUpdateStepStateInfo != null) {
                        this.dlgUpdateStepStateInfo("Connection not possible", "Cancel", false, TypeProgressAction.NoAction, 0);
                    }
                    return;
                }

                // Counts only failures not ended by timeout or cancel. With connectionTrialsMax
                // 10, the tenth such failure ends the step; with 0 or 1, the first one does.
                this.connectionTrials++;
                if (this.connectionTrials >= this.connectionTrialsMax)  {
                    if (this.dlgUpdateStepStateInfo != null) {
                        this.dlgUpdateStepStateInfo("Connection not possible - Wrong password?", "Connection not possible - Wrong password?", false, TypeProgressAction.NoAction, 0);
                    }
                    if (this.dlgUpdateStepResult != null) {
                        this.dlgUpdateStepResult(false);
                    }
                    return;
                }

                if (dlgUpdateStepStateInfo != null) {
                    dlgUpdateStepStateInfo("Wait...", "Wait...", false, TypeProgressAction.AnyAction, 0);
                }
                // Schedules a single retry after 10 s; the Infinite period stops it from
                // repeating. DlgTryConnect then runs on a thread-pool thread and disposes this
                // timer on entry.
                delayTimer = new System.Threading.Timer(this.DlgTryConnect, null, 10000, System.Threading.Timeout.Infinite);
            }
            else {
                if (flagWaitState == true) {
                    if (dlgUpdateStepStateInfo != null) {
                        dlgUpdateStepStateInfo("Connected", "Connected", true, TypeProgressAction.Noting, 0);
                    }
                }
                // The clock is read after every successful connection check, including the one
                // that follows a correction.
                this.GetDateTime();
            }
        }

        //-----------------------------------------------------------------------------------------------------------
        private void GetDateTime() {
            // The connection is checked again before the request. If it has dropped since
            // DlgTryConnect, the step fails without any state text.
            if (restDeviceAdapter.CheckConnection() == true) {
                // Taken before the request is sent, so the drift includes any delay before the
                // controller answers.
                this.currentDateTime = DateTime.Now;

                RestDeviceResult rdResult = restDeviceAdapter.DoCallRestGet("/api/v1/management/system-settings", "5000", RestDeviceAdapter.conCompression_GZip, DlgRestDeviceResultSystemSettings);
                // On Wait nothing more happens here, and the handler passed with the call is left
                // to continue the step. On Ok the same handler is called directly on this thread.
                switch (rdResult.result) {
                    case RestDeviceResult.TypeResult.Wait: {
                            break;
                        }
                    case RestDeviceResult.TypeResult.Error: {
                            if (dlgUpdateStepStateInfo != null) {
                                dlgUpdateStepStateInfo("Controller date/time can not be get", "Controller date/time can not be get", false, TypeProgressAction.Noting, 0);
                            }
                            if (dlgUpdateStepResult != null) {
                                dlgUpdateStepResult(false);
                            }
                            break;
                        }
                    case RestDeviceResult.TypeResult.Ok: {
                            DlgRestDeviceResultSystemSettings(rdResult);
                            break;
                        }
                }
            }
            else if (dlgUpdateStepResult != null) {
                dlgUpdateStepResult(false);
            }
        }

        //-----------------------------------------------------------------------------------------------------------
        public void DlgRestDeviceResultSystemSettings(RestDeviceResult parRestDeviceResult) {
            if (parRestDeviceResult != null) {
                if (parRestDeviceResult.httpStatusCode == 200) {
                    if (parRestDeviceResult.bodyAsJsonItem != null) {
                        string sTimeOnController;
                        JsonItem jGeneralSettings = parRestDeviceResult.bodyAsJsonItem.GetPropertySubJson("generalSettings");
                        if (jGeneralSettings != null) {
                            sTimeOnController = jGeneralSettings.GetPropertyString("dateTime");
                            if ((sTimeOnController != null) && (sTimeOnController != string.Empty) && (sTimeOnController.Contains("UTC") == true)) {
                                // A value ending "12:00:00 UTC" becomes "12:00:00 Z". The Z suffix
                                // makes DateTime.Parse read it as UTC and return local time, so it
                                // can be compared with currentDateTime.
                                sTimeOnController = sTimeOnController.Replace("UTC", "");
                                sTimeOnController += "Z";
                                DateTime dtTimeOnController = DateTime.Parse(sTimeOnController);
                                // Reformatted only for display, using the current culture's short
                                // date and long time formats.
                                sTimeOnController = dtTimeOnController.ToShortDateString() + ", " + dtTimeOnController.ToLongTimeString();
                                if (dlgUpdateStepStateInfo != null) {
                                    dlgUpdateStepStateInfo("Time on the controller: " + sTimeOnController, "Time on the controller: " + sTimeOnController, true, TypeProgressAction.AnyAction, 0);
                                }

                                // Positive when the controller is ahead of the local clock.
                                TimeSpan ts = dtTimeOnController.Subtract(currentDateTime);
                                // Allowed drift is 200 minutes either way. Example: local 10:00
                                // and controller 13:30 give 210 minutes, so the clock is
                                // corrected; 13:10 gives 190, and the flow moves on to the
                                // component list.
                                if ((ts.TotalMinutes > 200) || (ts.TotalMinutes < -200)) {
                                    if (flagFixTime == false) {
                                        flagFixTime = true;
                                        UpdateControllerTime();
                                    }
                                    else {
                                        if (dlgUpdateStepStateInfo != null) {
                                            dlgUpdateStepStateInfo("Error: Set time on the controller not possible.", "Error: Set time on the controller not possible.", false, TypeProgressAction.Error, 0);
                                        }
                                        if (dlgUpdateStepResult != null) {
                                            dlgUpdateStepResult(false);
                                        }
                                    }
                                }
                                else {
                                    this.GetFullComponentsList();
                                }
                            }
                            else if (dlgUpdateStepResult != null) {
                                dlgUpdateStepResult(false);
                            }
                        }
                        else if (dlgUpdateStepResult != null) {
                            dlgUpdateStepResult(false);
                        }
                    }
                    else {
                        if (dlgUpdateStepStateInfo != null) {
                            dlgUpdateStepStateInfo("Error: Read current time not possible", "Error: Read current time not possible", false, TypeProgressAction.Error, 0);
                        }
                        if (dlgUpdateStepResult != null) {
                            dlgUpdateStepResult(false);
                        }
                    }
                } else {
                    if (dlgUpdateStepStateInfo != null) {
                        dlgUpdateStepStateInfo("Error: Read current time not possible", "Error: Read current time not possible", false, TypeProgressAction.Error, 0);
                    }
                    if (dlgUpdateStepResult != null) {
                        dlgUpdateStepResult(false);
                    }
                }
            }
        }

        //-----------------------------------------------------------------------------------------------------------
        public void UpdateControllerTime() {
            // Sends the PC's current time as UTC, in the "yyyy-MM-dd HH:mm:ss UTC" form that the
            // read path parses. It also marks the assignment as manual and switches NTP sync off,
            // all nested under generalSettings.
            DateTime dt = DateTime.Now;
            dt = dt.ToUniversalTime();
            // The quoted literals keep "-", ":" and " UTC" fixed, whatever separators the current
            // culture uses.
            string sDateTime = dt.ToString("yyyy'-'MM'-'dd' 'HH':'mm':'ss' UTC'");

            JsonItem sysDateTime = new JsonItem();
            sysDateTime.BuildAddProperty("dateTime", sDateTime);
            sysDateTime.BuildAddProperty("dateTimeAssignment", "manual");
            sysDateTime.BuildAddProperty("dateTimeIsSynchronizedToNtp", false);

            JsonItem body = new JsonItem();
            body.BuildAddProperty("generalSettings", sysDateTime);

            if (body.IsEmpty() == false) {
                // A result of Wait or Ok is handled as in GetDateTime, here with
                // DlgUpdateControllerTime as the handler.
                RestDeviceResult rdResult = restDeviceAdapter.DoCallRestPatch("/api/v1/management/system-settings", "5000", body, RestDeviceAdapter.conCompression_GZip, DlgUpdateControllerTime);
                switch (rdResult.result) {
                    case RestDeviceResult.TypeResult.Wait: {
                            break;
                        }
                    case RestDeviceResult.TypeResult.Error: {
                            if (dlgUpdateStepStateInfo != null) {
                                dlgUpdateStepStateInfo("Set controller time not possible", "Set controller time not possible", false, TypeProgressAction.NoAction, 0);
                            }
                            if (dlgUpdateStepResult != null) {
                                dlgUpdateStepResult(false);
                            }
                            break;
                        }
                    case RestDeviceResult.TypeResult.Ok: {
                            DlgUpdateControllerTime(rdResult);
                            break;
                        }
                }
            }
        }


        //-----------------------------------------------------------------------------------------------------------
        public void DlgUpdateControllerTime(RestDeviceResult parRestDeviceResult) {
            // Success is judged only by result Ok, not by the HTTP status.
            if ((parRestDeviceResult != null) && (parRestDeviceResult.result == RestDeviceResult.TypeResult.Ok)) {

                if (dlgUpdateStepStateInfo != null) {
                    dlgUpdateStepStateInfo("Controller time corrected", "Controller time corrected", true, TypeProgressAction.AnyAction, 0);
                }

                // After Invalidate, DlgTryConnect restarts from the connection check under the
                // same timeStart and trial count. The reconnect and the second clock read
                // therefore still count against the original budget.
                restDeviceAdapter.Invalidate();
                DlgTryConnect(null);
            }
            else {
                if (dlgUpdateStepStateInfo != null) {
                    dlgUpdateStepStateInfo("Set controller time not possible", "Set controller time not possible", false, TypeProgressAction.NoAction, 0);
                }
                if (dlgUpdateStepResult != null) {
                    dlgUpdateStepResult(false);
                }
            }
        }

        //-----------------------------------------------------------------------------------------------------------
        public void GetFullComponentsList() {

            // The text is shown before the connection check, so it appears even when the step then
            // fails.
            if (dlgUpdateStepStateInfo != null) {
                dlgUpdateStepStateInfo("Get component list...", "Analyse device state", true, TypeProgressAction.AnyAction, 0);
            }
            if (restDeviceAdapter.CheckConnection() == true) {
                // Wait and Ok are handled as in GetDateTime, with DlgUpdateComponentsList as the
                // handler.
                RestDeviceResult rdResult = restDeviceAdapter.DoCallRestGet("/api/v1/about-system/snaps-list", "5000", RestDeviceAdapter.conCompression_GZip, DlgUpdateComponentsList);
                switch (rdResult.result) {
                    case RestDeviceResult.TypeResult.Wait: {
                            break;
                        }
                    case RestDeviceResult.TypeResult.Error: {
                            if (dlgUpdateStepStateInfo != null) {
                                dlgUpdateStepStateInfo("Error: Full components list can not be get", "Error get device state", false, TypeProgressAction.NoAction, 0);
                            }
                            if (dlgUpdateStepResult != null) {
                                dlgUpdateStepResult(false);
                            }
                            break;
                        }
                    case RestDeviceResult.TypeResult.Ok: {
                            DlgUpdateComponentsList(rdResult);
                            break;
                        }
                }
            }
            else if (dlgUpdateStepResult != null) {
                dlgUpdateStepResult(false);
            }
        }

        //-----------------------------------------------------------------------------------------------------------
        public void DlgUpdateComponentsList(RestDeviceResult parRestDeviceResult) {
            if (parRestDeviceResult != null) {
                if (parRestDeviceResult.httpStatusCode == 200) {
                    // The list is accepted only as a binary file body, decoded as UTF-8. A 200
                    // answer with any other body fails the step without state text.
                    if ((parRestDeviceResult.typeBody == RestDeviceResult.TypeBody.File) && (parRestDeviceResult.bodyAsBinary != null)) {
                        string sResult = System.Text.Encoding.UTF8.GetString(parRestDeviceResult.bodyAsBinary);
                        // Removes a fixed prefix from each listed component name and appends six
                        // spaces before parsing. Names not listed here reach Parse unchanged.
                        sResult = sResult.Replace("syrovio-dp2i-avahi", "dp2i-avahi      ");
                        sResult = sResult.Replace("syrovio-dp2i-bizlog", "dp2i-bizlog      ");
                        sResult = sResult.Replace("syrovio-dp2i-ctrl-eol", "dp2i-ctrl-eol      ");
                        sResult = sResult.Replace("syrovio-dp2i-dispatcher", "dp2i-dispatcher      ");
                        sResult = sResult.Replace("syrovio-dp2i-gadget", "dp2i-gadget      ");
                        sResult = sResult.Replace("syrovio-dp2i-gw3engine", "dp2i-gw3engine      ");
                        sResult = sResult.Replace("syrovio-dp2i-mongodb", "dp2i-mongodb      ");
                        sResult = sResult.Replace("syrovio-dp2i-mosquitto", "dp2i-mosquitto      ");
                        sResult = sResult.Replace("syrovio-dp2i-mqtt-auth", "dp2i-mqtt-auth      ");
                        sResult = sResult.Replace("syrovio-dp2i-nginx", "dp2i-nginx      ");
                        sResult = sResult.Replace("syrovio-dp2i-updater", "dp2i-updater      ");
                        sResult = sResult.Replace("syrovio-dp2i-webui", "dp2i-webui      ");
                        sResult = sResult.Replace("syrovio-brandstore", "brandstore      ");

                        // Success is reported as soon as Parse returns.
                        componentList.Parse(sResult);
                        if (dlgUpdateStepResult != null) {
                            dlgUpdateStepResult(true);
                        }
                    } else {
                        if (dlgUpdateStepResult != null) {
                            dlgUpdateStepResult(false);
                        }
                    }
                }else {
                    // Any non-200 status fails the step.
                    if (dlgUpdateStepStateInfo != null) {
                        dlgUpdateStepStateInfo("Error: Read current time not possible", "Error: Read current time not possible", false, TypeProgressAction.Error, 0);
                    }
                    if (dlgUpdateStepResult != null) {
                        dlgUpdateStepResult(false);
                    }
                }
            }
        }
        //-----------------------------------------------------------------------------------------------------------
    }
}
