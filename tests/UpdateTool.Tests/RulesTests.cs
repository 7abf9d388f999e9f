/*
 * Checks the version, snap-list, result, target-file, JSON and address rules with no device
 * involved. Installed builds an installed item from a version string and Targets builds a target
 * list from JSON in a temp file. The tests pass both into ComponentList and UpdateResult, and they
 * check JsonConverter and JsonItem in both directions.
 */
using System;
using System.IO;
using System.Text;
using Common;
using UpdateTool;
using Xunit;

public class RulesTests
{
    /// <summary>
    /// versionString is set first, because the tests expect ParseVersionString to fill the number,
    /// tag and flag fields from it.
    /// </summary>
    static ComponentListItem Installed(string name, string version)
    {
        var item = new ComponentListItem { name = name, versionString = version };
        item.ParseVersionString();
        return item;
    }

    /// <summary>
    /// ReadJsonFile takes a path, so the JSON goes to a temp file first; 1 is the lowest accepted
    /// version and entry errors are discarded.
    /// </summary>
    static ComponentTarget Targets(string json)
    {
        var file = Path.GetTempFileName();
        File.WriteAllText(file, json);
        var target = new ComponentTarget();
        Assert.True(target.ReadJsonFile(file, 1, new StringBuilder()));
        return target;
    }

    const string TwoTargets = "{\"version\": 1, \"targetList\": [" +
        "{\"name\": \"dp2i-updater\", \"fileName\": \"u.snap\", \"versionMajor\": 1, \"versionMinor\": 5, \"versionPatch\": 0}," +
        "{\"name\": \"dp2i-webui\", \"fileName\": \"w.snap\", \"versionMajor\": 3, \"versionMinor\": 2, \"versionPatch\": 1, \"flagDowngrade\": true}]}";

    [Fact]
    public void ParseVersionString_SplitsNumbersTagGenerationAndTestFlag()
    {
        // A missing fourth number gives -1, and the text after the dash becomes the tag.
        var webui = Installed("dp2i-webui", "1.4.2-ab12");
        Assert.Equal((1, 4, 2, -1, "ab12", true), (webui.versionMajor, webui.versionMinor, webui.versionPatch_1, webui.versionPatch_2, webui.versionTag, webui.flagSyrovioSnap));

        var bizlog = Installed("dp2i-bizlog", "ts-3.1.0.7-deadbee");
        Assert.Equal((3, 1, 0, 7, true), (bizlog.versionGeneration, bizlog.versionMajor, bizlog.versionMinor, bizlog.versionPatch_1, bizlog.flagTc));
        Assert.Equal("(3).1.0.7", bizlog.GetVersionInfoString().Substring(0, 9));

        // x leaves minor at -1, and the 3 after it is not read into patch either.
        var snapd = Installed("snapd", "1.x.3");
        Assert.Equal((1, -1, -1, ""), (snapd.versionMajor, snapd.versionMinor, snapd.versionPatch_1, snapd.versionTag));
    }

    [Fact]
    public void CompareVersion_IsTrueOnlyWhenTheInstalledVersionIsOlder()
    {
        // Target 2.1.3. Parts compare from major down and the first difference decides, so 2.0.9
        // is older despite its higher patch; an equal version does not count as older.
        var target = new ComponentTargetItem("dp2i-updater", 2, 1, 3, -1, false, false, false, "u.snap", 60);
        Assert.True(Installed("dp2i-updater", "1.1.3-aa").CompareVersion(target));
        Assert.True(Installed("dp2i-updater", "2.0.9-aa").CompareVersion(target));
        Assert.True(Installed("dp2i-updater", "2.1.2-aa").CompareVersion(target));
        Assert.False(Installed("dp2i-updater", "2.1.3-aa").CompareVersion(target));
        Assert.False(Installed("dp2i-updater", "2.1.4-aa").CompareVersion(target));
        Assert.False(Installed("dp2i-updater", "3.1.3-aa").CompareVersion(target));
        var withPatch2 = new ComponentTargetItem("snapd", 2, 58, 3, 5, false, false, false, "s.snap", 60);
        Assert.True(Installed("snapd", "2.58.3.4").CompareVersion(withPatch2));
    }

    [Fact]
    public void Parse_SkipsTheHeaderAndReadsTheColumns()
    {
        var list = new ComponentList();
        // The first line is skipped as a header, runs of spaces split columns, \r\n and \n both
        // end a row, a blank line adds nothing, and a - column reads back as empty.
        list.Parse("Name Version Rev Tracking Publisher Notes\r\ncore18  20230530  2790  latest/stable  canonical*  base\ndp2i-updater 1.4.2-c3 41 latest/stable - -\n\n");
        Assert.Null(list.GetItemByName("Name"));
        Assert.Equal("base", list.GetItemByName("core18").notes);
        // Lookup by name ignores case.
        var updater = list.GetItemByName("DP2I-UPDATER");
        Assert.Equal(("41", "", ""), (updater.rev, updater.publisher, updater.notes));
        Assert.StartsWith("Number of items in the device snap list: 2", list.ToString());
    }

    [Fact]
    public void CalculateUpdateList_TakesMissingOlderAndDowngradeTargets()
    {
        var targets = Targets(TwoTargets);
        var list = new ComponentList();
        // updater equals its target and is left out; webui 3.9.0 is newer than 3.2.1, but
        // flagDowngrade makes it needed.
        list.Parse("Name Version\ndp2i-updater 1.5.0-aa\ndp2i-webui 3.9.0-bb\n");
        Assert.Equal(new[] { "dp2i-webui" }, list.CalculateUpdateList(targets));
        // Parse replaces the earlier rows, so updater now counts as missing and is listed ahead of
        // webui.
        list.Parse("Name Version\ndp2i-webui 3.9.0-bb\n");
        Assert.Equal(new[] { "dp2i-updater", "dp2i-webui" }, list.CalculateUpdateList(targets));
    }

    [Fact]
    public void CheckUpdateResult_RecordsEachCheckedStep()
    {
        var targets = Targets(TwoTargets);
        var list = new ComponentList();
        var result = new UpdateResult();
        list.Parse("Name Version\ndp2i-updater 1.4.9-aa\n");
        // Index 0 checks dp2i-updater. At 1.4.9, below 1.5.0, it gives false and records Error;
        // after 1.5.0 is parsed it gives true and records OK.
        Assert.False(list.CheckUpdateResult(0, targets, result));
        list.Parse("Name Version\ndp2i-updater 1.5.0-aa\n");
        Assert.True(list.CheckUpdateResult(0, targets, result));
        // Indexes 1 and 15 give false but add no line, so the result line counts 1 OK of 2
        // recorded checks.
        Assert.False(list.CheckUpdateResult(1, targets, result));
        Assert.False(list.CheckUpdateResult(15, targets, result));
        Assert.Equal("1/2 components successfully updated", result.GetResultLine());
        var report = result.GetResult().Split(new[] { Environment.NewLine }, StringSplitOptions.RemoveEmptyEntries);
        Assert.Equal(new[] { "Number of updates 2", "  dp2i-updater               - Error", "  dp2i-updater               - OK" }, report);
        Assert.Equal("No update", new UpdateResult().GetResult());
    }

    [Fact]
    public void ReadJsonFile_ReportsFaultyEntriesAndRefusesOldOrMissingFiles()
    {
        var file = Path.GetTempFileName();
        // The first entry has no name. nginx has no file name and a string major, which gives two
        // errors. avahi is valid, with only major 0 and flagRestart.
        File.WriteAllText(file, "{\"version\": 1, \"autoUpdateEnable\": true, \"targetList\": [" +
            "{\"fileName\": \"a.snap\", \"versionMajor\": 1}," +
            "{\"name\": \"dp2i-nginx\", \"versionMajor\": \"1\"}," +
            "{\"name\": \"dp2i-avahi\", \"fileName\": \"b.snap\", \"versionMajor\": 0, \"flagRestart\": true}]}");
        var errors = new StringBuilder();
        var target = new ComponentTarget();
        // Faulty entries are reported and dropped while the read still succeeds, leaving only
        // avahi.
        Assert.True(target.ReadJsonFile(file, 1, errors));
        Assert.Equal(new[] { "Error: Snape name missing", "Error: Local update package file name for dp2i-nginx missing", "Error: Version information for dp2i-nginx missing" },
            errors.ToString().Split(new[] { Environment.NewLine }, StringSplitOptions.RemoveEmptyEntries));
        Assert.Equal(1, target.Count);
        Assert.True(target.FlagAutoUpdateEnable);
        var avahi = target.GetItemByName("dp2i-avahi");
        // An entry without updateTime gets 200, and a version of only a major number prints as 0.
        Assert.Equal((200, true, "0"), (avahi.updateTime, avahi.flagRestart, avahi.GetVersionInfoString()));
        Assert.Contains("(200 s, restart)", target.ToString());

        errors.Clear();
        // The same file is refused when the lowest accepted version is 2.
        Assert.False(target.ReadJsonFile(file, 2, errors));
        Assert.Equal("Error: Target list file version to old", errors.ToString());
        errors.Clear();
        Assert.False(target.ReadJsonFile(file + ".missing", 1, errors));
        Assert.Equal("Error: No target list file", errors.ToString());
    }

    [Fact]
    public void JsonConverter_ReadsNestedValuesAndHandsBackTheRest()
    {
        // Commas and braces inside quotes do not end a value, and the text after the first
        // complete object is handed back through the ref argument.
        string text = "{\"a\": {\"b\": \"x, {y}\", \"n\": -12, \"t\": true}, \"list\": [{\"c\": 1.5}, {\"c\": 2}]}{\"next\": 1}";
        var item = new JsonConverter().Parse(ref text);
        Assert.Equal("{\"next\": 1}", text);
        var a = item.GetPropertySubJson("a");
        Assert.Equal(("x, {y}", -12, true), (a.GetPropertyString("b"), a.GetPropertyInt("n", 0), a.GetPropertyBool("t", false)));
        var list = item.GetPropertyArray("list");
        Assert.Equal(2, list.Count);
        Assert.Equal(1.5, list.GetArrayItemAsCollection(0).GetPropertyDouble("c", 0));
        // A value that is not a number yields the given default, 7.
        Assert.Equal(7, a.GetPropertyInt("b", 7));

        var converter = new JsonConverter();
        // The same converter keeps incomplete input: the first part gives null, and the next part
        // completes the object.
        string part = "{\"a\": ";
        Assert.Null(converter.Parse(ref part));
        part = "5}";
        Assert.Equal(5, converter.Parse(ref part).GetPropertyInt("a", 0));

        text = "{\"s\": \"[x]\", \"p\": \"C:\\\\\", \"t\":\t\"v\", \"m\": [[1, 2], [3]], \"e\": [\"a\", {\"x\": 4}]}";
        item = new JsonConverter().Parse(ref text);
        // Escapes come back as written: the JSON text C:\\ stays two backslashes. A tab before a
        // value is allowed.
        Assert.Equal(("[x]", "C:\\\\", "v"), (item.GetPropertyString("s"), item.GetPropertyString("p"), item.GetPropertyString("t")));
        var m = item.GetPropertyArray("m");
        Assert.Equal((2, 2, "2", "3"), (m.Count, m.GetItem(0).Count, m.GetItem(0).GetItem(1).valueString, m.GetItem(1).GetItem(0).valueString));
        var e = item.GetPropertyArray("e");
        Assert.Equal(("a", 4), (e.GetArrayItemAsString(0), e.GetArrayItemAsCollection(1).GetPropertyInt("x", 0)));
        text = "[1, true]";
        var root = new JsonConverter().Parse(ref text);
        // A root array works too; true keeps the Bool type, with the text true as its valueString.
        Assert.Equal(("true", JsonItem.PropertyType.Bool), (root.GetItem(1).valueString, root.GetItem(1).propertyType));
    }

    [Fact]
    public void ToJsonString_WritesWhatTheConverterReadsBack()
    {
        var settings = new JsonItem();
        settings.BuildAddProperty("dateTime", "2026-12-18 10:00:00 UTC");
        settings.BuildAddProperty("dateTimeIsSynchronizedToNtp", false);
        settings.BuildAddProperty("count", 3);
        settings.BuildAddProperty("note", "say \"hi\"\nC:\\");
        settings.BuildAddProperty("list", new JsonItem(null, JsonItem.JsonItemType.Array));
        Assert.True(settings.BuildAddArrayItem("list", "x"));
        var body = new JsonItem();
        body.BuildAddProperty("generalSettings", settings);
        string text = body.ToJsonString();
        // Quote, newline and backslash are escaped on writing, and the trailing comma shows that
        // note is not the last property.
        Assert.Contains("\"note\": \"say \\\"hi\\\"\\nC:\\\\\",", text);
        var back = new JsonConverter().Parse(ref text).GetPropertySubJson("generalSettings");
        Assert.Equal(("2026-12-18 10:00:00 UTC", false, 3), (back.GetPropertyString("dateTime"), back.GetPropertyBool("dateTimeIsSynchronizedToNtp", true), back.GetPropertyInt("count", 0)));
    }

    [Fact]
    public void CleanUpIpAddressString_KeepsFourBytesInRange()
    {
        // Spaces and leading zeros go, so 008 gives 8. The out-of-range 300 and the non-number x
        // both give 0, and missing parts are filled with 0.
        Assert.Equal("192.168.8.1", StringUtil.CleanUpIpAddressString(" 192.168.008.001"));
        Assert.Equal("10.0.0.0", StringUtil.CleanUpIpAddressString("10.300.x"));
        Assert.Equal("0.0.0.0", StringUtil.CleanUpIpAddressString(""));
    }
}
