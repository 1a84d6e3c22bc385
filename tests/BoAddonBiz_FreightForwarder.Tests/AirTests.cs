using Xunit;

/// <summary>
/// Air freight and the master air waybill stock (issue 10): each job through the add-on's start.
/// </summary>
public class AirTests
{
    static bool seeded;

    /// <summary>
    /// The company's airline list and customers (no screen of the module keeps it): added once to the database that
    /// every run starts from.
    /// </summary>
    static void Airlines()
    {
        if (seeded) return;
        Addon.Seed("INSERT INTO [@PELVIVIO_FF_OARL] (DocEntry, DocNum, U_UseCode, U_AirLineName) VALUES (1, 1, '999', 'Air China'), (2, 2, '781', 'China Eastern');"
            + "INSERT INTO OCRD (CardCode, CardName, CardType) VALUES ('FFC01', 'Beijing Trading', 'C'), ('FFC02', 'Tianjin Export', 'C'), ('FFV01', 'Air Agent', 'S')");
        seeded = true;
    }

    [Fact]
    public void MasterAirWaybillsAreRegisteredWithTheirAirline()
    {
        Airlines();
        Addon.Start("menu PELVIVIO_FF_AirOrder",
            "set 5 999", "set 9 12345678", "click 1",
            "choose 5 781", "set 9 87654321", "click 1");

        Assert.Equal("Air China|P", Addon.Value("SELECT U_Airline || '|' || U_Status FROM [@PELVIVIO_FF_OAOD] WHERE U_OrderNumber = '12345678'"));
        Assert.Equal("781|China Eastern", Addon.Value("SELECT U_AirlineCode || '|' || U_Airline FROM [@PELVIVIO_FF_OAOD] WHERE U_OrderNumber = '87654321'"));
    }

    [Fact]
    public void AnAirlineCodeOffTheListOrANumberWithoutEightDigitsIsRefused()
    {
        Airlines();
        string output = Addon.Start("menu PELVIVIO_FF_AirOrder", "set 5 555", "set 9 1234", "click 1");

        Assert.Contains("提单代码不存在[航空公司]列表中", output);
        Assert.Contains("主单号不符合规则", output);
        Assert.Equal(0L, Addon.Value("SELECT COUNT(*) FROM [@PELVIVIO_FF_OAOD]"));
    }

    static readonly string[] Master = { "menu PELVIVIO_FF_AirOrder", "set 5 999", "set 9 12345678", "click 1", "close" };

    [Fact]
    public void AMasterAirWaybillIsTakenOutSentAndClosedWithTheSettlementDate()
    {
        Airlines();
        Addon.Start(Concat(Master, "menu PELVIVIO_FF_AirOrderUsed",
            "choose 9 1", "choose 11 FFC01", "set 15 Mr Wang", "set 17 LAX", "set 19 Los Angeles", "click 1",
            "menu 1281", "set 3 1", "click 1", "click btn_Send",
            "set 37 PI-1001", "set 914_1 20261231", "click 1"));

        Assert.Equal("999-12345678|Beijing Trading|C|PI-1001", Addon.Value("SELECT U_OrderNumber || '|' || U_Company || '|' || U_Status || '|' || U_InvoiceNum FROM [@PELVIVIO_FF_OAOU]"));
        Assert.Equal("C|1", Addon.Value("SELECT U_Status || '|' || U_UseCount FROM [@PELVIVIO_FF_OAOD]"));
    }

    [Fact]
    public void AnUnknownMasterIsNotTakenOutAndAnIncompleteUseIsNotSent()
    {
        Airlines();
        string output = Addon.Start(Concat(Master, "menu PELVIVIO_FF_AirOrderUsed",
            "set 9 999-00000000", "click 1",
            "choose 9 1", "set 15 Mr Wang", "click 1", "menu 1281", "set 3 1", "click 1", "click btn_Send"));

        Assert.Contains("999-00000000 在系统中不存在", output);
        Assert.Contains("Destination Port C 缺失", output);
        Assert.Equal("P|R", Addon.Value("SELECT u.U_Status || '|' || o.U_Status FROM [@PELVIVIO_FF_OAOU] u JOIN [@PELVIVIO_FF_OAOD] o ON o.DocEntry = u.U_AirOrderEntry"));
    }

    [Fact]
    public void AirQuoteSavesAirportsWithTheirFeesForACustomerOnly()
    {
        Airlines();
        string output = Addon.Start("menu PELVIVIO_FF_Quote", "menu 1282",
            "choose CardCode FFV01", "choose CardCode FFC01",
            "cell mtx_4 col_10 1 PEK", "cell mtx_4 col_11 1 LAX", "rclick mtx_4", "menu 1292",
            "cell mtx_4 col_10 2 PVG", "cell mtx_4 col_11 2 FRA",
            "clickcell mtx_4 col_f 1", "rclick mtx_1", "menu 1292", "cell mtx_1 col_14 1 Air freight",
            "clickcell mtx_4 col_f 2", "rclick mtx_1", "menu 1292", "cell mtx_1 col_14 1 Fuel surcharge",
            "click 1");

        Assert.Contains("No matching records found in OCRD", output);
        Assert.Equal("Beijing Trading", Addon.Value("SELECT U_CardName FROM [@PELVIVIO_FF_OQOT]"));
        Assert.Equal("Fuel surcharge", Addon.Value("SELECT T1.U_ItemName FROM [@PELVIVIO_FF_QOT1] T1 JOIN [@PELVIVIO_FF_QOT4] T4 ON T4.LineId = T1.U_FatherLineId WHERE T4.U_StartPort = 'PVG'"));
        Assert.Equal("Air freight", Addon.Value("SELECT T1.U_ItemName FROM [@PELVIVIO_FF_QOT1] T1 JOIN [@PELVIVIO_FF_QOT4] T4 ON T4.LineId = T1.U_FatherLineId WHERE T4.U_EndPort = 'LAX'"));
    }

    static readonly string[] Quote = { "menu PELVIVIO_FF_Quote", "menu 1282", "choose CardCode FFC01", "set CargoName Electronics", "set Quantity 5",
        "cell mtx_4 col_10 1 PEK", "cell mtx_4 col_11 1 LAX", "click 1", "close" };

    [Fact]
    public void AirSalesOrderTakesTheCustomerAndCargoOfItsQuote()
    {
        Airlines();
        Addon.Start(Concat(Quote, "menu PELVIVIO_FF_SalesOrder", "choose PriceSheet 1", "set cargo_8 120.5", "click 1"));

        Assert.Equal("FFC01|1", Addon.Value("SELECT U_CardCode || '|' || U_PriceSheetNo FROM [@PELVIVIO_FF_OSOD]"));
        Assert.Equal("5|120.5", Addon.Value("SELECT CAST(U_Quantity AS INT) || '|' || U_GrossWeight FROM [@PELVIVIO_FF_SOD1]"));
    }

    [Fact]
    public void AirDelegationIsSavedForItsCustomerWithTheCargoTotals()
    {
        Airlines();
        Addon.Start("menu PELVIVIO_FF_Delegate", "choose CardCode FFC01", "set cargo_12 2", "set cargo_8 88.5", "click 1");

        Assert.Equal("Beijing Trading|88.5", Addon.Value("SELECT U_CardName || '|' || U_GrossWeight FROM [@PELVIVIO_FF_ODLG]"));
        Assert.Equal(2L, Addon.Value("SELECT CAST(U_Quantity AS INT) FROM [@PELVIVIO_FF_DLG1]"));
    }

    static string[] Concat(string[] first, params string[] then)
    {
        return System.Linq.Enumerable.ToArray(System.Linq.Enumerable.Concat(first, then));
    }
}
