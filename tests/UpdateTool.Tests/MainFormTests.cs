/*
 * Runs MainForm against a TargetList.json written into a fresh temp folder, which is made the
 * current directory. It then checks the startup text, the collapsed and expanded sizes, and that
 * closing disposes the form and leaves Logfile.txt in that folder.
 */
using System;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using UpdateTool;
using Xunit;

public class MainFormTests
{
    /// <summary>
    /// Reads a non-public instance field by name; for a wrong name GetField returns null and the
    /// call throws NullReferenceException.
    /// </summary>
    static T Field<T>(object form, string name) =>
        (T)form.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form);

    [Fact]
    public void Start_ListsTheTargetsAndReportsFaultyEntriesAndMissingPackages_ThenShowMoreLessAndClose()
    {
        var folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName;
        File.WriteAllText(Path.Combine(folder, "TargetList.json"), "{\"version\": 1, \"targetList\": [" +
            "{\"name\": \"dp2i-updater\", \"fileName\": \"dp2i-updater_1.5.0.snap\", \"versionMajor\": 1}," +
            "{\"name\": \"dp2i-nginx\", \"fileName\": \"dp2i-nginx_9.9.9.snap\", \"versionMajor\": 9}," +
            "{\"name\": \"dp2i-mongodb\", \"fileName\": \"m.snap\"}]}");
        string before = Environment.CurrentDirectory;
        // The form reads the target list and writes its log relative to the current directory,
        // which is process-wide, so the finally puts it back.
        Environment.CurrentDirectory = folder;
        try
        {
            var form = new MainForm(new[] { "127.0.0.1" });
            form.Show();
            Application.DoEvents();
            string text = Field<Common.Controls.TextOutControl>(form, "textOutControl").Controls[0].Text;
            Assert.Contains("Error: Version information for dp2i-mongodb missing", text);
            Assert.Contains("Error: local update file dp2i-nginx_9.9.9.snap missing for dp2i-nginx. Item will be removed.", text);
            // Of the three entries, mongodb is dropped for having no version and nginx because its
            // package file is absent.
            Assert.Contains("Number of items in the target list: 1", text);
            Assert.Equal(new Size(1031, 149), form.Size);

            Field<Button>(form, "btn_ShowMore").PerformClick();
            Assert.Equal((589, "Show less"), (form.Size.Height, Field<Button>(form, "btn_ShowMore").Text));
            Field<Button>(form, "btn_ShowMore").PerformClick();
            Assert.Equal((149, "Show more"), (form.Size.Height, Field<Button>(form, "btn_ShowMore").Text));

            // PerformClick does nothing on a button that cannot be selected, so the hidden Close
            // button is made visible first.
            Field<Button>(form, "btn_Close").Visible = true;
            Field<Button>(form, "btn_Close").PerformClick();
            Application.DoEvents();
            Assert.True(form.IsDisposed);
            Assert.Contains("Number of items in the target list: 1", File.ReadAllText(Path.Combine(folder, "Logfile.txt")));
        }
        finally
        {
            Environment.CurrentDirectory = before;
        }
    }
}
