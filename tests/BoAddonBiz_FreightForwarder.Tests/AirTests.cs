/*
 * Drives the add-on through scripted user commands for the air freight module and its BJS airport
 * documents, then checks the rows left in the database and the messages in the returned output.
 * Most tests call Airlines first, then start the add-on with a command list, often built with
 * Concat from the shared Master, Quote or Sheet steps. Results are read back with Addon.Value,
 * usually as one string of several columns joined with '|', so a single assertion covers a whole
 * row. Master and Quote end with a close, so appended steps start from the main menu. Sheet leaves
 * its new sheet open and unsaved for the test to finish.
 */
using Xunit;

/// <summary>
/// Air freight and the master air waybill stock: each job through the add-on's start.
/// </summary>
public class AirTests
{
    /// <summary>
    /// Set after the first seeding, so the inserts run at most once per test process; being static,
    /// it is shared by every test in the class.
    /// </summary>
    static bool seeded;

    /// <summary>
    /// The company's airline list and customers (no screen of the module keeps it): added once to the database that
    /// every run starts from.
    /// </summary>
    static void Airlines()
    {
        // Returning early keeps a second call from inserting the same keys again.
        if (seeded) return;
        // Two airline codes, two customers and one supplier; the tests pick these by code, and
        // FFV01 has card type S, so a customer-only choice refuses it.
        Addon.Seed("INSERT INTO [@PELVIVIO_FF_OARL] (DocEntry, DocNum, U_UseCode, U_AirLineName) VALUES (1, 1, '999', 'Air China'), (2, 2, '781', 'China Eastern');"
            + "INSERT INTO OCRD (CardCode, CardName, CardType) VALUES ('FFC01', 'Beijing Trading', 'C'), ('FFC02', 'Tianjin Export', 'C'), ('FFV01', 'Air Agent', 'S')");
        seeded = true;
    }

    [Fact]
    public void MasterAirWaybillsAreRegisteredWithTheirAirline()
    {
        Airlines();
        // The first master is typed by airline code and the second is chosen from the list; in
        // both cases the saved row takes the airline's name from the list.
        Addon.Start("menu PELVIVIO_FF_AirOrder",
            "set 5 999", "set 9 12345678", "click 1",
            "choose 5 781", "set 9 87654321", "click 1");

        // A newly registered master is in status P.
        Assert.Equal("Air China|P", Addon.Value("SELECT U_Airline || '|' || U_Status FROM [@PELVIVIO_FF_OAOD] WHERE U_OrderNumber = '12345678'"));
        Assert.Equal("781|China Eastern", Addon.Value("SELECT U_AirlineCode || '|' || U_Airline FROM [@PELVIVIO_FF_OAOD] WHERE U_OrderNumber = '87654321'"));
    }

    [Fact]
    public void AnAirlineCodeOffTheListOrANumberWithoutEightDigitsIsRefused()
    {
        Airlines();
        // Code 555 is not in the airline list and 1234 has only four digits, so the one save is
        // refused for both reasons and no master row is written.
        string output = Addon.Start("menu PELVIVIO_FF_AirOrder", "set 5 555", "set 9 1234", "click 1");

        Assert.Contains("提单代码不存在[航空公司]列表中", output);
        Assert.Contains("主单号不符合规则", output);
        Assert.Equal(0L, Addon.Value("SELECT COUNT(*) FROM [@PELVIVIO_FF_OAOD]"));
    }

    /// <summary>
    /// Registers master 12345678 under code 999 and closes the form.
    /// </summary>
    static readonly string[] Master = { "menu PELVIVIO_FF_AirOrder", "set 5 999", "set 9 12345678", "click 1", "close" };

    [Fact]
    public void AMasterAirWaybillIsTakenOutSentAndClosedWithTheSettlementDate()
    {
        Airlines();
        // Choosing master 1 stores the use's number as airline code, dash and number. The use is
        // then reopened in find mode by its number and sent. Entering an invoice number and a
        // settlement date closes both the use and its master.
        Addon.Start(Concat(Master, "menu PELVIVIO_FF_AirOrderUsed",
            "choose 9 1", "choose 11 FFC01", "set 15 Mr Wang", "set 17 LAX", "set 19 Los Angeles", "click 1",
            "menu 1281", "set 3 1", "click 1", "click btn_Send",
            "set 37 PI-1001", "set 914_1 20261231", "click 1"));

        Assert.Equal("999-12345678|Beijing Trading|C|PI-1001", Addon.Value("SELECT U_OrderNumber || '|' || U_Company || '|' || U_Status || '|' || U_InvoiceNum FROM [@PELVIVIO_FF_OAOU]"));
        // One use leaves the master's use count at 1.
        Assert.Equal("C|1", Addon.Value("SELECT U_Status || '|' || U_UseCount FROM [@PELVIVIO_FF_OAOD]"));
    }

    [Fact]
    public void AnUnknownMasterIsNotTakenOutAndAnIncompleteUseIsNotSent()
    {
        Airlines();
        // The typed number matches no master, so nothing is taken out. The second use has no
        // destination port, so sending is refused; the use stays in P and its master shows R.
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
        // The supplier FFV01 is not found among the partners offered, so only FFC01 is taken. Each
        // fee typed into mtx_1 belongs to the port row last clicked in mtx_4, which is how the
        // surcharge ends up under PVG and the freight under LAX.
        string output = Addon.Start("menu PELVIVIO_FF_Quote", "menu 1282",
            "choose CardCode FFV01", "choose CardCode FFC01",
            "cell mtx_4 col_10 1 PEK", "cell mtx_4 col_11 1 LAX", "rclick mtx_4", "menu 1292",
            "cell mtx_4 col_10 2 PVG", "cell mtx_4 col_11 2 FRA",
            "clickcell mtx_4 col_f 1", "rclick mtx_1", "menu 1292", "cell mtx_1 col_14 1 Air freight",
            "clickcell mtx_4 col_f 2", "rclick mtx_1", "menu 1292", "cell mtx_1 col_14 1 Fuel surcharge",
            "click 1");

        Assert.Contains("No matching records found in OCRD", output);
        Assert.Equal("Beijing Trading", Addon.Value("SELECT U_CardName FROM [@PELVIVIO_FF_OQOT]"));
        // U_FatherLineId of a fee line holds the LineId of its port line in QOT4.
        Assert.Equal("Fuel surcharge", Addon.Value("SELECT T1.U_ItemName FROM [@PELVIVIO_FF_QOT1] T1 JOIN [@PELVIVIO_FF_QOT4] T4 ON T4.LineId = T1.U_FatherLineId WHERE T4.U_StartPort = 'PVG'"));
        Assert.Equal("Air freight", Addon.Value("SELECT T1.U_ItemName FROM [@PELVIVIO_FF_QOT1] T1 JOIN [@PELVIVIO_FF_QOT4] T4 ON T4.LineId = T1.U_FatherLineId WHERE T4.U_EndPort = 'LAX'"));
    }

    /// <summary>
    /// A saved air quote 1 for FFC01: 5 pieces of Electronics from PEK to LAX.
    /// </summary>
    static readonly string[] Quote = { "menu PELVIVIO_FF_Quote", "menu 1282", "choose CardCode FFC01", "set CargoName Electronics", "set Quantity 5",
        "cell mtx_4 col_10 1 PEK", "cell mtx_4 col_11 1 LAX", "click 1", "close" };

    [Fact]
    public void AirSalesOrderTakesTheCustomerAndCargoOfItsQuote()
    {
        Airlines();
        // Choosing quote 1 as the price sheet brings over the customer and the quantity; the gross
        // weight is typed on the order itself.
        Addon.Start(Concat(Quote, "menu PELVIVIO_FF_SalesOrder", "choose PriceSheet 1", "set cargo_8 120.5", "click 1"));

        Assert.Equal("FFC01|1", Addon.Value("SELECT U_CardCode || '|' || U_PriceSheetNo FROM [@PELVIVIO_FF_OSOD]"));
        Assert.Equal("5|120.5", Addon.Value("SELECT CAST(U_Quantity AS INT) || '|' || U_GrossWeight FROM [@PELVIVIO_FF_SOD1]"));
    }

    [Fact]
    public void AnAirQuoteBecomesAnOperationSheetThroughItsSalesOrderAndDelegationEachSentOn()
    {
        Airlines();
        // Quote 1 is reopened and approved, then sent on to a sales order, the order to a
        // delegation and the delegation to an operation sheet. Each send opens one message form,
        // which is closed before the next step.
        string output = Addon.Start(Concat(Quote, "menu PELVIVIO_FF_Quote", "menu 1281", "set 154 1", "click 1", "select 7 R", "click 1",
            "click btn_Send", "forms", "close", "click btn_tosod", "set cargo_8 120.5", "click 1",
            "menu 1281", "set 1000003 1", "click 1", "click btn_Send", "forms", "close", "click 139", "click 1", "click 1",
            "menu 1281", "set 1000005 1", "click 1", "select 7 R", "click 1", "click btn_Send", "forms", "close",
            "click btn_copyto", "click 1", "set SBL H-001", "click 1"));

        // Three sends, so three message forms appear in the output.
        Assert.Equal(3, System.Text.RegularExpressions.Regex.Matches(output, "PELVIVIO_FF_Message_1 ").Count);
        Assert.Equal("FFC01|1|5|120.5", Addon.Value("SELECT o.U_CardCode || '|' || o.U_BaseEntry || '|' || CAST(l.U_Quantity AS INT) || '|' || l.U_GrossWeight FROM [@PELVIVIO_FF_OSOD] o JOIN [@PELVIVIO_FF_SOD1] l ON l.DocEntry = o.DocEntry"));
        // The delegation records the sales order as its base, status C, and the sheet copied from
        // it as its target.
        Assert.Equal("PELVIVIO_FF_SalesOrder|1|C|1|5|120.5", Addon.Value("SELECT d.U_BaseType || '|' || d.U_BaseEntry || '|' || d.U_Status || '|' || d.U_TargetEntry || '|' || CAST(l.U_Quantity AS INT) || '|' || l.U_GrossWeight FROM [@PELVIVIO_FF_ODLG] d JOIN [@PELVIVIO_FF_DLG1] l ON l.DocEntry = d.DocEntry"));
        Assert.Equal("PELVIVIO_FF_Delegate|1|Beijing Trading|H-001|5|120.5", Addon.Value("SELECT U_BaseType || '|' || U_BaseEntry || '|' || U_CardName || '|' || U_SBLNumber || '|' || CAST(U_Quantity AS INT) || '|' || U_GrossWeight FROM [@PELVIVIO_FF_OBNO]"));
    }

    [Fact]
    public void AirDelegationIsSavedForItsCustomerWithTheCargoTotals()
    {
        Airlines();
        Addon.Start("menu PELVIVIO_FF_Delegate", "choose CardCode FFC01", "set cargo_12 2", "set cargo_8 88.5", "click 1");

        Assert.Equal("Beijing Trading|88.5", Addon.Value("SELECT U_CardName || '|' || U_GrossWeight FROM [@PELVIVIO_FF_ODLG]"));
        Assert.Equal(2L, Addon.Value("SELECT CAST(U_Quantity AS INT) FROM [@PELVIVIO_FF_DLG1]"));
    }

    /// <summary>
    /// An unsaved new operation sheet for FFC01 with house bill H-001, 2 pieces and weight 120.5;
    /// each test adds its own fields and the save.
    /// </summary>
    static readonly string[] Sheet = { "menu PELVIVIO_FF_BusinessOpera", "menu 1282", "choose 45 FFC01", "set SBL H-001", "set cargo_12 2", "set cargo_40 120.5" };

    [Fact]
    public void AirOperationSheetSavesItsPrepaidAndCollectChargesAndRecordsTheAirWaybillUse()
    {
        Airlines();
        // Prepaid master freight is 3.2 × 120.5 = 385.6. The other charges 50 + 20 + 30 = 100 stay
        // collect. The sub-bill freight 4 × 120.5 = 482 is collect. Entering master 12345678 also
        // records a use of that master.
        Addon.Start(Concat(Master, Concat(Sheet, "set 1000013 12345678",
            "select MFreightPay PP", "set MPrice 3.2", "set 191 50", "set 193 20", "set 1000064 30",
            "set SPrice 4", "select SFreightPay CC", "click cb_opup", "click cb_oarp", "click 1")));

        Assert.Equal("385.6|385.6|100|100", Addon.Value("SELECT U_PWeightCharge || '|' || U_PTPOTC || '|' || U_CTOCDC || '|' || U_CTPOTC FROM [@PELVIVIO_FF_BNO3]"));
        Assert.Equal("482|482", Addon.Value("SELECT U_CWeightCharge || '|' || U_CTPOTC FROM [@PELVIVIO_FF_BNO4]"));
        // Only pickup and arrival at port were ticked, so warehouse stays N.
        Assert.Equal("Y|Y|N", Addon.Value("SELECT U_IsPickup || '|' || U_IsArrivePort || '|' || U_IsWarehouse FROM [@PELVIVIO_FF_OBNO]"));
        Assert.Equal("12345678|Air China|1", Addon.Value("SELECT u.U_OrderNumber || '|' || u.U_Airline || '|' || o.U_UseCount FROM [@PELVIVIO_FF_OAOU] u, [@PELVIVIO_FF_OAOD] o"));
    }

    [Fact]
    public void SwitchingTheMasterBillsOtherChargesToPrepaidMovesThemIntoThePrepaidTotal()
    {
        Airlines();
        // With the other charges prepaid, 50 + 20 = 70 joins the freight of 385.6, giving a
        // prepaid total of 455.6, and both collect totals fall to 0.
        Addon.Start(Concat(Sheet, "select MFreightPay PP", "set MPrice 3.2", "set 191 50", "set 193 20", "select MOtherPay PP", "click 1"));

        Assert.Equal("70|455.6|0|0", Addon.Value("SELECT U_PTOCDC || '|' || U_PTPOTC || '|' || U_CTOCDC || '|' || U_CTPOTC FROM [@PELVIVIO_FF_BNO3]"));
    }

    [Fact]
    public void TickingWarehouseMakesTheStorageRecordThatFollowsTheSheetUntilUnticked()
    {
        Airlines();
        // Ticking warehouse makes a storage record based on sheet 1 when the sheet is saved;
        // changing the quantity to 5 on the reopened sheet updates that record's line.
        Addon.Start(Concat(Sheet, "set cargo_24 Electronics", "click cb_ostg", "click 1",
            "menu 1281", "set 3 1", "click 1", "set cargo_12 5", "click 1"));
        Assert.Equal("H-001|Beijing Trading|Electronics|5", Addon.Value("SELECT h.U_SBLNumber || '|' || h.U_CardName || '|' || l.U_CargoName || '|' || CAST(l.U_Quantity AS INT) FROM [@PELVIVIO_FF_OSTG] h JOIN [@PELVIVIO_FF_STG1] l ON l.DocEntry = h.DocEntry WHERE h.U_BaseEntry = '1'"));

        // A second start: the sheet is saved with warehouse ticked, then reopened and unticked
        // with its prompt answered by the first button, and the storage record is gone.
        Addon.Start(Concat(Sheet, "click cb_ostg", "click 1", "menu 1281", "set 3 1", "click 1", "answer 1", "click cb_ostg", "click 1"));
        Assert.Equal(0L, Addon.Value("SELECT COUNT(*) FROM [@PELVIVIO_FF_OSTG]"));
    }

    [Fact]
    public void ATransitSheetIsMadeFromTheFirstWithItsModeAndLinkedBack()
    {
        Airlines();
        // AIR has type Air while TT has none. The onward transit is ticked with TT chosen; from
        // the reopened sheet, x-GoOn opens the second sheet, which is saved for FFC02 with H-002.
        Addon.StartWith("INSERT INTO [@PELVIVIO_FF_OMOT] (Code, Name, U_Type) VALUES ('AIR', 'Air', 'Air'), ('TT', 'Truck transit', NULL)",
            Concat(Sheet, "click cb_GoOn", "select x-57 TT", "click 1", "menu 1281", "set 3 1", "click 1",
            "click x-GoOn", "choose 45 FFC02", "set SBL H-002", "click 1"));

        // The new sheet keeps the chosen mode and points back to sheet 1.
        Assert.Equal("TT|PELVIVIO_FF_BusinessOpera|1", Addon.Value("SELECT U_TransportType || '|' || U_BaseType || '|' || U_BaseEntry FROM [@PELVIVIO_FF_OBNO] WHERE DocEntry = 2"));
        // Sheet 1 in turn points forward to DocEntry 2 and its house bill.
        Assert.Equal("Y|2|H-002", Addon.Value("SELECT U_IsOnwardTransit || '|' || U_TargetEntry || '|' || U_TargetSBLNum FROM [@PELVIVIO_FF_OBNO] WHERE DocEntry = 1"));
    }

    [Fact]
    public void AnOperationSheetNeedsAHouseBillNumberNotUsedBefore()
    {
        Airlines();
        // The first save has no house bill and is refused, and the second saves H-001. A later
        // sheet reusing H-001 is refused, leaving one row.
        string output = Addon.Start("menu PELVIVIO_FF_BusinessOpera", "menu 1282", "choose 45 FFC01", "click 1", "set SBL H-001", "click 1",
            "menu 1282", "choose 45 FFC02", "set SBL H-001", "click 1");

        Assert.Contains("分单号不能为空", output);
        Assert.Contains("分单号不能重复", output);
        Assert.Equal(1L, Addon.Value("SELECT COUNT(*) FROM [@PELVIVIO_FF_OBNO]"));
    }

    [Fact]
    public void AnOperationSheetIsCreatedFromASentAirWaybillUse()
    {
        Airlines();
        // Copying the sent use to a sheet brings over its master number, customer, contact and
        // destination port.
        Addon.Start(Concat(Master, "menu PELVIVIO_FF_AirOrderUsed", "choose 9 1", "choose 11 FFC01", "set 15 Mr Wang", "set 17 LAX",
            "set 19 Los Angeles", "click 1", "menu 1281", "set 3 1", "click 1", "click btn_Send", "click btn_copyto", "set SBL H-009", "click 1"));

        Assert.Equal("PELVIVIO_FF_AirOrderUsed|1|999-12345678|Beijing Trading|Mr Wang|LAX", Addon.Value("SELECT U_BaseType || '|' || U_BaseEntry || '|' || U_MBLNumber || '|' || U_CardName || '|' || U_CntctCode || '|' || U_EndPortCode FROM [@PELVIVIO_FF_OBNO]"));
        // The use count stays at 1: the sheet made from the use does not count it a second time.
        Assert.Equal(1L, Addon.Value("SELECT CAST(U_UseCount AS INT) FROM [@PELVIVIO_FF_OAOD]"));
    }

    /// <summary>The airport's transport modes, numbering rules of the BJS documents and charge items.</summary>
    const string Bjs = "INSERT INTO [@PELVIVIO_FF_OMOT] (Code, Name, U_Type) VALUES ('A', 'Air', 'Air'), ('T', 'Truck transit', NULL);"
        + "INSERT INTO [@PELVIVIO_FF_ONNM] (Code, Name, U_ObjectCode, U_Length, U_IsAutoKey) VALUES ('1', 'Apply', 'PELVIVIO_FF_ApplyCustoms', 3, 'Y'), ('2', 'Clearance', 'PELVIVIO_FF_Clearance', 3, 'Y'), ('3', 'Storage', 'PELVIVIO_FF_Storage', 3, 'Y');"
        + "INSERT INTO [@PELVIVIO_FF_NNM1] (Code, LineId, U_CharType, U_Chars) VALUES ('1', 1, 'F', 'SB'), ('2', 1, 'F', 'BG'), ('3', 1, 'F', 'RK');"
        + "INSERT INTO OITM (ItemCode, ItemName, CodeBars) VALUES ('F01', 'Terminal handling', 'THC'), ('F02', 'Storage charge', 'STO'), ('F03', 'Document fee', 'DOC')";

    [Fact]
    public void BjsCustomsApplicationIsNumberedByItsTransportTypeAndNeedsACustomer()
    {
        Airlines();
        // The first save has no customer and is refused. The saved application's serial is its
        // transport type T, followed by the characters SB of rule 1 and a three-digit number.
        string output = Addon.StartWith(Bjs, "menu PELVIVIO_FF_ApplyCustoms_BJS", "select cmb_tt T", "click 1",
            "choose 123 FFC01", "set 29 999-12345678", "set 111 H-001", "click 1");

        Assert.Contains("[客户]缺失", output);
        Assert.Equal("TSB002|T|Beijing Trading|999-12345678|H-001", Addon.Value("SELECT U_BaseSerial || '|' || U_TransportType || '|' || U_CardName || '|' || U_MainBill || '|' || U_SplitBill FROM [@PELVIVIO_FF_OATC]"));
    }

    [Fact]
    public void ABrowsedCustomsApplicationKeepsItsDate()
    {
        // The seeded application is opened as the last record and only its master bill is changed;
        // the saved date must still be the seeded one.
        Addon.StartWith(Bjs + @";INSERT INTO [@PELVIVIO_FF_OATC] (DocEntry, DocNum, Object, U_TransportType, U_DocDate, U_CardCode, U_CardName)
                VALUES (1, 1, 'PELVIVIO_FF_ApplyCustoms_BJS', 'T', '2026-01-05', 'FFC01', 'Beijing Trading');",
            "menu PELVIVIO_FF_ApplyCustoms_BJS", "menu 1291", "set 29 999-12345678", "click 1");

        // SUBSTR keeps only the date part, whatever time the column holds.
        Assert.Equal("2026-01-05|999-12345678", Addon.Value("SELECT SUBSTR(U_DocDate, 1, 10) || '|' || U_MainBill FROM [@PELVIVIO_FF_OATC]"));
    }

    [Fact]
    public void BjsCustomsClearancesAreSavedOneAfterTheOtherWithTheirSerialNumbers()
    {
        Airlines();
        // Both clearances take numbers from rule 2 in turn, BG001 then BG002, and the second keeps
        // its own customer's name.
        Addon.StartWith(Bjs, "menu PELVIVIO_FF_Clearance_BJS", "choose 123 FFC01", "set 111 H-001", "click 1", "choose 123 FFC02", "click 1");

        Assert.Equal("BG001|FFC01|H-001", Addon.Value("SELECT U_BaseSerial || '|' || U_CardCode || '|' || U_SplitBill FROM [@PELVIVIO_FF_OCTC] WHERE DocEntry = 1"));
        Assert.Equal("BG002|Tianjin Export", Addon.Value("SELECT U_BaseSerial || '|' || U_CardName FROM [@PELVIVIO_FF_OCTC] WHERE DocEntry = 2"));
    }

    [Fact]
    public void BjsWarehouseInWritesTheArrivalToTheSheetAndBillsItsCashChargesAsAnOrderAndADeliveryAndPrintsTheBill()
    {
        Airlines();
        // The cash bill is a report imported into the client: its menu (OCMN) and its definition in the start folder.
        string folder = System.IO.Path.GetDirectoryName((string)Addon.Value("SELECT file FROM pragma_database_list WHERE name = 'main'"));
        System.IO.Directory.CreateDirectory(System.IO.Path.Combine(folder, "Reports"));
        System.IO.File.WriteAllText(System.IO.Path.Combine(folder, "Reports", "机场现结账单.rpt"), "<Report Title=\"Cash bill\"><Parameter Name=\"DocEntry\"/>"
            + "<Query>SELECT T1.ItemCode, T1.Price FROM ODLN T0 JOIN DLN1 T1 ON T1.DocEntry = T0.DocEntry WHERE T0.DocEntry = @DocEntry</Query></Report>");
        // Removing an earlier Default.txt makes the later read see only this run's print.
        System.IO.File.Delete(System.IO.Path.Combine(folder, "Default.txt"));
        // Warehouse-in for sheet 1 writes the arrival time to the sheet. Prices on fee rows 1 and
        // 3 make the F01 and F03 lines; row 2 has no price and is left out. btnBill makes the
        // order, the delivery based on it and the print.
        Addon.StartWith(Bjs + ";INSERT INTO OCMN (MenuUID, Name, Type) VALUES ('CashBill', '机场现结账单', 'C')", Concat(Sheet, "click 1", "close", "menu PELVIVIO_FF_Storage_In_BJS",
            "choose 13 FFC01", "set BaseEntry 1", "set ATA 20261210", "set CargoName Electronics", "click 1",
            "menu 1281", "set 3 1", "click 1", "cell mtx_fee col_price 1 150", "cell mtx_fee col_price 3 80", "click btnBill"));

        Assert.Equal(new System.DateTime(2026, 12, 10), Addon.Value("SELECT U_ATA FROM [@PELVIVIO_FF_OBNO]"));
        // Each order line carries the job type, the sheet entry and the storage serial RK001 from
        // rule 3.
        Assert.Equal("F01 150 A 1 RK001,F03 80 A 1 RK001", Addon.Value("SELECT group_concat(ItemCode || ' ' || CAST(Price AS INT) || ' ' || U_BoType || ' ' || U_BoEntry || ' ' || U_BoSerialNum) FROM RDR1"));
        // BaseType 17 ties the delivery lines to the sales order.
        Assert.Equal("FFC01|F01,F03", Addon.Value("SELECT d.CardCode || '|' || group_concat(l.ItemCode) FROM ODLN d JOIN DLN1 l ON l.DocEntry = d.DocEntry AND l.BaseType = 17"));
        string bill = System.IO.File.ReadAllText(System.IO.Path.Combine(folder, "Default.txt"));
        Assert.Contains("DocEntry = 1", bill);
        Assert.Contains("F03\t80", bill);
    }

    [Fact]
    public void BjsWarehouseOutOpensFromItsMenuAndClosesOnOk()
    {
        // After OK the form must be gone from the list printed by the last forms command, so only
        // the output after that command is searched.
        string output = Addon.Start("menu PELVIVIO_FF_Storage_Out_BJS", "form", "click 1", "forms");

        Assert.Contains("PELVIVIO_FF_Storage_Out_BJS_1", output);
        Assert.DoesNotContain("(PELVIVIO_FF_Storage_Out_BJS) \"", output.Substring(output.IndexOf("> forms")));
    }

    /// <summary>
    /// Joins a shared step list and the extra steps into a new array, leaving the static list
    /// unchanged.
    /// </summary>
    static string[] Concat(string[] first, params string[] then)
    {
        return System.Linq.Enumerable.ToArray(System.Linq.Enumerable.Concat(first, then));
    }
}
