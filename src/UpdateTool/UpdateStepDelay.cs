/*
 * Waits a given number of seconds on a one-shot thread-pool timer, then reports success to the
 * result callback on that timer thread. The adapter is only checked for null.
 */
using Common;
using DravaZa;

namespace UpdateTool
{
    //***********************************************************************************************************
    /**
    * \brief Warte Timer
    **************************************************************************************************************/
    public class UpdateStepDelay
    {
        private RestDeviceAdapter restDeviceAdapter = null;
        private System.Threading.Timer delayTimer = null;
        private UpdateStepResultHandler dlgUpdateStepResult = null;

        public UpdateStepDelay(RestDeviceAdapter parRestDeviceAdapter)
        {
            restDeviceAdapter = parRestDeviceAdapter;
        }

        public bool Start(UpdateStepResultHandler parDlgUpdateStepResult, int parTimeOut)
        {
            if (restDeviceAdapter == null)
            {
                return false;
            }

            // Zero or negative seconds are rejected before the callback is stored or a timer is
            // started.
            if (parTimeOut <= 0)
            {
                return false;
            }

            dlgUpdateStepResult = parDlgUpdateStepResult;

            // Seconds become milliseconds, and a period of -1 fires once, e.g. 30 gives one call
            // after 30000 ms.
            delayTimer = new System.Threading.Timer(DlgDelayTimer, null, parTimeOut * 1000, -1);

            return true;
        }

        private void DlgDelayTimer(object state)
        {
            // The timer has fired and won't repeat, so it is released before the result is
            // reported.
            if (delayTimer != null)
            {
                delayTimer.Dispose();
                delayTimer = null;
            }

            if (dlgUpdateStepResult != null)
            {
                dlgUpdateStepResult(true);
            }
        }

    }
}
