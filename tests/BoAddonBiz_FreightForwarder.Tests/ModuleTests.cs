/*
 * Checks that the add-on starts and loads the freight module with its menus, and that
 * dangerous-goods classes are numbered, found and renamed.
 */
using Xunit;

public class ModuleTests
{
    [Fact]
    public void AddonLoadsTheModuleWithItsMenus()
    {
        // The menus command dumps the menu tree. The asserts look for the start banner, the
        // unlicensed-add-on notice and three module menus.
        string output = Addon.Start("menus");

        Assert.Contains("SAPBoAddon is runing.", output);
        Assert.Contains("您正在使用的是没有授权的AddOn", output);
        Assert.Contains("PELVIVIO_FreightForwarder 货代", output);
        Assert.Contains("PELVIVIO_FF_Dangerous 危险货物等级", output);
        Assert.Contains("PELVIVIO_FF_QuoteFind 货代报价单查找", output);
    }

    [Fact]
    public void DangerousGoodsClassesAreNumberedAndFoundFromTheirMenu()
    {
        // Codes follow save order, so DCCode 2, saved second, gets Code 2. A find shows its first
        // name before the rename is saved.
        string output = Addon.Start("menu PELVIVIO_FF_Dangerous",
            "set DCCode 3", "set DCName Flammable liquids", "click 1",
            "set DCCode 2", "set DCName Gases", "click 1",
            "menu 1281", "set DCCode 2", "click 1", "form",
            "set DCName Toxic gases", "click 1");

        Assert.Equal("2", Addon.Value("SELECT Code FROM [@PELVIVIO_FF_ODCM] WHERE U_DCCode = '2'"));
        Assert.Contains("Code EDIT = \"2\"", output);
        Assert.Contains("DCName EDIT = \"Gases\"", output);
        Assert.Equal("Toxic gases", Addon.Value("SELECT U_DCName FROM [@PELVIVIO_FF_ODCM] WHERE Code = '2'"));
    }
}
