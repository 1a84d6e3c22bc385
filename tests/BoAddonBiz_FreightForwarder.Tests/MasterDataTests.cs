/*
 * Checks the module's master-data and settings screens, and the shared screens that documents
 * open, by driving the add-on with scripted commands. Each test hands seed SQL and a command list
 * to Addon.Start or Addon.StartWith. It then asserts on the returned console output, which holds
 * messages and form dumps, and on rows read back through Addon.Value. The fee-scheme test seeds
 * with the Company constant. The print test first starts the external print service in a temporary
 * folder through StartPrintService, then reads the file the service writes.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using Xunit;

/// <summary>
/// Master data and settings screens of the module (ports, customs cargo, fee condition templates,
/// fee schemes, document-number settings and rules), run from the add-on's start through their menus,
/// and the shared screens that documents open (cargo list, message, find, print template).
/// </summary>
public class MasterDataTests
{
    [Fact]
    public void PortsAreNumberedWithTheirChosenCountryAndAPortWithoutCodeIsRefused()
    {
        // The first click 1 has no port code and must be refused. The port is then saved with
        // country CN chosen from the seeded OCRY row, which supplies both country names. A second
        // port follows with a country code typed rather than chosen.
        string output = Addon.StartWith("INSERT INTO OCRY (Code, Name, U_ForeignName) VALUES ('CN', '中国', 'China')", "menu PELVIVIO_FF_Port",
            "set PortNameE Shanghai", "click 1",
            "set 26 CNSHA", "choose CountryCode CN", "click 1",
            "set 26 USLAX", "set PortNameE Los Angeles", "set CountryCode US", "click 1");

        Assert.Contains("请输入港口代码。", output);
        // The refused save leaves no row, so the first stored port is Code 1, and both country
        // names come from the OCRY row.
        Assert.Equal("1|CN|中国|China", Addon.Value("SELECT Code || '|' || U_CountryCode || '|' || U_CountryNameC || '|' || U_CountryNameE FROM [@PELVIVIO_FF_PORT] WHERE U_PortCode = 'CNSHA'"));
        // USLAX is stored as Code 2 even though US has no OCRY row, so a typed country code alone
        // does not stop the save.
        Assert.Equal("2", Addon.Value("SELECT Code FROM [@PELVIVIO_FF_PORT] WHERE U_PortCode = 'USLAX'"));
    }

    [Fact]
    public void CustomsCargoNeedsItsNamesConditionAndFactor()
    {
        // The first save lacks the English name and must be refused. Filling the English name,
        // condition and factor lets it save, and a second complete cargo is saved after it.
        string output = Addon.Start("menu PELVIVIO_FF_CustomsCargo",
            "set ItemCode 8471", "set ItemName 电脑", "click 1",
            "set ItemEName Computer", "set Condition A", "set Factor 1.5", "click 1",
            "set ItemCode 8517", "set ItemName 电话", "set ItemEName Phone", "set Condition B", "set Factor 2", "click 1");

        Assert.Contains("请输入货物英文名称。", output);
        Assert.Equal("Computer", Addon.Value("SELECT U_ItemEName FROM [@PELVIVIO_FF_OCUC] WHERE Code = '1'"));
        Assert.Equal("8517", Addon.Value("SELECT U_ItemCode FROM [@PELVIVIO_FF_OCUC] WHERE Code = '2'"));
    }

    [Fact]
    public void CustomsCargoAfterTheTenthTakesTheNextCode()
    {
        // With text codes '1' to '10' already present, the new cargo must be stored as 11. Taken
        // in text order the highest code would be '9', and its successor '10' would clash, so this
        // pins numeric ordering.
        Addon.StartWith("INSERT INTO [@PELVIVIO_FF_OCUC] (Code, Name) VALUES ('1', '1'), ('2', '2'), ('3', '3'), ('4', '4'), ('5', '5'), ('6', '6'), ('7', '7'), ('8', '8'), ('9', '9'), ('10', '10');",
            "menu PELVIVIO_FF_CustomsCargo", "set ItemCode 8471", "set ItemName 电脑", "set ItemEName Computer", "set Condition A", "set Factor 1.5", "click 1");

        Assert.Equal("8471", Addon.Value("SELECT U_ItemCode FROM [@PELVIVIO_FF_OCUC] WHERE Code = '11'"));
    }

    [Fact]
    public void AFeeItemHasOneConditionTemplate()
    {
        // A template for F001 with two condition rows is saved. A second template for the same fee
        // code is then attempted and must be refused.
        string output = Addon.Start("menu PELVIVIO_FF_ConditionTemp",
            "set FeeCode F001", "set FeeName Ocean freight", "cell mtx_0 col_1 1 Reefer",
            "rclick mtx_0 col_1 1", "menu 1292", "cell mtx_0 col_1 2 Ambient", "click 1",
            "set FeeCode F001", "click 1");

        Assert.Contains("此费用项已在系统中创建了条件模板", output);
        // The refused duplicate adds no header, and FCT1 holds the two condition rows of the saved
        // template.
        Assert.Equal(1L, Addon.Value("SELECT COUNT(*) FROM [@PELVIVIO_FF_OFCT] WHERE U_FeeCode = 'F001'"));
        Assert.Equal(2L, Addon.Value("SELECT COUNT(*) FROM [@PELVIVIO_FF_FCT1]"));
    }

    [Fact]
    public void AFeeSchemeKeepsItsFeeLinesAndTheirCurrencyConditions()
    {
        // Condition rows in mtx_2 belong to the fee line selected in mtx_1. Adding a condition
        // before any fee line is selected must give the choose-a-fee-line message. Row 1 of mtx_1
        // then gets conditions 100 USD and 700 RMB, and row 2 gets 300 RMB. The first save has no
        // scheme name and is refused; once item 6 holds the name, the second save succeeds.
        string output = Addon.StartWith(Company, "menu PELVIVIO_FF_FEEScenario",
            "choose mtx_1 col_2 1 F001", "select mtx_1 col_12 1 1", "rclick mtx_1 col_2 1", "menu 1292",
            "choose mtx_1 col_2 2 F002", "rclick mtx_2", "menu 1292",
            "clickcell mtx_1 col_f 1", "menu 1292", "cell mtx_2 col_15 1 100", "select mtx_2 col_17 1 USD",
            "menu 1292", "cell mtx_2 col_15 2 700", "select mtx_2 col_17 2 RMB",
            "clickcell mtx_1 col_f 2", "menu 1292", "cell mtx_2 col_15 3 300", "select mtx_2 col_17 3 RMB",
            "click 1", "set 6 Sea freight", "click 1");

        Assert.Contains("请选择要为哪一个费用项添加执行条件。", output);
        Assert.Contains("请给此费用方案一个名称，方便日后的使用。", output);
        Assert.Equal("Sea freight", Addon.Value("SELECT U_Name FROM [@PELVIVIO_FF_OFEE] WHERE DocEntry = 1"));
        Assert.Equal("F002", Addon.Value("SELECT U_ItemCode FROM [@PELVIVIO_FF_FEE1] WHERE LineId = 2"));
        // Each FEE2 row stores in U_LineID the fee line it was entered under, so in LineId order
        // they read 1,100,USD then 1,700,RMB then 2,300,RMB. Prices are cast to integers so
        // decimals do not enter the comparison.
        Assert.Equal("1,100,USD;1,700,RMB;2,300,RMB", Addon.Value(
            "SELECT GROUP_CONCAT(U_LineID || ',' || CAST(U_Price AS INT) || ',' || U_Currency, ';') FROM (SELECT * FROM [@PELVIVIO_FF_FEE2] ORDER BY LineId)"));
    }

    [Fact]
    public void ASeaQuoteTakesTheNextNumberOfItsRule()
    {
        // row 12 of the document-number settings is the sea quotation
        string output = Addon.Start("menu PELVIVIO_FF_OrderNumber", "link mtx_0 DocEntry 12", "click add", "click 1", "close",
            "select mtx_0 IsAutoKey 12 Y", "click 1", "link mtx_0 DocEntry 12",
            "click add", "cell mtx_0 StartsWith 1 1", "cell mtx_0 EndsWith 1 2", "select mtx_0 CharType 1 F", "cell mtx_0 Chars 1 SQ",
            "click add", "cell mtx_0 StartsWith 2 3", "cell mtx_0 EndsWith 2 6", "select mtx_0 CharType 2 C", "select mtx_0 AlterType 2 D", "cell mtx_0 Chars 2 yyMM",
            "click add", "cell mtx_0 StartsWith 3 7", "cell mtx_0 EndsWith 3 10", "select mtx_0 CharType 3 S", "select mtx_0 AlterType 3 I",
            "click 1", "close", "close",
            "menu PELVIVIO_SE_Quote", "menu 1282", "menu 1282", "form");

        // Adding a rule line to row 12 before its auto numbering is saved must give this message.
        // The test then switches IsAutoKey on for row 12, saves, and enters three segments.
        Assert.Contains("请先保存订单编号设置，再设置其编号规则。", output);
        // The three segments cover positions 1-2 (fixed text SQ), 3-6 (yyMM) and 7-10 (a
        // sequence), so NNM1 holds three rows under Code 12.
        Assert.Equal(3L, Addon.Value("SELECT COUNT(*) FROM [@PELVIVIO_FF_NNM1] WHERE Code = '12'"));
        // The segments join into ten characters: SQ, the current year and month, and a four-digit
        // sequence. After two 1282 menu commands on the quotation form, item 154 must show
        // sequence 0002.
        Assert.Contains("154 EDIT = \"SQ" + System.DateTime.Now.ToString("yyMM") + "0002\"", output);
    }

    [Fact]
    public void APartnerKeepsAnAddressTextPerLineAndBrowsingSkipsPartnersOfOtherSalesPersons()
    {
        // the user leads team 10 (own sales person 1, member 2); C002 belongs to sales person 3
        string output = Addon.StartWith(
            "UPDATE OUSR SET SUPERUSER = 'N' WHERE USERID = 1; INSERT INTO OUSR (USERID, USER_CODE, U_NAME) VALUES (2, 'sales2', 'Sales Two');"
            + "INSERT INTO OHEM (empID, userId, firstName, lastName, SalesPrson) VALUES (1, 1, 'Li', 'Ming', 1), (2, 2, 'Wang', 'Fang', 2);"
            + "INSERT INTO OHTM (teamID, descriptio) VALUES (1, '10'); INSERT INTO HTM1 (teamID, empID, role) VALUES (1, 1, 'L'), (1, 2, 'M');"
            + "INSERT INTO OCRD (DocEntry, CardCode, CardName, CardType, SlpCode) VALUES (1, 'C001', 'Own customer', 'C', 1), (2, 'C002', 'Other customer', 'C', 3), (3, 'C003', 'Team customer', 'C', 2);"
            + "INSERT INTO CRD1 (CardCode, Address, AdresType) VALUES ('C001', 'Office', 'B'), ('C001', 'Warehouse', 'S');",
            "menu 2561", "set 5 C001", "click 1", "click Addresses",
            "clickcell 69 20 2", "set Address Room 1201, Harbour Road", "clickcell 69 20 1", "set Address Floor 3, Trade Tower", "click 1",
            "menu 1288", "form");

        // Each CRD1 address line keeps its own U_Address. Grid row 2 is the Warehouse line and row
        // 1 the Office line, so an edit on one line must not land on the other.
        Assert.Equal("Room 1201, Harbour Road", Addon.Value("SELECT U_Address FROM CRD1 WHERE CardCode = 'C001' AND Address = 'Warehouse'"));
        Assert.Equal("Floor 3, Trade Tower", Addon.Value("SELECT U_Address FROM CRD1 WHERE CardCode = 'C001' AND Address = 'Office'"));
        // Menu 1288 moves from C001 to the next partner the user may browse. C002 belongs to sales
        // person 3 and is skipped, so item 5 shows C003, which belongs to team member 2.
        Assert.Contains("5 EDIT = \"C003\"", output);
    }

    [Fact]
    public void TheCargoListOfAQuoteMovesTheQuoteToTheChosenCargo()
    {
        // Quote 1 is found, then QuoSurvey is clicked twice. The output must hold both the
        // find-mode refusal and the load-complete message, and the grid lists the two seeded QOT3
        // lines.
        string output = Addon.StartWith(
            "INSERT INTO [@PELVIVIO_SE_OQOT] (DocEntry, DocNum, Object, U_CardCode, U_CardName, U_Status) VALUES (1, 1, 'PELVIVIO_SE_Quote', 'C001', 'Ocean Buyer', 'P');"
            + "INSERT INTO [@PELVIVIO_SE_QOT3] (DocEntry, LineId, VisOrder, Object, U_CargoName, U_Quantity) VALUES (1, 1, 0, 'PELVIVIO_SE_Quote', 'Machine parts', 12), (1, 2, 1, 'PELVIVIO_SE_Quote', 'Spare parts', 3);",
            "menu PELVIVIO_SE_Quote", "menu 1281", "set DocEntry 1", "click 1", "click QuoSurvey",
            "set cargo_7 PO-1", "click QuoSurvey", "form", "clickcell Grid U_CargoName 1", "activate PELVIVIO_SE_Quote_1", "form");

        Assert.Contains("查询状态下不可用。", output);
        Assert.Contains("数据加载完成！", output);
        Assert.Contains("Grid GRID grid, 2 rows", output);
        // Grid rows count from zero, so clicking row 1 picks the second seeded line. Once the
        // quote form is activated again, cargo_1 shows Spare parts.
        Assert.Contains("cargo_1 EDIT = \"Spare parts\"", output);
    }

    [Fact]
    public void AQuoteIsSentToTheEmployeeFoundByJobTitle()
    {
        // Clicking send with no recipient chosen must give the choose-user message. Searching item
        // 3 for Ops then finds the employee by job title, and grid row 0 is picked before sending.
        string output = Addon.StartWith(
            "INSERT INTO [@PELVIVIO_SE_OQOT] (DocEntry, DocNum, Object, U_CardCode, U_CardName, U_Status, U_SerialNum) VALUES (1, 1, 'PELVIVIO_SE_Quote', 'C001', 'Ocean Buyer', 'P', 'SQ-0001');"
            + "INSERT INTO OUSR (USERID, USER_CODE, U_NAME) VALUES (2, 'clerk', 'Clerk'), (3, 'ops', 'Operator');"
            + "INSERT INTO OHEM (empID, userId, firstName, lastName, jobTitle) VALUES (1, 2, 'Li', 'Ming', 'Sales Li'), (2, 3, 'Wang', 'Fang', 'Ops Wang');",
            "menu PELVIVIO_SE_Quote", "menu 1281", "set DocEntry 1", "click 1", "click btn_Send",
            "click 1", "set 3 Ops", "click Search", "set 6 Please book the vessel", "clickcell grid RowsHeader 0", "click 1");

        Assert.Contains("请先选择发送用户", output);
        Assert.Contains("向“Ops Wang”的消息发送成功！", output);
        Assert.Equal("Please book the vessel", Addon.Value("SELECT UserText FROM OALR"));
        // The inbox row goes to user 3, the user linked to the employee found. User 2 is not
        // chosen, because its employee's title does not match.
        Assert.Equal("3", Addon.Value("SELECT UserSign FROM OAIB").ToString());
        // The quote's serial number travels with the message as an ALR3 value under the column
        // 流水号.
        Assert.Equal("SQ-0001", Addon.Value("SELECT Value FROM ALR3 WHERE ColName = '流水号'"));
    }

    [Fact]
    public void TheQuoteFindSearchesByTheChosenFieldAndOpensTheQuoteFound()
    {
        // grid rows 5 and 18 of the find settings are the quote's customer code and serial number
        string output = Addon.StartWith(
            "INSERT INTO [@PELVIVIO_SE_OQOT] (DocEntry, DocNum, Object, U_CardCode, U_CardName, U_Status, U_SerialNum, UserSign) VALUES "
            + "(1, 1, 'PELVIVIO_SE_Quote', 'C001', 'Ocean Buyer', 'P', 'SQ-0001', 1), (2, 2, 'PELVIVIO_SE_Quote', 'C002', 'Other Buyer', 'P', 'SQ-0002', 1), "
            + "(3, 3, 'PELVIVIO_SE_Quote', 'C001', 'Ocean Buyer', 'P', 'SQ-0003', 1);",
            "menu PELVIVIO_SE_QuoteFind", "clickcell Grid IsFind 5", "clickcell Grid IsDisplay 18", "click 1",
            "set txt1_1 C001", "click 1", "form", "clickcell grd_0 DocEntry 1", "click 3", "form");

        // Saving the find settings stores the IsFind flag on the U_CardCode field row.
        Assert.Equal("Y", Addon.Value("SELECT U_IsFind FROM [@PELVIVIO_FIND1] WHERE U_Field = 'U_CardCode'"));
        // C001 owns quotes 1 and 3, so the search lists two rows. Row 1, counted from zero, is
        // quote 3.
        Assert.Contains("grd_0 GRID grid, 2 rows", output);
        Assert.Contains("row 1: PELVIVIO_SE_Quote | 3 | SQ-0003", output);
        Assert.Contains("154 EDIT = \"SQ-0003\"", output);
    }

    [Fact]
    public void TheQuoteFindSearchesByACargoFieldAlone()
    {
        // grid row 37 of the find settings is the cargo line's name
        string output = Addon.StartWith(
            "INSERT INTO [@PELVIVIO_SE_OQOT] (DocEntry, DocNum, Object, U_CardCode, U_Status, U_SerialNum, UserSign) VALUES "
            + "(1, 1, 'PELVIVIO_SE_Quote', 'C001', 'P', 'SQ-0001', 1), (2, 2, 'PELVIVIO_SE_Quote', 'C002', 'P', 'SQ-0002', 1);"
            + "INSERT INTO [@PELVIVIO_SE_QOT3] (DocEntry, LineId, U_CargoName) VALUES (1, 1, 'Valves'), (2, 1, 'Pumps');",
            "menu PELVIVIO_SE_QuoteFind", "clickcell Grid IsFind 37", "click 1", "set txt1_1 Pumps", "click 1", "form");

        // Only quote 2 has a cargo line named Pumps, and no header field is searched. With that
        // single match, the quote form shows SQ-0002 without any row being picked.
        Assert.Contains("154 EDIT = \"SQ-0002\"", output);
    }

    [Fact]
    public void AServerTemplateOfTheQuoteIsPrintedOnTheUsersPrinter()
    {
        // A unique folder per run keeps the service's Reports and its Office.txt output apart from
        // other runs.
        string folder = Path.Combine(Path.GetTempPath(), "printservice" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(Path.Combine(folder, "Reports"));
        // Only the server template (U_IsServer Y) is written to Reports, where the service reads
        // templates from its working directory.
        File.WriteAllText(Path.Combine(folder, "Reports", "SeaQuote.rpt"), "<Report Title=\"Sea quotation\"><Parameter Name=\"DocEntry\"/></Report>");
        using (Process service = StartPrintService(folder))
        {
            // Of the three template rows, two belong to the sea quote form and appear in the list.
            // The user's employee has business type SE, and the @PELVIVIO_OHEM row for SE names
            // the printer Office.
            string output = Addon.StartWith(
                "INSERT INTO [@PELVIVIO_SE_OQOT] (DocEntry, DocNum, Object, U_CardCode, U_CardName, U_Status) VALUES (1, 1, 'PELVIVIO_SE_Quote', 'C001', 'Ocean Buyer', 'P');"
                + "INSERT INTO [@PELVIVIO_FORMTYPES] (Code, Name, U_FormType, U_FileName, U_IsServer, U_Print) VALUES ('1', '1', 'PELVIVIO_SE_Quote', 'SeaQuote.rpt', 'Y', 'Y'), "
                + "('2', '2', 'PELVIVIO_SE_Quote', 'SeaQuoteLocal.rpt', 'N', 'Y'), ('3', '3', 'PELVIVIO_FF_Quote', 'AirQuote.rpt', 'Y', 'Y');"
                + "INSERT INTO OHEM (empID, userId, firstName, lastName, U_BusinessType) VALUES (1, 1, 'Li', 'Ming', 'SE');"
                + "INSERT INTO [@PELVIVIO_OHEM] (Code, Name, U_Printer) VALUES ('SE', 'Sea', 'Office');",
                "menu PELVIVIO_SE_Quote", "menu 1281", "set DocEntry 1", "click 1", "menu 519",
                "clickcell Grid U_FileName 1", "form", "clickcell Grid U_FileName 0", "click Print");
            // The service's input is closed and it gets up to ten seconds to exit. Only after that
            // wait is the output file read.
            service.StandardInput.Close();
            service.WaitForExit(10000);

            Assert.Contains("Grid GRID grid, 2 rows", output);
            // With row 1 (the local template) picked, the dump shows the Print button hidden.
            // Picking row 0 (the server template) then lets Print run.
            Assert.Contains("Print BUTTON [打印] hidden", output);
            Assert.Contains("打印成功！", output);
            // The service writes to a file named after the printer. The report's DocEntry
            // parameter carries the open quote 1.
            Assert.Contains("DocEntry = 1", File.ReadAllText(Path.Combine(folder, "Office.txt")));
        }
    }

    /// <summary>
    /// The print service as its README starts it, in a folder with its Reports; its address is fixed, so
    /// a start is tried again while another test's service still holds it.
    /// </summary>
    static Process StartPrintService(string folder)
    {
        // The executable is reached by climbing five directories above the test output folder.
        string program = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../002_CrystalReportPrintService/src/bin/Debug/net48/CrystalReportPrintService.exe"));
        // The loop makes at most 31 starts. The start with attempt 30 is returned whatever its
        // first line said.
        for (int attempt = 0; ; attempt++)
        {
            // The service runs under mono with all three streams redirected. This lets its first
            // output line be read here and its input be closed later by the test.
            ProcessStartInfo start = new ProcessStartInfo("mono", "\"" + program + "\"");
            start.WorkingDirectory = folder;
            start.UseShellExecute = false;
            start.RedirectStandardInput = true;
            start.RedirectStandardOutput = true;
            start.RedirectStandardError = true;
            // MONO_IOMAP=all makes the mono runtime resolve file paths regardless of case and
            // separator style.
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            Process service = Process.Start(start);
            // ReadLine blocks until the service prints its first line, or returns null if the
            // service closes its output.
            string line = service.StandardOutput.ReadLine();
            // Because && binds tighter than ||, this reads as (line is the listening line) or
            // (attempt is 30).
            if (line != null && line.StartsWith("PrintService is listening") || attempt == 30)
                return service;
            // A service that did not start listening is waited out. After two seconds another
            // start is made, giving a service from another test time to release the fixed address.
            service.WaitForExit();
            Thread.Sleep(2000);
        }
    }

    /// <summary>
    /// Seed for the fee scheme test: fee items F001 and F002, currencies RMB and USD, and two fee
    /// categories.
    /// </summary>
    const string Company = "INSERT INTO OITM (ItemCode, ItemName) VALUES ('F001', 'Ocean freight'), ('F002', 'Customs fee');"
        + "INSERT INTO OCRN (CurrCode, CurrName, DocCurrCod) VALUES ('RMB', 'Renminbi', 'RMB'), ('USD', 'US dollar', 'USD');"
        + "INSERT INTO [@PELVIVIO_FF_CATY] (Code, Name) VALUES ('1', 'Freight'), ('2', 'Charges');";

    [Fact]
    public void DocumentNumberSettingsAreSavedPerObject()
    {
        // Row 1 of the settings matrix is the PELVIVIO_FF_Quote object. Auto numbering with length
        // 4 is saved against that object code.
        Addon.Start("menu PELVIVIO_FF_OrderNumber",
            "select mtx_0 IsAutoKey 1 Y", "cell mtx_0 Length 1 4", "click 1");

        Assert.Equal("Y", Addon.Value("SELECT U_IsAutoKey FROM [@PELVIVIO_FF_ONNM] WHERE U_ObjectCode = 'PELVIVIO_FF_Quote'"));
        // U_Length comes back as a number, so it is turned to text before comparing.
        Assert.Equal("4", Addon.Value("SELECT U_Length FROM [@PELVIVIO_FF_ONNM] WHERE U_ObjectCode = 'PELVIVIO_FF_Quote'").ToString());
    }
}
