/*
 * Checks sea quotation, sales order, delegation and operation-sheet flows, plus air job steps and
 * the container check digit. Each test drives the add-on with command lists and reads saved rows
 * back. NewQuote is the shared script that enters and saves one quote, and Then appends further
 * commands to such a script. SheetCompany, SeaJob, AirJob and TwoPickups are seed SQL passed to
 * Addon.StartWith. AirStep opens air job 1 and clicks one step button before the test's own
 * commands run.
 */
using System;
using Xunit;

/// <summary>
/// Sea freight: quotation, sales order, delegation and the order list, run from the add-on's start.
/// </summary>
public class SeaTests
{
    /// <summary>
    /// The port row is clicked before a condition row is added in mtx_1, and the condition row
    /// before a fee row is added in mtx_2, so each child hangs under the selected parent. The fee
    /// row gets a code and a price but no currency. The two container rows hold quantities 2 and 1.
    /// </summary>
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

    /// <summary>
    /// Copies first and then more into one new array, in that order, leaving both inputs unchanged.
    /// </summary>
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
        // The two container rows of NewQuote sum to 2 + 1 = 3.
        Assert.Equal(3L, Convert.ToInt64(Addon.Value("SELECT SUM(U_Quantity) FROM [@PELVIVIO_SE_QOT8] WHERE DocEntry = 1")));
    }

    [Fact]
    public void FeeLineWithoutCurrencyIsNotSaved()
    {
        Addon.Start(NewQuote);

        // NewQuote's fee row has no currency, so no QOT2 row is stored.
        Assert.Equal(0L, Convert.ToInt64(Addon.Value("SELECT COUNT(*) FROM [@PELVIVIO_SE_QOT2]")));
    }

    [Fact]
    public void QuoteWithoutCustomerIsRefused()
    {
        // A cargo name with no customer must be refused and must leave no quote header.
        string output = Addon.Start("menu PELVIVIO_SE_Quote", "menu 1282", "set cargo_1 Machine parts", "click 1");

        Assert.Contains("请重新选择客户，再进行保存", output);
        Assert.Equal(0L, Convert.ToInt64(Addon.Value("SELECT COUNT(*) FROM [@PELVIVIO_SE_OQOT]")));
    }

    [Fact]
    public void PendingQuoteMakesNoSalesOrder()
    {
        // The quote that NewQuote saves is still pending, so the copy button must refuse.
        string output = Addon.Start(Then(NewQuote, "menu 1281", "set DocEntry 1", "click 1", "click btn_tosod"));

        Assert.Contains("只有批准状态下的报价才能生成下游单据", output);
        Assert.Equal(0L, Convert.ToInt64(Addon.Value("SELECT COUNT(*) FROM [@PELVIVIO_SE_OSOD]")));
    }

    [Fact]
    public void ReleasedQuoteCopiesToASalesOrder()
    {
        // Setting item 7 to R and updating releases the quote. The copy button then opens a sales
        // order, which the last click 1 saves.
        Addon.Start(Then(NewQuote, "menu 1281", "set DocEntry 1", "click 1", "select 7 R", "click 1", "click btn_tosod", "click 1"));

        Assert.Equal("1", Addon.Value("SELECT U_BaseEntry FROM [@PELVIVIO_SE_OSOD] WHERE DocEntry = 1"));
        Assert.Equal("C001", Addon.Value("SELECT U_CardCode FROM [@PELVIVIO_SE_OSOD] WHERE DocEntry = 1"));
        Assert.Equal("PO-77", Addon.Value("SELECT U_OrderNumber FROM [@PELVIVIO_SE_SOD1] WHERE U_CargoName = 'Machine parts'"));
        Assert.Equal(12.0, Convert.ToDouble(Addon.Value("SELECT U_Quantity FROM [@PELVIVIO_SE_OSOD] WHERE DocEntry = 1")));
        // The quote's three container units carry over into SOD6.
        Assert.Equal(3L, Convert.ToInt64(Addon.Value("SELECT SUM(U_Quantity) FROM [@PELVIVIO_SE_SOD6] WHERE DocEntry = 1")));
    }

    [Fact]
    public void SalesOrderFromTheListMakesADelegation()
    {
        // A sales order with one cargo line and service quantity 4 is saved and found again. It is
        // then copied through item 139, followed by two click 1 commands.
        Addon.Start("menu PELVIVIO_SE_SalesOrder", "menu 1282",
            "set CardCode C001", "set CardName Ocean Buyer", "set cargo_1 Valves", "set cargo_12 6",
            "cell mtxService col_2 1 4", "click 1",
            "menu 1281", "set DocEntry 1", "click 1", "click 139", "click 1", "click 1");

        Assert.Equal("1", Addon.Value("SELECT U_BaseEntry FROM [@PELVIVIO_SE_ODLG] WHERE DocEntry = 1"));
        Assert.Equal("Valves", Addon.Value("SELECT U_CargoName FROM [@PELVIVIO_SE_DLG1] WHERE DocEntry = 1"));
        // The service quantity 4 carries into DLG5.
        Assert.Equal(4L, Convert.ToInt64(Addon.Value("SELECT SUM(U_Quantity) FROM [@PELVIVIO_SE_DLG5] WHERE DocEntry = 1")));
        // the order is now delegated
        Assert.Equal("A", Addon.Value("SELECT U_Status FROM [@PELVIVIO_SE_OSOD] WHERE DocEntry = 1"));
    }

    /// <summary>A customer, the transport classes (full, less than container load, bulk) and two box types.</summary>
    const string SheetCompany = @"
        INSERT INTO OCRD (CardCode, CardName, CardType) VALUES ('C001', 'Ocean Buyer', 'C');
        INSERT INTO [@PELVIVIO_SE_TSCL] (Code, Name) VALUES ('1', 'FCL'), ('2', 'LCL'), ('3', 'BREAKBULK');
        INSERT INTO [@PELVIVIO_FF_OBOX] (Code, Name) VALUES ('20GP', '20GP'), ('40HQ', '40HQ');";

    /// <summary>A saved sea job with house bill HBL-001.</summary>
    const string SeaJob = @"
        INSERT INTO [@PELVIVIO_SE_OBNO] (DocEntry, DocNum, UserSign, U_SerialNum, U_Status, U_CardCode, U_CardName, U_SBLNumber, U_ContainerType)
            VALUES (1, 1, 1, 'SE2026001', 'P', 'C001', 'Ocean Buyer', 'HBL-001', '1');
        UPDATE ONNM SET AutoKey = 2 WHERE ObjectCode = 'PELVIVIO_SE_BusinessOpera';";

    /// <summary>
    /// In a new sheet, item 45 takes the customer and item 1000013 the master bill.
    /// </summary>
    static readonly string[] NewSheet = { "menu PELVIVIO_SE_BusinessOpera", "menu 1282", "choose 45 C001", "set 1000013 MBL-001" };

    [Fact]
    public void OperationSheetKeepsItsContainersWithTheirBoxAndSealNumbers()
    {
        // Transport class 1 (FCL) is chosen, two container rows get box type, box number and seal,
        // and cb_opup switches the pickup step on.
        Addon.StartWith(SheetCompany, Then(NewSheet, "set SBL HBL-001", "select 1000051 1",
            "select mtxService col_1 1 20GP", "cell mtxService col_12 1 TGHU1234567", "cell mtxService col_13 1 S001",
            "click mtxService", "rclick mtxService", "menu 1292",
            "select mtxService col_1 2 40HQ", "cell mtxService col_12 2 TGHU7654321", "cell mtxService col_13 2 S002",
            "set cargo_1 Valves", "set cargo_12 6", "click cb_opup", "click 1"));

        // The sheet keeps the customer, both bills, class 1, quantity 6 from its cargo line, and
        // the pickup flag.
        Assert.Equal("C001|MBL-001|HBL-001|1|6|Y", Addon.Value("SELECT U_CardCode || '|' || U_MBLNumber || '|' || U_SBLNumber || '|' || U_ContainerType || '|' || CAST(U_Quantity AS INT) || '|' || U_IsPickup FROM [@PELVIVIO_SE_OBNO]"));
        // Only rows with a box type are compared, so any stored empty matrix row is left out.
        Assert.Equal("20GP|TGHU1234567|S001,40HQ|TGHU7654321|S002", Addon.Value("SELECT GROUP_CONCAT(U_BoxType || '|' || U_BoxCode || '|' || U_SealNumber) FROM (SELECT * FROM [@PELVIVIO_SE_BNO6] WHERE U_BoxType <> '' ORDER BY LineId)"));
        // the house bill lists the box and seal numbers
        Assert.Equal("TGHU1234567\\S001\r\nTGHU7654321\\S002", Addon.Value("SELECT U_BoxCode FROM [@PELVIVIO_SE_BNO4]"));
    }

    [Fact]
    public void ALessThanContainerLoadSheetHasNoContainerLines()
    {
        // A box type is picked while the class is FCL, then the class is switched to 2 (LCL)
        // before saving. The container lines must then not be kept.
        Addon.StartWith(SheetCompany, Then(NewSheet, "set SBL HBL-002", "select 1000051 1", "select mtxService col_1 1 20GP", "select 1000051 2", "click 1"));

        Assert.Equal("LCL", Addon.Value("SELECT U_ServiceType FROM [@PELVIVIO_SE_OBNO]"));
        Assert.Equal(0L, Addon.Value("SELECT COUNT(*) FROM [@PELVIVIO_SE_BNO6] WHERE U_BoxType <> ''"));
    }

    [Fact]
    public void AJobWithOpenChargesIsNotVoided()
    {
        // The ORDR row, with U_BoType S and U_BoEntry 1, ties a document with one RDR1 charge line
        // to job 1. Voiding the job through item 7 = D must therefore be refused.
        string output = Addon.StartWith(SheetCompany + SeaJob + @"
            INSERT INTO ORDR (DocEntry, DocNum, CardCode, U_BoType, U_BoEntry) VALUES (1, 1, 'C001', 'S', '1');
            INSERT INTO RDR1 (DocEntry, LineNum, ItemCode, Quantity, Price) VALUES (1, 0, 'FRT', 1, 100);",
            "menu PELVIVIO_SE_BusinessOpera", "menu 1291", "select 7 D", "click 1");

        Assert.Contains("此业务单有费用没有取消不能直接作废", output);
        // The refused void leaves the job pending.
        Assert.Equal("P", Addon.Value("SELECT U_Status FROM [@PELVIVIO_SE_OBNO]"));
    }

    [Fact]
    public void ADelegationChosenInTheListBecomesAnOperationSheet()
    {
        // The delegation is released (R) and the sheet's next number is 2. btn_copyto fills a new
        // sheet from the delegation, and the sheet then needs only a house bill before saving.
        Addon.StartWith(SheetCompany + @"
            INSERT INTO [@PELVIVIO_SE_ODLG] (DocEntry, DocNum, U_SerialNum, U_Status, U_CardCode, U_CardName) VALUES (1, 1, 'WT001', 'R', 'C001', 'Ocean Buyer');
            INSERT INTO [@PELVIVIO_SE_DLG1] (DocEntry, LineId, U_CargoName, U_Quantity) VALUES (1, 1, 'Valves', 6);
            UPDATE ONNM SET AutoKey = 2 WHERE ObjectCode = 'PELVIVIO_SE_Delegate';",
            "menu PELVIVIO_SE_Delegate", "menu 1291", "click btn_copyto", "click 1", "set SBL HBL-009", "click 1");

        // The sheet records the delegation's type, entry and serial as its base, and the
        // delegation's cargo line is copied.
        Assert.Equal("C001|PELVIVIO_SE_Delegate|1|WT001", Addon.Value("SELECT U_CardCode || '|' || U_BaseType || '|' || U_BaseEntry || '|' || U_BaseSerial FROM [@PELVIVIO_SE_OBNO]"));
        Assert.Equal("Valves", Addon.Value("SELECT U_CargoName FROM [@PELVIVIO_SE_BNO1]"));
        // the delegation is closed and points at its sheet
        Assert.Equal("C|1", Addon.Value("SELECT U_Status || '|' || U_TargetEntry FROM [@PELVIVIO_SE_ODLG]"));
    }

    /// <summary>Air job 1 with every step switched on and two cargo lines (the job steps of the module root).</summary>
    const string AirJob = @"
        INSERT INTO OCRD (CardCode, CardName, CardType) VALUES ('C001', 'Ocean Buyer', 'C'), ('S001', 'Harbour Trucking', 'S');
        INSERT INTO [@PELVIVIO_FF_OBNO] (DocEntry, DocNum, Object, U_SerialNum, U_MBLNumber, U_SBLNumber, U_CardCode, U_CardName, U_Status,
            U_IsPickup, U_IsArrivePort, U_IsWarehouse, U_IsDelivery, U_IsClearance, U_IsInsure, U_CargoValue, U_CargoValueUnit, U_ATA, U_ETA)
            VALUES (1, 1, 'PELVIVIO_FF_BusinessOpera', 'FF0001', '999-12345675', 'H-1', 'C001', 'Ocean Buyer', 'P', 'Y', 'Y', 'Y', 'Y', 'Y', 'Y', 5000, 'USD', '2026-12-01', '2026-11-30');
        INSERT INTO [@PELVIVIO_FF_BNO1] (DocEntry, LineId, VisOrder, U_CargoName, U_CargoSize, U_Quantity, U_Volume, U_GrossWeight, U_BillingWeight, U_PackForm)
            VALUES (1, 1, 1, 'Valves', '1x1x1', 8, 4.5, 2000, 2100, 'CT'), (1, 2, 2, 'Pumps', '2x1x1', 4, 2.5, 1000, 1000, 'PL');
        INSERT INTO [@PELVIVIO_FF_BNO3] (DocEntry, LineId, VisOrder) VALUES (1, 1, 1);
        INSERT INTO [@PELVIVIO_FF_BNO4] (DocEntry, LineId, VisOrder, U_Receiver, U_ReceiverCode) VALUES (1, 1, 1, 'Ocean Buyer', 'C001');
        INSERT INTO [@PELVIVIO_FF_OPCT] (Code, Name) VALUES ('CT', 'Carton'), ('PL', 'Pallet');
        UPDATE ONNM SET AutoKey = 2 WHERE ObjectCode = 'PELVIVIO_FF_BusinessOpera';";

    /// <summary>Two pickups saved for air job 1.</summary>
    const string TwoPickups = @"
        INSERT INTO [@PELVIVIO_FF_OPUP] (DocEntry, DocNum, Object, U_BaseEntry, U_BaseLine, U_CargoQuantity, U_Weight)
            VALUES (1, 1, 'PELVIVIO_FF_Pickup', '1', '2', 4, 990), (2, 2, 'PELVIVIO_FF_Pickup', '1', '1', 8, 2100);
        UPDATE ONNM SET AutoKey = 3 WHERE ObjectCode = 'PELVIVIO_FF_Pickup';";

    /// <summary>Opens air job 1 and clicks the label of one of its steps.</summary>
    static string AirStep(string seed, string label, params string[] commands)
    {
        // The seed SQL is appended to AirJob, so an empty seed gives the plain job.
        return Addon.StartWith(AirJob + seed, Then(new[] { "menu PELVIVIO_FF_BusinessOpera", "menu 1281", "set 3 1", "click 1", "click " + label }, commands));
    }

    [Fact]
    public void APickupTakesTheChosenCargoLineOfTheJob()
    {
        AirStep("", "btn_opup", "select 1000007 2", "click 1");

        Assert.Equal("1|FF0001|2|4|1000|PL", Addon.Value("SELECT U_BaseEntry || '|' || U_BaseSerial || '|' || U_BaseLine || '|' || CAST(U_CargoQuantity AS INT) || '|' || CAST(U_Weight AS INT) || '|' || U_PackagedForm FROM [@PELVIVIO_FF_OPUP]"));
    }

    [Fact]
    public void ASavedStepOpensFromTheStepListWithItsOwnValues()
    {
        AirStep(TwoPickups, "btn_opup", "dblclick Grid 0 0", "set Weight 995", "click 1");

        Assert.Equal("2|4|995", Addon.Value("SELECT U_BaseLine || '|' || CAST(U_CargoQuantity AS INT) || '|' || CAST(U_Weight AS INT) FROM [@PELVIVIO_FF_OPUP] WHERE DocEntry = 1"));
    }

    [Fact]
    public void ANewStepClosedUnsavedLeavesTheStepList()
    {
        // A new pickup closed without saving must leave the list showing the two seeded pickups
        // and store no third row.
        string output = AirStep(TwoPickups, "btn_opup", "click add", "close", "activate PELVIVIO_FF_BOSonList_1", "form");

        Assert.Contains("Grid GRID grid, 2 rows", output);
        Assert.Equal(2L, Addon.Value("SELECT COUNT(*) FROM [@PELVIVIO_FF_OPUP]"));
    }

    [Fact]
    public void AnInsuranceStepWorksOutTheInsuredAmount()
    {
        AirStep("", "btn_oisu", "set 52 10", "set 49 6000", "click 1");

        // 6000 insured at 10 %: 6600, in the currency of the job's cargo value
        Assert.Equal("1|6600|USD", Addon.Value("SELECT U_BaseEntry || '|' || CAST(U_AmountInsured AS INT) || '|' || U_Currency FROM [@PELVIVIO_FF_OISU]"));
    }

    [Fact]
    public void ADeliveryStepTakesTheChosenCargoLine()
    {
        AirStep("", "btn_odlv", "select 1000006 2", "set Weight 990", "click 1");

        Assert.Equal("1|2|4|990|PL", Addon.Value("SELECT U_BaseEntry || '|' || U_BaseLine || '|' || CAST(U_CargoQuantity AS INT) || '|' || CAST(U_Weight AS INT) || '|' || U_PackagedForm FROM [@PELVIVIO_FF_ODLV]"));
    }

    [Fact]
    public void AStorageStepListsItsCargoAndWritesItsArrivalBackToTheJob()
    {
        // Survey lists the cargo entered so far. Saving the storage step writes its ATA back to
        // the job and stores the supplier's name from OCRD.
        string output = AirStep("", "btn_ostg", "set CargoName Valves", "set Quantity 8", "set ATA 20261205", "choose DelCode S001",
            "click Survey", "form", "activate PELVIVIO_FF_Storage_1", "click 1");

        // The survey grid's row 0 shows the cargo name and quantity 8, with an empty column
        // between them.
        Assert.Contains("row 0: Valves |  | 8 |", output);
        Assert.Equal("Valves|8|S001|Harbour Trucking", Addon.Value("SELECT U_CargoName || '|' || CAST(U_Quantity AS INT) || '|' || U_DelCode || '|' || U_delName FROM [@PELVIVIO_FF_STG1]"));
        Assert.Equal(new DateTime(2026, 12, 5), Convert.ToDateTime(Addon.Value("SELECT U_ATA FROM [@PELVIVIO_FF_OBNO]")));
    }

    [Fact]
    public void AClearanceStepTakesTheJobsCargoAndTotalsALine()
    {
        AirStep("", "btn_octc", "cell mtx_0 col_14 2 5", "cell mtx_0 col_15 2 100", "click 1");

        // declared late after the arrival of 1 December plus 14 days
        Assert.Equal("999-12345675|H-1|20261215", Addon.Value("SELECT U_MainBill || '|' || U_SplitBill || '|' || REPLACE(SUBSTR(U_LagDeclarationDate, 1, 10), '-', '') FROM [@PELVIVIO_FF_OCTC]"));
        Assert.Equal("Valves|8|0,Pumps|5|500", Addon.Value("SELECT GROUP_CONCAT(U_ProductName || '|' || CAST(U_Quantity AS INT) || '|' || CAST(U_LineTotal AS INT)) FROM (SELECT * FROM [@PELVIVIO_FF_CTC1] ORDER BY LineId)"));
    }

    [Fact]
    public void AnArrivalStepTakesTheJobsBillsAndWritesItsArrivalBack()
    {
        // The bills and the receiver come from the job. Item 55 sets the arrival date, which
        // saving writes back as the job's ATA.
        AirStep("", "btn_oarp", "set 55 20261203", "click 1");

        Assert.Equal("999-12345675|H-1|C001", Addon.Value("SELECT U_MBLNumber || '|' || U_SBLNumber || '|' || U_SBLReceiverCode FROM [@PELVIVIO_FF_OARP]"));
        Assert.Equal(new DateTime(2026, 12, 3), Convert.ToDateTime(Addon.Value("SELECT U_ATA FROM [@PELVIVIO_FF_OBNO]")));
    }

    [Fact]
    public void AContainerNumberGetsItsCheckDigit()
    {
        // The lower-case owner code is upper-cased and a check digit appended. The expected 9
        // matches the ISO 6346 sum of the letter values Z 38, I 19, M 24 and U 32 and the six
        // digits, weighted by 1, 2, 4 … 512: 5564 mod 11 = 9.
        string output = Addon.Start("menu PELVIVIO_SE_Container", "set 4 zimu", "set 5 123456", "click 1");

        Assert.Contains("箱号：ZIMU1234569", output);
    }
}
