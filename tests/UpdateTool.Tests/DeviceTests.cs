// Each test runs the update steps the way MainForm joins them, against a device stand-in that the
// test command starts on 127.0.0.1: 5443 (clock 300 minutes off, users admin and viewer), 5444 and 5445.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Threading;
using Common;
using DravaZa;
using UpdateTool;
using Xunit;

public class DeviceTests
{
    // What a step reported: its result (null while it runs) and its state texts.
    class Report
    {
        /// <summary>
        /// Stays null until the step calls Result, so Wait can tell a running step from a finished
        /// one.
        /// </summary>
        public bool? result;
        public readonly List<string> texts = new List<string>();
        public readonly List<TypeProgressAction> actions = new List<TypeProgressAction>();
        public UpdateStepResultHandler Result => r => { lock (this) result = r; };
        /// <summary>
        /// Every action is kept, but a text only when it is non-null, so texts holds just the shown
        /// messages in order; the status, connect and value arguments are dropped.
        /// </summary>
        public UpdateStepStateInfoHandler Info => (text, status, connect, action, value) =>
        {
            lock (this) { if (text != null) texts.Add(text); actions.Add(action); }
        };
        /// <summary>
        /// Polls every 100 ms, up to seconds × 10 times, so Wait(30) gives the step about 30 s; if
        /// no result came, Assert.NotNull fails the test instead of returning.
        /// </summary>
        public bool Wait(int seconds)
        {
            for (int i = 0; i < seconds * 10 && result == null; i++) Thread.Sleep(100);
            Assert.NotNull(result);
            return result.Value;
        }
    }

    /// <summary>
    /// Each call gives a new adapter with its own login, so a test that needs a second, separate
    /// session just calls Device again.
    /// </summary>
    static RestDeviceAdapter Device(int port, string user = "admin", string password = "admin") =>
        new RestDeviceAdapter(user, password, "127.0.0.1:" + port, null) { RestTimeOut = 5000 };

    /// <summary>
    /// Reads the TargetList.json next to the UpdateTool assembly; 1 is the lowest accepted file
    /// version (RulesTests shows a version-1 file refused when 2 is passed), and entry errors go to
    /// a discarded StringBuilder.
    /// </summary>
    static ComponentTarget TargetList()
    {
        var target = new ComponentTarget();
        Assert.True(target.ReadJsonFile(Path.Combine(Path.GetDirectoryName(typeof(MainForm).Assembly.Location), "TargetList.json"), 1, new StringBuilder()));
        return target;
    }

    /// <summary>
    /// Start only says whether the step began; the outcome comes later through report, so callers
    /// follow with report.Wait. Passing an earlier step reuses its componentList and whatever else
    /// it kept, and trials above 1 are used where the device is expected to be away for a while.
    /// </summary>
    static UpdateStepGetSnapList Connect(RestDeviceAdapter device, Report report, int trials = 1, UpdateStepGetSnapList step = null)
    {
        step = step ?? new UpdateStepGetSnapList();
        Assert.True(step.Start(device, report.Result, report.Info, 300, trials));
        return step;
    }

    [Fact]
    public void Connect_CorrectsTheClockAndListsTheNeededUpdates()
    {
        var report = new Report();
        var step = Connect(Device(5443), report);
        Assert.True(report.Wait(30));
        Assert.Contains("Controller time corrected", report.texts);
        Assert.Equal(2, report.texts.FindAll(t => t.StartsWith("Time on the controller")).Count);
        Assert.NotNull(step.componentList.GetItemByName("dp2i-updater"));
        // The names and their order come from comparing the device's snap list with the shipped
        // target list, so a change to either file changes this array.
        Assert.Equal(new[] { "dp2i-updater", "dp2i-gw3engine", "dp2i-webui" }, step.componentList.CalculateUpdateList(TargetList()));

        // The clock goes off again (set by a new adapter's first call); a second correction is not tried.
        var settings = new JsonItem();
        settings.BuildAddProperty("dateTime", DateTime.UtcNow.AddMinutes(300).ToString("yyyy-MM-dd HH:mm:ss") + " UTC");
        var body = new JsonItem();
        body.BuildAddProperty("generalSettings", settings);
        // The server sets its clock offset to the sent time minus now, which puts the device about
        // 300 minutes ahead again.
        Assert.Equal(200, Device(5443).DoCallRestPatch("/api/v1/management/system-settings", "5000", body, "gzip", null).httpStatusCode);
        report = new Report();
        // The same step object is passed in again, so what it recorded during the first correction
        // carries over; the test expects this run to fail instead of correcting a second time.
        Connect(Device(5443), report, 1, step);
        Assert.False(report.Wait(30));
        Assert.Contains("Error: Set time on the controller not possible.", report.texts);
    }

    [Fact]
    public void Connect_RefusesAWrongPasswordAndAUserWithoutAdminRole()
    {
        // The wrong password is refused at login, while viewer logs in but gets no admin role
        // back; both must end with the same message and no connection.
        foreach (var device in new[] { Device(5443, "admin", "wrong"), Device(5443, "viewer", "viewer") })
        {
            var report = new Report();
            Connect(device, report);
            Assert.False(report.Wait(20));
            Assert.Contains("Connection not possible - Wrong password?", report.texts);
            Assert.False(device.IsConnected());
        }

        // A device that takes the connection and never answers the login.
        var silent = new TcpListener(IPAddress.Loopback, 0);
        silent.Start();
        var report2 = new Report();
        Connect(new RestDeviceAdapter("admin", "admin", "127.0.0.1:" + ((IPEndPoint)silent.LocalEndpoint).Port, null) { RestTimeOut = 1000 }, report2);
        Assert.False(report2.Wait(20));
        silent.Stop();

        // A device that restarted since the login refuses the old authorization.
        var restarted = Device(5443);
        // This adapter must hold an authorization from before the reboot.
        Assert.True(restarted.CheckConnection());
        // The server's reboot call clears every issued token, so the first adapter's header now
        // gets 401.
        Assert.Equal(200, Device(5443).DoCallRestPost("/api/v1/management/system-reboot", null).httpStatusCode);
        var report3 = new Report();
        Connect(restarted, report3);
        Assert.False(report3.Wait(20));
        // The refusal is expected to show as a failed time read, not as a login error.
        Assert.Contains("Error: Read current time not possible", report3.texts);
    }

    [Fact]
    public void Update_InstallsEachComponentInOrderAndRestartsWhenAsked()
    {
        var device = Device(5444);
        var target = TargetList();
        var report = new Report();
        var snapList = Connect(device, report);
        Assert.True(report.Wait(30));
        var updateList = snapList.componentList.CalculateUpdateList(target);

        report = new Report();
        // The flag is the inverse of the target list's. The server keeps whatever schedule string
        // the step sends, so reading it back shows what the step wrote.
        var autoUpdate = new UpdateStepSetAutoUpdate { AutoUpdate = !target.FlagAutoUpdateDisable };
        Assert.True(autoUpdate.Start(device, report.Result, report.Info));
        Assert.True(report.Wait(10));
        Assert.Equal("managed", device.DoCallRestGet("/api/v1/management/system-settings", "5000", "gzip", null)
            .bodyAsJsonItem.GetPropertySubJson("softwareSettings").GetPropertyString("updateSchedule"));

        report = new Report();
        Assert.True(new UpdateStepSetAutoUpdate().Start(Device(5446), report.Result, report.Info));
        Assert.False(report.Wait(10));
        Assert.Contains("Error: Enable auto update not possible", report.texts);

        var results = new UpdateResult();
        var restart = new UpdateStepDeviceRestart { DelayTime = 2 };
        // Components are walked in ComponentTarget's fixed update order, not in updateList order.
        // The loop ends at the first empty name, and names missing from the target list or not
        // needing an update are skipped.
        for (int index = 0; !string.IsNullOrEmpty(ComponentTarget.GetUpdateOrderByIndex(index)); index++)
        {
            var item = target.GetItemByName(ComponentTarget.GetUpdateOrderByIndex(index));
            if (item == null || !updateList.Contains(item.name)) continue;
            report = new Report();
            // The server reads the package's name: and version: lines when the install is
            // triggered. It reports progress as elapsed time over its install time, capped at 100,
            // and on the next progress or snap-list read adds the new version with the highest
            // revision plus one.
            Assert.True(new UpdateStepUpdateSnap().Start(device, report.Result, report.Info, item.fileName, item.updateTime, item.flagNoProgress));
            Assert.True(report.Wait(30));
            Assert.Contains("Progress 100 %", report.texts);
            if (item.flagRestart)
            {
                report = new Report();
                Assert.True(restart.Start(device, report.Result, report.Info));
                Assert.True(report.Wait(15));
                // The reboot drops all tokens, and the adapter is expected to report itself
                // disconnected.
                Assert.False(device.IsConnected());
            }
            report = new Report();
            // Reconnecting with 5 trials and the same step reloads componentList from the device,
            // which CheckUpdateResult compares with the target at this order index.
            Connect(device, report, 5, snapList);
            Assert.True(report.Wait(30));
            Assert.True(snapList.componentList.CheckUpdateResult(index, target, results));
        }
        Assert.Equal("3/3 components successfully updated", results.GetResultLine());
        Assert.Empty(snapList.componentList.CalculateUpdateList(target));
        // This version comes from the package's version: line, so it changes with the shipped
        // package.
        Assert.StartsWith("12.9.9100", snapList.componentList.GetItemByName("dp2i-gw3engine").GetVersionInfoString());
    }

    [Fact]
    public void Cancel_StopsConnectingAndUpdating()
    {
        var report = new Report();
        // Nothing answers on 5446, so the step retries; the test waits up to 10 s for the Wait...
        // text and cancels during that pause.
        var connecting = Connect(Device(5446), report, 5);
        for (int i = 0; i < 100 && !report.texts.Contains("Wait..."); i++) Thread.Sleep(100);
        Assert.True(connecting.Cancel());

        var device = Device(5445);
        report = new Report();
        Connect(device, report);
        Assert.True(report.Wait(30));
        report = new Report();
        var update = new UpdateStepUpdateSnap();
        Assert.True(update.Start(device, report.Result, report.Info, "dp2i-webui_3.2.1.snap", 60, false));
        for (int i = 0; i < 100 && !report.texts.Contains("Update started"); i++) Thread.Sleep(100);
        Assert.True(update.Cancel());
        // Six seconds covers several progress polls; a cancelled update must report neither a
        // result nor any progress. The server is not told to stop, so its install still lands in
        // 5445's snap list on the next read.
        Thread.Sleep(6000);
        Assert.Null(report.result);
        Assert.DoesNotContain(report.texts, t => t.StartsWith("Progress"));

        var restart = new UpdateStepDeviceRestart { DelayTime = 60 };
        report = new Report();
        // The restart is cancelled 1.5 s after the reboot message, inside its 60-second delay;
        // unlike the cancelled update, it is expected to report failure.
        Assert.True(restart.Start(device, report.Result, report.Info));
        for (int i = 0; i < 100 && !report.texts.Contains("Device restarted. Wait until rebooted..."); i++) Thread.Sleep(100);
        Thread.Sleep(1500);
        Assert.True(restart.Cancel());
        Assert.False(report.Wait(5));
        // report still holds false, so no wait follows; this only checks that a cancelled restart
        // step can start again, then cancels it so no 60-second wait stays running.
        Assert.True(restart.Start(device, report.Result, report.Info));
        Thread.Sleep(1000);
        restart.Cancel();
    }

    [Fact]
    public void Update_ReportsThePackageErrorOfTheDevice()
    {
        var package = Path.Combine(Path.GetDirectoryName(typeof(MainForm).Assembly.Location), "broken.snap");
        // With no name: or version: line, the server's install trigger records its error, and the
        // next progress read reports it with progress 0.
        File.WriteAllText(package, "summary: a package that names no snap\n");
        var device = Device(5445);
        var report = new Report();
        var snapList = Connect(device, report);
        Assert.True(report.Wait(30));
        report = new Report();
        Assert.True(new UpdateStepUpdateSnap().Start(device, report.Result, report.Info, "broken.snap", 6, false));
        Assert.False(report.Wait(20));
        // The step is expected to join its own prefix, a newline and the server's message into one
        // text.
        Assert.Contains("Error: Update error " + Environment.NewLine + "Package names no snap name and version", report.texts);
        // A new adapter's first call may be the install trigger.
        Assert.Equal(200, Device(5445).DoCallRestPut("/updater/v1/upload/update", "5050", null, "gzip", null).httpStatusCode);
        // An empty package name must make Start return false at once.
        Assert.False(new UpdateStepUpdateSnap().Start(device, report.Result, report.Info, "", 6, false));
    }
}
