using System;
using Xunit;

/// <summary>
/// Sea freight: quotation, sales order, delegation and the order list, run from the add-on's start.
/// </summary>
public class SeaTests
{
    static readonly string[] NewQuote =
    {
        "menu PELVIVIO_SE_Quote", "menu 1282",
        "set CardCode C001", "set CardName Ocean Buyer",
        "set cargo_1 Machine parts", "set cargo_2 12", "set cargo_4 3000", "set cargo_9 3000", "set cargo_10 8.5", "set cargo_11 20000", "set cargo_7 PO-77",
        "cell mtx_4 col_10 1 CNSHA", "cell mtx_4 col_11 1 Shanghai",
        "clickcell mtx_4 col_10 1", "rclick mtx_1", "menu 1292", "cell mtx_1 col_14 1 Weight over 10t",
        "clickcell mtx_1 col_14 1", "rclick mtx_2", "menu 1292", "cell mtx_2 col_15 1 OCEAN", "cell mtx_2 col_16 1 1200",
        "click mtxService", "rclick mtxService", "menu 1292", "cell mtxService col_2 1 2", "cell mtxService col_2 2 1",
        "click 1",
    };

    static string[] Then(string[] first, params string[] more)
    {
        string[] all = new string[first.Length + more.Length];
        first.CopyTo(all, 0);
        more.CopyTo(all, first.Length);
        return all;
    }

    [Fact]
    public void QuoteKeepsItsPortConditionCargoAndContainerLines()
    {
        Addon.Start(NewQuote);

        Assert.Equal("Ocean Buyer", Addon.Value("SELECT U_CardName FROM [@PELVIVIO_SE_OQOT] WHERE DocEntry = 1"));
        Assert.Equal("CNSHA", Addon.Value("SELECT U_PortCode FROM [@PELVIVIO_SE_QOT4] WHERE DocEntry = 1"));
        // the fee condition hangs under the port line
        Assert.Equal("1", Addon.Value("SELECT U_FatherLineId FROM [@PELVIVIO_SE_QOT1] WHERE U_ItemName = 'Weight over 10t'").ToString());
        Assert.Equal("Machine parts", Addon.Value("SELECT U_CargoName FROM [@PELVIVIO_SE_QOT3] WHERE DocEntry = 1"));
        Assert.Equal(3L, Convert.ToInt64(Addon.Value("SELECT SUM(U_Quantity) FROM [@PELVIVIO_SE_QOT8] WHERE DocEntry = 1")));
    }

    [Fact]
    public void FeeLineWithoutCurrencyIsNotSaved()
    {
        Addon.Start(NewQuote);

        Assert.Equal(0L, Convert.ToInt64(Addon.Value("SELECT COUNT(*) FROM [@PELVIVIO_SE_QOT2]")));
    }

    [Fact]
    public void QuoteWithoutCustomerIsRefused()
    {
        string output = Addon.Start("menu PELVIVIO_SE_Quote", "menu 1282", "set cargo_1 Machine parts", "click 1");

        Assert.Contains("请重新选择客户，再进行保存", output);
        Assert.Equal(0L, Convert.ToInt64(Addon.Value("SELECT COUNT(*) FROM [@PELVIVIO_SE_OQOT]")));
    }

    [Fact]
    public void PendingQuoteMakesNoSalesOrder()
    {
        string output = Addon.Start(Then(NewQuote, "menu 1281", "set DocEntry 1", "click 1", "click btn_tosod"));

        Assert.Contains("只有批准状态下的报价才能生成下游单据", output);
        Assert.Equal(0L, Convert.ToInt64(Addon.Value("SELECT COUNT(*) FROM [@PELVIVIO_SE_OSOD]")));
    }

    [Fact]
    public void ReleasedQuoteCopiesToASalesOrder()
    {
        Addon.Start(Then(NewQuote, "menu 1281", "set DocEntry 1", "click 1", "select 7 R", "click 1", "click btn_tosod", "click 1"));

        Assert.Equal("1", Addon.Value("SELECT U_BaseEntry FROM [@PELVIVIO_SE_OSOD] WHERE DocEntry = 1"));
        Assert.Equal("C001", Addon.Value("SELECT U_CardCode FROM [@PELVIVIO_SE_OSOD] WHERE DocEntry = 1"));
        Assert.Equal("PO-77", Addon.Value("SELECT U_OrderNumber FROM [@PELVIVIO_SE_SOD1] WHERE U_CargoName = 'Machine parts'"));
        Assert.Equal(12.0, Convert.ToDouble(Addon.Value("SELECT U_Quantity FROM [@PELVIVIO_SE_OSOD] WHERE DocEntry = 1")));
        Assert.Equal(3L, Convert.ToInt64(Addon.Value("SELECT SUM(U_Quantity) FROM [@PELVIVIO_SE_SOD6] WHERE DocEntry = 1")));
    }

    [Fact]
    public void SalesOrderFromTheListMakesADelegation()
    {
        Addon.Start("menu PELVIVIO_SE_SalesOrder", "menu 1282",
            "set CardCode C001", "set CardName Ocean Buyer", "set cargo_1 Valves", "set cargo_12 6",
            "cell mtxService col_2 1 4", "click 1",
            "menu 1281", "set DocEntry 1", "click 1", "click 139", "click 1", "click 1");

        Assert.Equal("1", Addon.Value("SELECT U_BaseEntry FROM [@PELVIVIO_SE_ODLG] WHERE DocEntry = 1"));
        Assert.Equal("Valves", Addon.Value("SELECT U_CargoName FROM [@PELVIVIO_SE_DLG1] WHERE DocEntry = 1"));
        Assert.Equal(4L, Convert.ToInt64(Addon.Value("SELECT SUM(U_Quantity) FROM [@PELVIVIO_SE_DLG5] WHERE DocEntry = 1")));
        // the order is now delegated
        Assert.Equal("A", Addon.Value("SELECT U_Status FROM [@PELVIVIO_SE_OSOD] WHERE DocEntry = 1"));
    }
}
