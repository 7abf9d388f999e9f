/*
 * Reboots a device through its REST adapter, then waits a set number of one-second timer ticks
 * before reporting the result. Start runs the reboot call on a BackgroundWorker. If that call
 * succeeds, the worker starts a threading timer, and the timer's callback counts ticks and reports
 * progress. The wait ends when the count is reached or the cancel flag is seen, or when Cancel
 * disposes the timer directly. Either way, the timer is disposed under the lock.
 */
using System;
using System.ComponentModel;
using System.Threading;
using System.Windows.Forms;
using DravaZa;

namespace UpdateTool
{
  //
  // restart of device
  //

  public class UpdateStepDeviceRestart
  {
    /// <summary>
    /// Wait length in one-second ticks. With the default of 240, the wait lasts about four minutes.
    /// </summary>
    public int DelayTime { get => delayTime; set => delayTime = value; }

    private RestDeviceAdapter restDeviceAdapter;
    private BackgroundWorker backgroundWorker;
    private System.Threading.Timer delayTimer;
    private int delayTime = 240;
    private int delayTimeCount;
    private bool flagCancel;
    private UpdateStepResultHandler dlgUpdateStepResult;
    private UpdateStepStateInfoHandler dlgUpdateStepStateInfo;

    public UpdateStepDeviceRestart()
    {
    }

    public bool Start(RestDeviceAdapter parRestDeviceAdapter, UpdateStepResultHandler parDlgUpdateStepResult, UpdateStepStateInfoHandler parDlgUpdateStepStateInfo)
    {
      if (parRestDeviceAdapter == null)
      {
        return false;
      }
      // A non-zero count means a countdown from an earlier Start is still running.
      if (delayTimeCount > 0)
      {
        return false; // we are still in progress 
      }
      restDeviceAdapter = parRestDeviceAdapter;
      dlgUpdateStepResult = parDlgUpdateStepResult;
      dlgUpdateStepStateInfo = parDlgUpdateStepStateInfo;

      backgroundWorker = new BackgroundWorker();
      backgroundWorker.DoWork += new DoWorkEventHandler(DlgBackgroundWorker_DoWork);
      backgroundWorker.WorkerSupportsCancellation = false;
      backgroundWorker.RunWorkerAsync();
      return true;
    }

    public bool Cancel()
    {
      // This flag is read at the next tick. If no timer exists yet, the flag is all that stops a
      // later wait, because DoWork clears it when it starts.
      flagCancel = true; // async stop
      lock (this)
      {
        if (delayTimer != null)
        {
          delayTimer.Dispose();
          // The result is reported as false here, because the timer callback will no longer run to
          // report it.
          delayTimer = null; // if exist, stop delay timer direct
          delayTimeCount = 0;
          if (dlgUpdateStepResult != null)
          {
            dlgUpdateStepResult(false);
          }
          return true;
        }
      }
      return false;
    }

    // private

    private void DlgBackgroundWorker_DoWork(object sender, DoWorkEventArgs e)
    {
      flagCancel = false;
      // A true return leads to the waiting phase. The device is expected not to answer the reboot
      // request.
      if (restDeviceAdapter.DoCallRestPostNoResponse("/api/v1/management/system-reboot", "5000"))
      {
        // => device restart is not answering !!!!
        if (dlgUpdateStepStateInfo != null)
        {
          dlgUpdateStepStateInfo("Device restarted. Wait until rebooted...", "Device restarted. Wait until rebooted...", true, TypeProgressAction.AnyAction, 0);
        }
        // The adapter is invalidated because its connection state is no longer valid once the
        // device goes down.
        restDeviceAdapter.Invalidate();
        // The first tick comes after 1000 ms, then one tick every 1000 ms.
        delayTimer = new System.Threading.Timer(DlgDelayTimer, null, 1000, 1000);
        return;
      }
      // if device is rested ok no answer (=> true)!!!, then for other error the result is false 
      if (dlgUpdateStepStateInfo != null)
      {
        dlgUpdateStepStateInfo("Error: Device restarted not possible", "Error: Device restarted not possible", false, TypeProgressAction.Noting, 0);
      }
      if (dlgUpdateStepResult != null)
      {
        dlgUpdateStepResult(false);
      }
    }

    private void DlgDelayTimer(Object state)
    {
      delayTimeCount++;
      if (dlgUpdateStepStateInfo != null)
      {
        // Progress is in thousandths. With delayTime 240, tick 120 gives 500 and tick 240 gives
        // 1000.
        int pos = (delayTimeCount * 1000) / delayTime;
        dlgUpdateStepStateInfo(null, null, true, TypeProgressAction.Value, pos);
      }
      if ((delayTimeCount >= delayTime) || (flagCancel == true))
      {
        // delay done 
        lock (this)
        {
          if (delayTimer != null)
          {
            delayTimer.Dispose();
            delayTimer = null;
          }
        }
        delayTimeCount = 0;
        // For this one fixed address, the user must confirm that the connection is back before the
        // result is reported.
        if (restDeviceAdapter.IpAddress == "192.168.8.1")
        {
          MessageBox.Show("Has the connection to the controller been restored?", "Connection", MessageBoxButtons.OK);
        }
        if (dlgUpdateStepResult != null)
        {
          // The result is true only when the full wait ran out without a cancel.
          dlgUpdateStepResult(!flagCancel);
        }
        flagCancel = false;
      }
    }
  }
}
