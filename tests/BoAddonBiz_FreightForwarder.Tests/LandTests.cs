using System;
using Xunit;

/// <summary>Land transport (LN) and other business (OR) screens, started from their menus.</summary>
public class LandTests
{
    [Fact]
    public void LandQuoteSavesPortsWithTheirFeeItemsAndRefusesOneWithoutCustomer()
    {
        string output = Addon.Start("menu PELVIVIO_LN_Quote", "menu 1282",
            "set CardCode C001", "set CardName Acme",
            "cell mtx_4 col_10 1 Shanghai", "cell mtx_4 col_11 1 Almaty",
            "rclick mtx_4", "menu 1292",
            "cell mtx_4 col_10 2 Urumqi", "cell mtx_4 col_11 2 Tashkent",
            "clickcell mtx_4 col_f 1", "rclick mtx_1", "menu 1292", "cell mtx_1 col_14 1 Trucking",
            "clickcell mtx_4 col_f 2", "rclick mtx_1", "menu 1292", "cell mtx_1 col_14 1 Customs",
            "click 1",
            "click 1");

        Assert.Equal("Acme", Addon.Value("SELECT U_CardName FROM [@PELVIVIO_LN_OQOT]"));
        Assert.Equal(2L, Addon.Value("SELECT COUNT(*) FROM [@PELVIVIO_LN_QOT4]"));
        Assert.Equal("Tashkent", Addon.Value("SELECT U_EndPort FROM [@PELVIVIO_LN_QOT4] WHERE U_StartPort = 'Urumqi'"));
        Assert.Equal("Customs", Addon.Value("SELECT T1.U_ItemName FROM [@PELVIVIO_LN_QOT1] T1 JOIN [@PELVIVIO_LN_QOT4] T4 ON T4.LineId = T1.U_FatherLineId WHERE T4.U_StartPort = 'Urumqi'"));
        Assert.Equal("Trucking", Addon.Value("SELECT T1.U_ItemName FROM [@PELVIVIO_LN_QOT1] T1 JOIN [@PELVIVIO_LN_QOT4] T4 ON T4.LineId = T1.U_FatherLineId WHERE T4.U_StartPort = 'Shanghai'"));
        Assert.Contains("请重新选择客户，再进行保存", output);
        Assert.Equal(1L, Addon.Value("SELECT COUNT(*) FROM [@PELVIVIO_LN_OQOT]"));
    }

    [Fact]
    public void LandSalesOrderTotalsItsCargoIntoTheHeader()
    {
        string output = Addon.Start("menu PELVIVIO_LN_SalesOrder", "menu 1282",
            "set CardCode C001", "set CardName Acme",
            "set cargo_12 10", "set cargo_8 1500.5", "set cargo_40 1600", "set cargo_10 12", "set cargo_6 20000",
            "click 1",
            "click 1");

        Assert.Equal(1500.5m, Convert.ToDecimal(Addon.Value("SELECT U_GrossWeight FROM [@PELVIVIO_LN_OSOD]")));
        Assert.Equal(20000m, Convert.ToDecimal(Addon.Value("SELECT U_CargoValue FROM [@PELVIVIO_LN_OSOD]")));
        Assert.Equal(10m, Convert.ToDecimal(Addon.Value("SELECT U_Quantity FROM [@PELVIVIO_LN_SOD1]")));
        Assert.Contains("请重新选择客户，再进行保存", output);
        Assert.Equal(1L, Addon.Value("SELECT COUNT(*) FROM [@PELVIVIO_LN_OSOD]"));
    }

    [Fact]
    public void LandDelegationMarksItsSalesOrderDelegated()
    {
        Addon.Start("menu PELVIVIO_LN_SalesOrder", "menu 1282", "set CardCode C001", "set CardName Acme", "click 1",
            "menu PELVIVIO_LN_Delegate", "menu 1282", "set CardCode C001", "set CardName Acme", "set BaseEntry 1",
            "set cargo_12 10", "set cargo_8 1500.5", "set cargo_40 1600", "set cargo_10 12", "set cargo_6 20000",
            "click 1");

        Assert.Equal("A", Addon.Value("SELECT U_Status FROM [@PELVIVIO_LN_OSOD] WHERE DocEntry = 1"));
        Assert.Equal(1600m, Convert.ToDecimal(Addon.Value("SELECT U_BillingWeight FROM [@PELVIVIO_LN_ODLG]")));
        Assert.Equal(12m, Convert.ToDecimal(Addon.Value("SELECT U_Volume FROM [@PELVIVIO_LN_DLG1]")));
    }
}
