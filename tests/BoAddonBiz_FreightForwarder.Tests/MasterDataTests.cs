using Xunit;

/// <summary>
/// Master data and settings screens of the module (ports, customs cargo, fee condition templates,
/// document-number settings), run from the add-on's start through their menus.
/// </summary>
public class MasterDataTests
{
    [Fact]
    public void PortsAreNumberedAndAPortWithoutCodeIsRefused()
    {
        string output = Addon.Start("menu PELVIVIO_FF_Port",
            "set PortNameE Shanghai", "click 1",
            "set 26 CNSHA", "set CountryCode CN", "click 1",
            "set 26 USLAX", "set PortNameE Los Angeles", "set CountryCode US", "click 1");

        Assert.Contains("请输入港口代码。", output);
        Assert.Equal("1", Addon.Value("SELECT Code FROM [@PELVIVIO_FF_PORT] WHERE U_PortCode = 'CNSHA'"));
        Assert.Equal("2", Addon.Value("SELECT Code FROM [@PELVIVIO_FF_PORT] WHERE U_PortCode = 'USLAX'"));
    }

    [Fact]
    public void CustomsCargoNeedsItsNamesConditionAndFactor()
    {
        string output = Addon.Start("menu PELVIVIO_FF_CustomsCargo",
            "set ItemCode 8471", "set ItemName 电脑", "click 1",
            "set ItemEName Computer", "set Condition A", "set Factor 1.5", "click 1",
            "set ItemCode 8517", "set ItemName 电话", "set ItemEName Phone", "set Condition B", "set Factor 2", "click 1");

        Assert.Contains("请输入货物英文名称。", output);
        Assert.Equal("Computer", Addon.Value("SELECT U_ItemEName FROM [@PELVIVIO_FF_OCUC] WHERE Code = '1'"));
        Assert.Equal("8517", Addon.Value("SELECT U_ItemCode FROM [@PELVIVIO_FF_OCUC] WHERE Code = '2'"));
    }

    [Fact]
    public void AFeeItemHasOneConditionTemplate()
    {
        string output = Addon.Start("menu PELVIVIO_FF_ConditionTemp",
            "set FeeCode F001", "set FeeName Ocean freight", "cell mtx_0 col_1 1 Reefer",
            "rclick mtx_0 col_1 1", "menu 1292", "cell mtx_0 col_1 2 Ambient", "click 1",
            "set FeeCode F001", "click 1");

        Assert.Contains("此费用项已在系统中创建了条件模板", output);
        Assert.Equal(1L, Addon.Value("SELECT COUNT(*) FROM [@PELVIVIO_FF_OFCT] WHERE U_FeeCode = 'F001'"));
        Assert.Equal(2L, Addon.Value("SELECT COUNT(*) FROM [@PELVIVIO_FF_FCT1]"));
    }

    [Fact]
    public void DocumentNumberSettingsAreSavedPerObject()
    {
        Addon.Start("menu PELVIVIO_FF_OrderNumber",
            "select mtx_0 IsAutoKey 1 Y", "cell mtx_0 Length 1 4", "click 1");

        Assert.Equal("Y", Addon.Value("SELECT U_IsAutoKey FROM [@PELVIVIO_FF_ONNM] WHERE U_ObjectCode = 'PELVIVIO_FF_Quote'"));
        Assert.Equal("4", Addon.Value("SELECT U_Length FROM [@PELVIVIO_FF_ONNM] WHERE U_ObjectCode = 'PELVIVIO_FF_Quote'").ToString());
    }
}
