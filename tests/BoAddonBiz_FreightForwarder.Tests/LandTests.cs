/*
 * Drives the add-on with scripted command strings through Addon.Start, or through Addon.StartWith
 * after seeding tables with SQL. Each test then checks the saved user tables through Addon.Value
 * queries, and sometimes the output text the run returns. The land quote, sales order and
 * delegation tests build their chain by saving each document in one run. The operation-sheet step
 * tests share seeded jobs, LandJob and OtherJob, and open each step from the job's labels through
 * RunStep or RunOtherSteps. The seeded jobs carry document key 1 and raise the numbering key to 2.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using Xunit;

/// <summary>Land transport (LN) and other business (OR) screens, started from their menus.</summary>
public class LandTests
{
    /// <summary>
    /// Fee lines typed into mtx_1 belong to whichever port row of mtx_4 was last clicked. The joins
    /// on U_FatherLineId check this pairing: Trucking goes to the Shanghai row and Customs to the
    /// Urumqi row.
    /// </summary>
    [Fact]
    public void LandQuoteSavesPortsWithTheirFeeItemsAndRefusesOneWithoutCustomer()
    {
        // Port row 2 is filled only after the right-click on mtx_4 and menu 1292. The fee matrix
        // gets the same sequence before each first fee cell.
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
        // The second "click 1" must be refused with this message, and the header count of 1 on the
        // next line confirms nothing extra was saved.
        Assert.Contains("请重新选择客户，再进行保存", output);
        Assert.Equal(1L, Addon.Value("SELECT COUNT(*) FROM [@PELVIVIO_LN_OQOT]"));
    }

    [Fact]
    public void LandSalesOrderTotalsItsCargoIntoTheHeader()
    {
        // The cargo fields feed both tables: cargo_12 (10) lands in the line's U_Quantity, while
        // cargo_8 (1500.5) and cargo_6 (20000) come out as the header's gross weight and cargo
        // value.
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
        // A sales order is saved first so that it has DocEntry 1, which the delegation then names
        // through "set BaseEntry 1".
        Addon.Start("menu PELVIVIO_LN_SalesOrder", "menu 1282", "set CardCode C001", "set CardName Acme", "click 1",
            "menu PELVIVIO_LN_Delegate", "menu 1282", "set CardCode C001", "set CardName Acme", "set BaseEntry 1",
            "set cargo_12 10", "set cargo_8 1500.5", "set cargo_40 1600", "set cargo_10 12", "set cargo_6 20000",
            "click 1");

        // Saving the delegation changes its base sales order's U_Status to "A", while cargo_40
        // (1600) and cargo_10 (12) land in the delegation's header and line.
        Assert.Equal("A", Addon.Value("SELECT U_Status FROM [@PELVIVIO_LN_OSOD] WHERE DocEntry = 1"));
        Assert.Equal(1600m, Convert.ToDecimal(Addon.Value("SELECT U_BillingWeight FROM [@PELVIVIO_LN_ODLG]")));
        Assert.Equal(12m, Convert.ToDecimal(Addon.Value("SELECT U_Volume FROM [@PELVIVIO_LN_DLG1]")));
    }

    /// <summary>
    /// Seed shared by most tests below: an employee row with userId 1 and the customer C001 (Acme),
    /// which CardCode choices and seeded documents refer to.
    /// </summary>
    const string Company = @"
        INSERT INTO OHEM (empID, userId, firstName, lastName, jobTitle, dept, position) VALUES (1, 1, 'Li', 'Lei', 'Operator', 1, 1);
        INSERT INTO OCRD (CardCode, CardName, CardType) VALUES ('C001', 'Acme', 'C');";

    [Fact]
    public void LandOperationSheetFromADelegationClosesItAndRecordsTheAirWaybillUsed()
    {
        // The seeded delegation is status "R" and points to sales order 1, and an air waybill
        // record 12345678 starts with a use count of 0. The AutoKey update keeps a new delegation
        // from reusing key 1.
        Addon.StartWith(Company + @"
            INSERT INTO [@PELVIVIO_LN_OSOD] (DocEntry, DocNum, U_Status, U_CardCode, U_CardName) VALUES (1, 1, 'A', 'C001', 'Acme');
            INSERT INTO [@PELVIVIO_LN_ODLG] (DocEntry, DocNum, U_SerialNum, U_Status, U_CardCode, U_CardName, U_BaseEntry) VALUES (1, 1, 'LND1', 'R', 'C001', 'Acme', '1');
            INSERT INTO [@PELVIVIO_LN_DLG1] (DocEntry, LineId, VisOrder, U_Quantity, U_GrossWeight, U_Volume) VALUES (1, 1, 0, 10, 1500.5, 12), (1, 2, 1, 4, 200, 1.5);
            UPDATE ONNM SET AutoKey = 2 WHERE ObjectCode = 'PELVIVIO_LN_Delegate';
            INSERT INTO [@PELVIVIO_FF_OAOD] (DocEntry, DocNum, U_OrderNumber, U_Status, U_UseCount) VALUES (1, 1, '12345678', 'P', 0);",
            "menu PELVIVIO_LN_Delegate", "menu 1291", "click btn_copyto", "click 1",
            "set 1000013 12345678", "click 1");

        // The operation sheet sums the delegation's two cargo lines: quantity 10 + 4 = 14 and
        // gross weight 1500.5 + 200 = 1700.5. The delegation's serial LND1 is kept as
        // U_BaseSerial.
        Assert.Equal("C001|PELVIVIO_LN_Delegate|LND1|14|1700.5", Addon.Value("SELECT U_CardCode || '|' || U_BaseType || '|' || U_BaseSerial || '|' || U_Quantity || '|' || U_GrossWeight FROM [@PELVIVIO_LN_OBNO]"));
        Assert.Equal(2L, Addon.Value("SELECT COUNT(*) FROM [@PELVIVIO_LN_BNO1] WHERE DocEntry = 1"));
        // Copying on closes the delegation ("C") and records the new sheet's key 1 as its target,
        // while the sales order's status goes from the seeded "A" to "R".
        Assert.Equal("C|1", Addon.Value("SELECT U_Status || '|' || U_TargetEntry FROM [@PELVIVIO_LN_ODLG]"));
        Assert.Equal("R", Addon.Value("SELECT U_Status FROM [@PELVIVIO_LN_OSOD]"));
        // Entering 12345678 in field 1000013 writes a usage row for that waybill and raises its
        // use count from 0 to 1.
        Assert.Equal("12345678", Addon.Value("SELECT U_OrderNumber FROM [@PELVIVIO_FF_OAOU]"));
        Assert.Equal(1m, Convert.ToDecimal(Addon.Value("SELECT U_UseCount FROM [@PELVIVIO_FF_OAOD]")));
    }

    [Fact]
    public void ALandQuoteBecomesAnOperationSheetThroughItsSalesOrderAndDelegationEachSentOn()
    {
        // One run carries a quote through three documents. The quote is saved, found again with
        // menu 1281, sent, then turned into a sales order with btn_tosod. The sales order is sent
        // and copied on with click 139. The delegation is sent and copied into an operation sheet
        // with btn_copyto.
        string output = Addon.StartWith(Company, "menu PELVIVIO_LN_Quote", "menu 1282", "choose CardCode C001", "set CargoName Machines", "set Quantity 10",
            "cell mtx_4 col_10 1 Urumqi", "cell mtx_4 col_11 1 Almaty", "click 1", "menu 1281", "set 154 1", "click 1", "select 7 R", "click 1",
            "click btn_Send", "forms", "close", "click btn_tosod", "set cargo_8 1500.5", "click 1",
            "menu 1281", "set 1000003 1", "click 1", "click btn_Send", "forms", "close", "click 139", "click 1", "click 1",
            "menu 1281", "set 1000005 1", "click 1", "select 7 R", "click 1", "click btn_Send", "forms", "close",
            "click btn_copyto", "click 1", "set SBL H100", "click 1");

        // There are three btn_Send clicks in the script, so the message form's name is expected
        // exactly three times in the output.
        Assert.Equal(3, Regex.Matches(output, "PELVIVIO_FF_Message_1 ").Count);
        // Quantity 10 and the customer come from the quote, and gross weight 1500.5 is the value
        // typed on the sales order. Both must survive each copy down to the operation sheet.
        Assert.Equal("C001|1|10|1500.5", Addon.Value("SELECT o.U_CardCode || '|' || o.U_BaseEntry || '|' || CAST(l.U_Quantity AS INT) || '|' || l.U_GrossWeight FROM [@PELVIVIO_LN_OSOD] o JOIN [@PELVIVIO_LN_SOD1] l ON l.DocEntry = o.DocEntry"));
        Assert.Equal("PELVIVIO_LN_SalesOrder|1|C|1|10|1500.5", Addon.Value("SELECT d.U_BaseType || '|' || d.U_BaseEntry || '|' || d.U_Status || '|' || d.U_TargetEntry || '|' || CAST(l.U_Quantity AS INT) || '|' || l.U_GrossWeight FROM [@PELVIVIO_LN_ODLG] d JOIN [@PELVIVIO_LN_DLG1] l ON l.DocEntry = d.DocEntry"));
        Assert.Equal("PELVIVIO_LN_Delegate|1|Acme|H100|10|1500.5", Addon.Value("SELECT U_BaseType || '|' || U_BaseEntry || '|' || U_CardName || '|' || U_SBLNumber || '|' || CAST(U_Quantity AS INT) || '|' || U_GrossWeight FROM [@PELVIVIO_LN_OBNO]"));
    }

    [Fact]
    public void OtherOperationSheetSavesItsTermsAndCargo()
    {
        // A bargain code FOB is seeded so that the cargo_72 selection has a value to pick.
        Addon.StartWith(Company + "INSERT INTO [@PELVIVIO_FF_BAMD] (Code, Name) VALUES ('FOB', 'Free on board');",
            "menu PELVIVIO_OR_BusinessOpera", "menu 1282",
            "choose 45 C001", "set SBL H100", "select cargo_72 FOB", "set cargo_12 5", "set cargo_8 80", "click 1");

        Assert.Equal("H100|FOB|5|80", Addon.Value("SELECT U_SBLNumber || '|' || U_Bargain || '|' || U_Quantity || '|' || U_GrossWeight FROM [@PELVIVIO_OR_OBNO]"));
    }

    [Fact]
    public void ChoosingTheCustomerFillsContactAndSalespersonOnLandAndOtherSheets()
    {
        // The customer's salesperson (3, Zhang San) and contact person are seeded so that choosing
        // C001 has something to fill in.
        Addon.StartWith(@"INSERT INTO OSLP (SlpCode, SlpName) VALUES (3, 'Zhang San');
            INSERT INTO OCRD (CardCode, CardName, CardType, SlpCode, CntctPrsn) VALUES ('C001', 'Acme', 'C', 3, 'Mr Wang');
            INSERT INTO OCPR (CntctCode, CardCode, Name) VALUES (1, 'C001', 'Mr Wang');",
            "menu PELVIVIO_LN_Delegate", "menu 1282", "choose CardCode C001", "click 1", "close",
            "menu PELVIVIO_LN_BusinessOpera", "menu 1282", "choose 45 C001", "set SBL H100", "click 1", "close",
            "menu PELVIVIO_OR_BusinessOpera", "menu 1282", "choose 45 C001", "set SBL H101", "click 1");

        // All three sheets must carry the same contact, salesperson name and salesperson code
        // after the same customer is chosen.
        foreach (string sheet in new[] { "LN_ODLG", "LN_OBNO", "OR_OBNO" })
            Assert.Equal("Mr Wang|Zhang San|3", Addon.Value("SELECT U_CntctCode || '|' || U_BusinessMan || '|' || U_BnsManCode FROM [@PELVIVIO_" + sheet + "]"));
    }

    [Fact]
    public void TheShipperListOfALandSheetLeavesOutInactivePartners()
    {
        // Both partners are in QryGroup5, but only P2 has validFor 'Y'. Choosing P1 should find no
        // record, and choosing P2 should leave it in the Shipper field of the dumped form.
        string output = Addon.StartWith(@"INSERT INTO OCRD (CardCode, CardName, CardType, QryGroup5, validFor) VALUES ('P1', 'Old Lines', 'S', 'Y', 'N'), ('P2', 'New Lines', 'S', 'Y', 'Y');",
            "menu PELVIVIO_LN_BusinessOpera", "menu 1282", "choose Shipper P1", "choose Shipper P2", "form");

        Assert.Contains("No matching records found in OCRD", output);
        Assert.Contains("Shipper EDIT = \"P2\"", output);
    }

    /// <summary>A land job with two cargo lines and every step switched on; the steps open from its labels.</summary>
    const string LandJob = Company + @"
        INSERT INTO OCRD (CardCode, CardName, CardType) VALUES ('S002', 'Depot Co', 'S');
        INSERT INTO OCRN (CurrCode, CurrName, DocCurrCod) VALUES ('USD', 'US dollar', 'USD');
        INSERT INTO [@PELVIVIO_FF_OPCT] (Code, Name) VALUES ('BOX', 'Box'), ('PLT', 'Pallet');
        INSERT INTO [@PELVIVIO_LN_OBNO] (DocEntry, DocNum, UserSign, U_SerialNum, U_Status, U_CardCode, U_CardName, U_MBLNumber, U_SBLNumber, U_ATA,
            U_Quantity, U_GrossWeight, U_CargoValue, U_CargoValueUnit, U_IsPickup, U_IsInsure, U_IsCustoms, U_IsWarehouse, U_IsClearance)
            VALUES (1, 1, 1, 'LN001', 'P', 'C001', 'Acme', 'M100', 'H100', '2026-03-25', 14, 1700.5, 23000, 'USD', 'Y', 'Y', 'Y', 'Y', 'Y');
        INSERT INTO [@PELVIVIO_LN_BNO1] (DocEntry, LineId, VisOrder, U_CargoName, U_Quantity, U_GrossWeight, U_BillingWeight, U_Volume, U_PackForm)
            VALUES (1, 1, 0, 'Machines', 10, 1500.5, 1600, 12, 'BOX'), (1, 2, 1, 'Spare parts', 4, 200, 250, 1.5, 'PLT');
        INSERT INTO [@PELVIVIO_LN_BNO3] (DocEntry, LineId, VisOrder) VALUES (1, 1, 0);
        INSERT INTO [@PELVIVIO_LN_BNO4] (DocEntry, LineId, VisOrder) VALUES (1, 1, 0);
        UPDATE ONNM SET AutoKey = 2 WHERE ObjectCode = 'PELVIVIO_LN_BusinessOpera';";

    /// <summary>
    /// Opens the seeded land job with menu 1291, clicks the given step label on it, then runs the
    /// step's own commands. The returned output is what the run printed.
    /// </summary>
    static string RunStep(string label, params string[] commands)
    {
        string[] open = { "menu PELVIVIO_LN_BusinessOpera", "menu 1291", "click " + label };
        return Addon.StartWith(LandJob, open.Concat(commands).ToArray());
    }

    [Fact]
    public void LandPickupCopiesTheChosenCargoLine()
    {
        RunStep("btn_opup", "select 1000007 2", "click 1");

        Assert.Equal("1|2|4|250|PLT", Addon.Value("SELECT U_BaseEntry || '|' || U_BaseLine || '|' || U_CargoQuantity || '|' || U_Weight || '|' || U_PackagedForm FROM [@PELVIVIO_LN_OPUP]"));
    }

    [Fact]
    public void LandInsuranceAddsThePremiumToTheCargoValue()
    {
        // With 10 entered in field 52, the insured amount is 23000 plus 10 percent of it: 23000 +
        // 2300 = 25300.
        RunStep("btn_oisu", "set 52 10", "click 1");

        Assert.Equal("23000|USD|25300", Addon.Value("SELECT U_CargoValue || '|' || U_Currency || '|' || U_AmountInsured FROM [@PELVIVIO_LN_OISU]"));
    }

    [Fact]
    public void LandStorageTakesOnlyASupplierForItsCargoLine()
    {
        // C001 is a customer and S002 a supplier. The first choice must fail with no matching
        // record, and only S002 with its name ends up on the storage line.
        string output = RunStep("btn_ostg", "set CargoName Machines", "set Quantity 10", "choose DelCode C001", "choose DelCode S002", "click 1");

        Assert.Contains("No matching records found in OCRD", output);
        Assert.Equal("1|Machines|10|S002|Depot Co", Addon.Value("SELECT T0.U_BaseEntry || '|' || U_CargoName || '|' || U_Quantity || '|' || U_DelCode || '|' || U_delName FROM [@PELVIVIO_LN_OSTG] T0 JOIN [@PELVIVIO_LN_STG1] T1 ON T0.DocEntry = T1.DocEntry"));
    }

    [Fact]
    public void LandDeclarationCopiesTheJobAndTotalsItsGoodsLines()
    {
        // The col_15 values are multiplied by each line's quantity: Machines 10 × 2.5 = 25 and
        // Spare parts 4 × 100 = 400. The header takes the job's bills and its totals of 14 and
        // 1700.5.
        RunStep("btn_oact", "cell mtx_0 col_15 1 2.5", "cell mtx_0 col_15 2 100", "click 1");

        Assert.Equal("M100|H100|14|1700.5", Addon.Value("SELECT U_MainBill || '|' || U_SplitBill || '|' || U_TotalNumber || '|' || U_TotalWeight FROM [@PELVIVIO_LN_OATC]"));
        Assert.Equal("Machines|25,Spare parts|400", Addon.Value("SELECT GROUP_CONCAT(U_ProductName || '|' || U_LineTotal) FROM [@PELVIVIO_LN_ATC1]"));
    }

    [Fact]
    public void LandClearanceIsDueFourteenDaysAfterArrival()
    {
        RunStep("btn_octc", "click 1");

        // The job's arrival date 2026-03-25 plus 14 days gives 2026-04-08.
        Assert.Equal(new DateTime(2026, 4, 8), Convert.ToDateTime(Addon.Value("SELECT U_LagDeclarationDate FROM [@PELVIVIO_LN_OCTC]")));
        // One clearance line is expected per job cargo line, so two lines.
        Assert.Equal(2L, Addon.Value("SELECT COUNT(*) FROM [@PELVIVIO_LN_CTC1]"));
    }

    /// <summary>An other-business job with two cargo lines, its house bill's receiver and all seven steps switched on.</summary>
    const string OtherJob = Company + @"
        INSERT INTO OCRN (CurrCode, CurrName, DocCurrCod) VALUES ('USD', 'US dollar', 'USD');
        INSERT INTO [@PELVIVIO_FF_OPCT] (Code, Name) VALUES ('BOX', 'Box'), ('PLT', 'Pallet');
        INSERT INTO [@PELVIVIO_OR_OBNO] (DocEntry, DocNum, UserSign, U_SerialNum, U_Status, U_CardCode, U_CardName, U_MBLNumber, U_SBLNumber, U_ATA,
            U_Quantity, U_GrossWeight, U_CargoValue, U_CargoValueUnit, U_IsPickup, U_IsInsure, U_IsCustoms, U_IsWarehouse, U_IsDelivery, U_IsClearance, U_IsArrivePort)
            VALUES (1, 1, 1, 'OR001', 'P', 'C001', 'Acme', 'M200', 'H200', '2026-05-10', 14, 1700.5, 23000, 'USD', 'Y', 'Y', 'Y', 'Y', 'Y', 'Y', 'Y');
        INSERT INTO [@PELVIVIO_OR_BNO1] (DocEntry, LineId, VisOrder, U_CargoName, U_Quantity, U_GrossWeight, U_BillingWeight, U_Volume, U_PackForm)
            VALUES (1, 1, 0, 'Machines', 10, 1500.5, 1600, 12, 'BOX'), (1, 2, 1, 'Spare parts', 4, 200, 250, 1.5, 'PLT');
        INSERT INTO [@PELVIVIO_OR_BNO3] (DocEntry, LineId, VisOrder) VALUES (1, 1, 0);
        INSERT INTO [@PELVIVIO_OR_BNO4] (DocEntry, LineId, VisOrder, U_Receiver, U_ReceiverCode) VALUES (1, 1, 0, 'Acme', 'C001');
        UPDATE ONNM SET AutoKey = 2 WHERE ObjectCode = 'PELVIVIO_OR_BusinessOpera';";

    /// <summary>Each step of the job: its label on the sheet, what the user enters, and how its record reads from the job.</summary>
    static readonly string[][] OtherSteps =
    {
        new[] { "btn_opup", "", "SELECT U_BaseEntry || '|' || U_BaseLine || '|' || U_CargoQuantity || '|' || U_Weight || '|' || U_PackagedForm FROM [@PELVIVIO_OR_OPUP]", "1|1|10|1600|BOX" },
        new[] { "btn_oisu", "set 52 10", "SELECT U_BaseEntry || '|' || U_CargoValue || '|' || U_Currency || '|' || U_AmountInsured FROM [@PELVIVIO_OR_OISU]", "1|23000|USD|25300" },
        new[] { "btn_oact", "cell mtx_0 col_15 2 100", "SELECT T0.U_BaseEntry || '|' || U_MainBill || '|' || U_TotalNumber || '|' || U_ProductName || '|' || U_LineTotal FROM [@PELVIVIO_OR_OATC] T0 JOIN [@PELVIVIO_OR_ATC1] T1 ON T1.DocEntry = T0.DocEntry AND T1.LineId = 2", "1|M200|14|Spare parts|400" },
        new[] { "btn_ostg", "set CargoName Machines", "SELECT T0.U_BaseEntry || '|' || U_SerialNum || '|' || U_SBLNumber || '|' || U_CargoName FROM [@PELVIVIO_OR_OSTG] T0 JOIN [@PELVIVIO_OR_STG1] T1 ON T1.DocEntry = T0.DocEntry", "1|OR001|H200|Machines" },
        new[] { "btn_odlv", "select 1000006 2", "SELECT U_BaseEntry || '|' || U_BaseLine || '|' || U_CargoQuantity || '|' || U_Weight FROM [@PELVIVIO_OR_ODLV]", "1|2|4|250" },
        new[] { "btn_octc", "", "SELECT U_BaseEntry || '|' || U_SplitBill || '|' || date(U_LagDeclarationDate) || '|' || (SELECT COUNT(*) FROM [@PELVIVIO_OR_CTC1]) FROM [@PELVIVIO_OR_OCTC]", "1|H200|2026-05-24|2" },
        new[] { "btn_oarp", "", "SELECT U_BaseEntry || '|' || U_MBLNumber || '|' || U_SBLReceiverName || '|' || U_CargoNumber FROM [@PELVIVIO_OR_OARP]", "1|M200|Acme|14" },
    };

    /// <summary>Opens the job on its sheet and, step by step, clicks the step's label, runs these commands on the step and closes it.</summary>
    static string RunOtherSteps(string seed, Func<string[], string[]> onStep)
    {
        // Builds one long script so that every step runs in the same session against the same
        // seeded job.
        var commands = new List<string> { "menu PELVIVIO_OR_BusinessOpera", "menu 1291" };
        // After each step, "close" shuts the step form and the job form is activated again, so the
        // next label click lands on the job. Empty entries, from steps with no input, are dropped.
        foreach (string[] step in OtherSteps)
            commands.AddRange(new[] { "click " + step[0] }.Concat(onStep(step)).Concat(new[] { "close", "activate PELVIVIO_OR_BusinessOpera_1" }).Where(c => c != ""));
        return Addon.StartWith(seed, commands.ToArray());
    }

    [Fact]
    public void OtherJobStepsOpenFromTheJobAndSaveToTheirTables()
    {
        RunOtherSteps(OtherJob, step => new[] { step[1], "click 1" });

        foreach (string[] step in OtherSteps)
            Assert.Equal(step[3], Addon.Value(step[2]));
    }

    [Fact]
    public void OtherJobStepsReopenFromTheirListAsSaved()
    {
        // Each step's table is seeded with a record for job 1 holding a marker value, 991 to M997.
        // Each step form is only dumped with "form", so the output shows what the step opened.
        string output = RunOtherSteps(OtherJob + @"
            INSERT INTO [@PELVIVIO_OR_OPUP] (DocEntry, DocNum, U_BaseEntry, U_BaseLine, U_CargoQuantity, U_Weight) VALUES (1, 1, '1', 2, 3, 991);
            INSERT INTO [@PELVIVIO_OR_OISU] (DocEntry, DocNum, U_BaseEntry, U_CargoValue, U_InsurancePremium, U_AmountInsured) VALUES (1, 1, '1', 23000, 7, 992);
            INSERT INTO [@PELVIVIO_OR_OATC] (DocEntry, DocNum, U_BaseEntry, U_MainBill) VALUES (1, 1, '1', 'M993');
            INSERT INTO [@PELVIVIO_OR_OSTG] (DocEntry, DocNum, U_BaseEntry) VALUES (1, 1, '1');
            INSERT INTO [@PELVIVIO_OR_STG1] (DocEntry, LineId, VisOrder, U_CargoName) VALUES (1, 1, 0, 'Crates994');
            INSERT INTO [@PELVIVIO_OR_ODLV] (DocEntry, DocNum, U_BaseEntry, U_BaseLine, U_Weight) VALUES (1, 1, '1', 1, 995);
            INSERT INTO [@PELVIVIO_OR_OCTC] (DocEntry, DocNum, U_BaseEntry, U_SplitBill) VALUES (1, 1, '1', 'H996');
            INSERT INTO [@PELVIVIO_OR_OARP] (DocEntry, DocNum, U_BaseEntry, U_MBLNumber) VALUES (1, 1, '1', 'M997');",
            step => new[] { "form" });

        // Each marker must appear quoted in the dumped forms, showing that every step opened its
        // saved record.
        foreach (string saved in new[] { "991", "992", "M993", "Crates994", "995", "H996", "M997" })
            Assert.Contains("\"" + saved + "\"", output);
        // No dumped form may be in ADD_MODE, so no step fell back to a new, empty record.
        Assert.DoesNotContain("mode=ADD_MODE", output);
    }
}
