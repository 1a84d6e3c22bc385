/*
 * Checks the sea job's step documents, each opened from a button on the operation sheet of a
 * seeded job. The Job constant seeds job 1 with every step flag on, plus two cargo lines, bill and
 * party rows, package types, a currency and partners. Step opens that job in find mode and clicks
 * one step button. Each test then appends the step's own commands and reads the saved step rows
 * back. Sheet names the operation sheet form, so a test can activate it again after a step.
 */
using System;
using Xunit;

/// <summary>
/// Sea freight job steps (pickup, packing, storage, declaration, clearance, insurance, arrival, delivery),
/// each opened from its label on the sea operation sheet of job 1.
/// </summary>
public class SeaStepTests
{
    /// <summary>Job 1 with every step switched on, two cargo lines, its bills and parties; units, currencies, partners.</summary>
    const string Job = @"
        INSERT INTO [@PELVIVIO_SE_OBNO] (DocEntry, DocNum, Object, U_CardCode, U_CardName, U_SerialNum, U_MBLNumber, U_SBLNumber, U_ATA, U_ETA, U_CargoValue, U_CargoValueUnit,
            U_Quantity, U_GrossWeight, U_BillingWeight, U_ShipsName, U_ContainerType, U_Status, U_EndPort, U_BaseEntry,
            U_IsPickup, U_IsInsure, U_IsCustoms, U_IsWarehouse, U_IsDelivery, U_IsClearance, U_IsArrivePort, U_IsBox)
            VALUES (1, 1, 'PELVIVIO_SE_BusinessOpera', 'C001', 'Ocean Buyer', 'SE0001', 'MBL-9', 'SBL-9', '2026-12-01', '2026-11-28', 5000, 'USD',
            12, 3000, 3100, 'Ever Ace', 'FCL', 'P', 'Hamburg', '', 'Y', 'Y', 'Y', 'Y', 'Y', 'Y', 'Y', 'Y');
        INSERT INTO [@PELVIVIO_SE_BNO1] (DocEntry, LineId, VisOrder, U_CargoName, U_CargoEName, U_CargoSize, U_Quantity, U_Volume, U_GrossWeight,
            U_BillingWeight, U_PackForm, U_CargoType, U_ConNumber, U_Currency, U_CargoValue)
            VALUES (1, 1, 1, 'Valves', 'Valves EN', '1x1x1', 8, 4.5, 2000, 2100, 'CT', 'GEN', 'CON-1', 'USD', 3000),
                   (1, 2, 2, 'Pumps', 'Pumps EN', '2x1x1', 4, 2.5, 1000, 1000, 'PL', 'GEN', 'CON-1', 'USD', 2000);
        INSERT INTO [@PELVIVIO_SE_BNO3] (DocEntry, LineId, VisOrder) VALUES (1, 1, 1);
        INSERT INTO [@PELVIVIO_SE_BNO4] (DocEntry, LineId, VisOrder, U_Receiver, U_ReceiverCode, U_Notifier, U_NotifierCode)
            VALUES (1, 1, 1, 'Hamburg Imports', 'C002', 'Notify GmbH', 'C003');
        INSERT INTO [@PELVIVIO_FF_OPRI] (Code, Name, U_Type) VALUES ('CT', 'Carton', 'Pack'), ('PL', 'Pallet', 'Pack');
        INSERT INTO OCRN (CurrCode, CurrName, DocCurrCod) VALUES ('USD', 'US Dollar', 'USD');
        INSERT INTO OCRD (CardCode, CardName, CardType) VALUES ('C001', 'Ocean Buyer', 'C'), ('C002', 'Hamburg Imports', 'C'), ('C003', 'Notify GmbH', 'C'), ('S001', 'Harbour Trucking', 'S');";

    const string Sheet = "PELVIVIO_SE_BusinessOpera_1";

    /// <summary>Opens job 1 on the operation sheet and clicks the label of one step.</summary>
    static string Step(string label, params string[] commands)
    {
        // The five fixed commands open the sheet, switch to find mode, find DocEntry 1 and click
        // the step's label. The test's commands are copied in from index 5.
        string[] all = new string[commands.Length + 5];
        new[] { "menu PELVIVIO_SE_BusinessOpera", "menu 1281", "set 3 1", "click 1", "click " + label }.CopyTo(all, 0);
        commands.CopyTo(all, 5);
        return Addon.StartWith(Job, all);
    }

    [Fact]
    public void PickupTakesTheChosenCargoLineAndTheMasterBill()
    {
        Step("btn_opup", "select 1000007 2", "click 1");

        Assert.Equal("1|2|4|1000|PL|MBL-9", Addon.Value("SELECT U_BaseEntry || '|' || U_BaseLine || '|' || CAST(U_CargoQuantity AS INT) || '|' || CAST(U_Weight AS INT) || '|' || U_PackagedForm || '|' || U_EnterWareNumber FROM [@PELVIVIO_SE_OPUP]"));
    }

    [Fact]
    public void UpdatingTheSheetClosesItsOpenStepList()
    {
        // Saving the pickup leaves the step list open. Going back to the sheet, changing the house
        // bill and updating must close that list.
        string output = Step("btn_opup", "select 1000007 2", "click 1", "activate " + Sheet, "set SBL SBL-10", "click 1", "forms");

        Assert.Equal("SBL-10", Addon.Value("SELECT U_SBLNumber FROM [@PELVIVIO_SE_OBNO]"));
        // Only output after the last forms command is searched, so the list's earlier appearance
        // does not count. If the marker were absent, LastIndexOf would give -1 and Substring would
        // throw.
        Assert.DoesNotContain("PELVIVIO_FF_BOSonList_1", output.Substring(output.LastIndexOf("> forms")));
        Assert.DoesNotContain("error", output.Substring(output.LastIndexOf("> activate")));
    }

    [Fact]
    public void DeliveryTakesTheChosenCargoLine()
    {
        Step("btn_odlv", "select 1000006 2", "set Weight 990", "click 1");

        Assert.Equal("1|2|4|990", Addon.Value("SELECT U_BaseEntry || '|' || U_BaseLine || '|' || CAST(U_CargoQuantity AS INT) || '|' || CAST(U_Weight AS INT) FROM [@PELVIVIO_SE_ODLV]"));
    }

    [Fact]
    public void PackingKeepsItsContainersAndPutsTheirNumbersOnTheJob()
    {
        // Two container rows are added, each with the box number in col_1, the seal in col_5 and
        // the quantity in col_3.
        string output = Step("btn_opck", "rclick mtx_0", "menu 1292", "cell mtx_0 col_1 1 TGHU1234567", "cell mtx_0 col_5 1 S-001", "cell mtx_0 col_3 1 2",
            "rclick mtx_0 col_1 1", "menu 1292", "cell mtx_0 col_1 2 TGHU7654321", "cell mtx_0 col_5 2 S-002", "cell mtx_0 col_3 2 1",
            "click 1", "activate " + Sheet, "form");

        Assert.Equal("TGHU1234567|S-001|2,TGHU7654321|S-002|1", Addon.Value("SELECT GROUP_CONCAT(U_BoxNumber || '|' || U_SealNumber || '|' || CAST(U_Quantity AS INT)) FROM (SELECT * FROM [@PELVIVIO_SE_PCK1] ORDER BY LineId)"));
        Assert.Equal("1", Addon.Value("SELECT U_BaseEntry FROM [@PELVIVIO_SE_OPCK]"));
        // Back on the sheet, each container shows as box number and seal joined by a backslash.
        Assert.Contains("TGHU7654321\\S-002", output);
    }

    [Fact]
    public void StorageGivesEachCargoLineItsSupplier()
    {
        string output = Step("btn_ostg", "choose DelCode S001", "click Next", "set Quantity 5", "choose DelCode S001", "click Next", "click 1");

        Assert.Contains("最后一条", output);   // there is no line after the second
        Assert.Equal("Valves|8|S001,Pumps|5|S001", Addon.Value("SELECT GROUP_CONCAT(U_CargoName || '|' || CAST(U_Quantity AS INT) || '|' || U_DelCode) FROM (SELECT * FROM [@PELVIVIO_SE_STG1] ORDER BY LineId)"));
        Assert.Equal("SE0001", Addon.Value("SELECT U_SerialNum FROM [@PELVIVIO_SE_OSTG]"));
    }

    [Fact]
    public void DeclarationCopiesTheJobAndTotalsEachLine()
    {
        // Prices 250 and 500 give line totals of 8 × 250 = 2000 and 4 × 500 = 2000. The header
        // copies the master bill, the ship name, the cargo value 5000 with its currency, and the
        // cargo lines' contract number.
        Step("btn_oact", "cell mtx_0 col_15 1 250", "cell mtx_0 col_15 2 500", "click 1");

        Assert.Equal("MBL-9|Ever Ace|5000|USD|CON-1", Addon.Value("SELECT U_MainBill || '|' || U_Voyage || '|' || CAST(U_TotalAmount AS INT) || '|' || U_Currency || '|' || U_ContractNo FROM [@PELVIVIO_SE_OATC]"));
        Assert.Equal("Valves|2000,Pumps|2000", Addon.Value("SELECT GROUP_CONCAT(U_ProductName || '|' || CAST(U_LineTotal AS INT)) FROM (SELECT * FROM [@PELVIVIO_SE_ATC1] ORDER BY LineId)"));
    }

    [Fact]
    public void ClearanceIsLateFourteenDaysAfterArrival()
    {
        // Row 2 gets quantity 5 and price 100, so its total is 500. The late-declaration date is
        // the job's arrival date plus fourteen days.
        Step("btn_octc", "cell mtx_0 col_14 2 5", "cell mtx_0 col_15 2 100", "click 1");

        Assert.Equal(new DateTime(2026, 12, 15), Convert.ToDateTime(Addon.Value("SELECT U_LagDeclarationDate FROM [@PELVIVIO_SE_OCTC]")));
        Assert.Equal("Pumps|500", Addon.Value("SELECT U_ProductName || '|' || CAST(U_LineTotal AS INT) FROM [@PELVIVIO_SE_CTC1] WHERE LineId = 2"));
    }

    [Fact]
    public void InsuredAmountIsTheValuePlusThePremium()
    {
        // A value of 6000 at premium rate 10 gives 6000 + 6000 × 10 % = 6600, in the job's
        // currency USD.
        Step("btn_oisu", "set 52 10", "set 49 6000", "click 1");

        Assert.Equal("6000|USD|6600", Addon.Value("SELECT CAST(U_CargoValue AS INT) || '|' || U_Currency || '|' || CAST(U_AmountInsured AS INT) FROM [@PELVIVIO_SE_OISU]"));
    }

    [Fact]
    public void ArrivalTakesTheBillsAndGivesItsAtaBackToTheJob()
    {
        // The receiver comes from the job's bill party row (C002), while choosing S001 replaces
        // that row's notifier C003. Saving the sheet afterwards writes the arrival's date back to
        // the job.
        Step("btn_oarp", "set 55 20261203", "choose Notifier S001", "click 1", "activate " + Sheet, "click 1");

        Assert.Equal("MBL-9|C002|Hamburg Imports|S001|Harbour Trucking", Addon.Value("SELECT U_MBLNumber || '|' || U_SBLReceiverCode || '|' || U_SBLReceiverName || '|' || U_SBLNotifierCode || '|' || U_SBLNotifierName FROM [@PELVIVIO_SE_OARP]"));
        Assert.Equal(new DateTime(2026, 12, 3), Convert.ToDateTime(Addon.Value("SELECT U_ATA FROM [@PELVIVIO_SE_OBNO] WHERE DocEntry = 1")));
    }

    [Fact]
    public void AnOnwardSheetIsMadeFromTheArrivalAndLinkedBack()
    {
        // Onward transit is switched on, transport type TT is seeded, and the sheet's next number
        // is set to 2. The arrival is saved once with TT, then reopened so x-GoOn can make the new
        // sheet, which is saved as DocEntry 2.
        Addon.StartWith(Job + "UPDATE [@PELVIVIO_SE_OBNO] SET U_IsOnwardTransit = 'Y'; INSERT INTO [@PELVIVIO_FF_OMOT] (Code, Name) VALUES ('TT', 'Truck transit');"
            + "UPDATE ONNM SET AutoKey = 2 WHERE ObjectCode = 'PELVIVIO_SE_BusinessOpera';",
            "menu PELVIVIO_SE_BusinessOpera", "menu 1281", "set 3 1", "click 1", "click btn_oarp", "select x-57 TT", "click 1", "close",
            "click btn_oarp", "click x-GoOn", "choose 45 C001", "set 1000013 MBL-2", "set SBL HBL-2", "click 1");

        // The new sheet records the arrival as its base. In turn, the arrival records sheet 2 and
        // its master bill MBL-2 as its target.
        Assert.Equal("TT|PELVIVIO_SE_ArrivePort|1", Addon.Value("SELECT U_TransportType || '|' || U_BaseType || '|' || U_BaseEntry FROM [@PELVIVIO_SE_OBNO] WHERE DocEntry = 2"));
        Assert.Equal("2|MBL-2", Addon.Value("SELECT U_TargetEntry || '|' || U_TargetMBLNum FROM [@PELVIVIO_SE_OARP]"));
    }
}
