using System.IO;
using System.Linq;
using Microsoft.Office.Core;
using VBACodeAssistantPro;
using Xunit;

[Collection("editor")]
public sealed class StartTests
{
    private readonly EditorHost host;

    public StartTests(EditorHost host)
    {
        this.host = host;
    }

    private CommandBarPopup AddInMenu() => host.Vbe.CommandBars.ActiveMenuBar.Controls.Cast<CommandBarControl>()
        .OfType<CommandBarPopup>().SingleOrDefault(c => c.Tag == StringTable.GetString(523246331));

    [Fact]
    public void LoadBuildsTheMenuSettingsDatabaseTreeAndLog()
    {
        var menu = AddInMenu();
        Assert.NotNull(menu);
        Assert.Contains("更新目录", menu.Controls.Cast<CommandBarControl>().Select(c => c.Tag));
        Assert.Equal(19, menu.Controls.Count);
        Assert.Equal("计算器", host.Vbe.CommandBars["Immediate Window"].Controls.Cast<CommandBarControl>().Last().Tag);
        var ini = File.ReadAllText(AppConstants.INIFullName);
        Assert.Contains("SmartTab=True", ini);
        Assert.Contains("MiddleClickMenu=True", ini);
        Assert.True(TreeNodeHelper.Instance.IsCompleted);
        Assert.Empty(TreeNodeHelper.Instance.DlistAllTreeNodes);
        Assert.NotNull(DBHelper.Instance.GetIndexDBInstance().Queryable<NodeTable>().ToList());
        Assert.Contains("数据库加载完成", File.ReadAllText(Directory.GetFiles(AppConstants.logDirectory).Single()));
    }

    [Fact]
    public void UnloadRemovesTheMenu()
    {
        host.Unload();
        try
        {
            Assert.Null(AddInMenu());
        }
        finally
        {
            host.Load();
        }
        Assert.NotNull(AddInMenu());
    }

    [Fact]
    public void SerialNumberIsSavedAndTheLicenceStays()
    {
        var shown = Dialogs.Answer(() => host.Call("EnterSerialNumber"), "ABCD-1234");
        Assert.Equal(2, shown.Count);
        Assert.Equal("ABCD-1234", AppContext.GetInstance().VBAWSettings.SerialNumber);
        Assert.Contains("SerialNumber=ABCD-1234", File.ReadAllText(AppConstants.INIFullName));
        Assert.Equal(ShortcutHandler.Edition.None, LicenseManager.GetInstance().GetLicenseInfo());
    }
}
