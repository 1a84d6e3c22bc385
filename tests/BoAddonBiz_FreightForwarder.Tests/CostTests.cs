/*
 * Drives the cost side of the add-on: fee lines of a job turned into sales and purchase orders,
 * bills, bill drafts, opening balances and invoices against statements. The last test reads a red
 * invoice back through the tax web service. Every test goes through Run, which puts the Company
 * seed in front of its own, so partners, items, currencies and the dollar rate of 7 are there each
 * time. Shared step lists such as OpenFees, OpenFeeLines and EnterInvoice are copied into the runs
 * that need them. TaxService hosts the service against the add-on's database file and returns the
 * invoice data it would send.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using Xunit;

/// <summary>
/// Costs, billing, invoices and approval: each job through the add-on's start.
/// </summary>
public class CostTests
{
    static string Run(string seed, params string[] commands)
    {
        // The company rows come first, so the test's own seed can refer to them.
        return Addon.StartWith(Company + seed, commands);
    }

    /// <summary>
    /// Employee 1 is user 1 with job title Operator, which a bill takes as its auditor's name. The
    /// USD rate of 7 is dated on the day of the run, so lookups for the current date find it.
    /// </summary>
    const string Company = @"
        INSERT INTO OHEM (empID, userId, firstName, lastName, jobTitle, dept, position) VALUES (1, 1, 'Li', 'Lei', 'Operator', 1, 1);
        INSERT INTO OCRD (CardCode, CardName, CardType) VALUES ('C001', 'Ocean Buyer', 'C'), ('S001', 'Blue Line', 'S');
        INSERT INTO OITM (ItemCode, ItemName) VALUES ('FRT', 'Ocean freight'), ('DOC', 'Documentation fee');
        INSERT INTO OCRN (CurrCode, CurrName, DocCurrCod, U_DefaultValue) VALUES ('RMB', 'Renminbi', 'RMB', 'Y'), ('USD', 'US dollar', 'USD', 'N');
        INSERT INTO ORTT (RateDate, Currency, Rate) VALUES (GETDATE(), 'USD', 7);";

    /// <summary>A sea job in status A (fees open) with three containers.</summary>
    const string SeaJob = @"
        INSERT INTO [@PELVIVIO_SE_OBNO] (DocEntry, DocNum, UserSign, U_SerialNum, U_Status, U_CardCode, U_CardName, U_Quantity, U_Volume, U_ContainerType, U_ReceApproved, U_PayApproved)
            VALUES (1, 1, 1, 'SE2026001', 'A', 'C001', 'Ocean Buyer', 10, 2.5, '1', 'N', 'N');
        INSERT INTO [@PELVIVIO_SE_BNO6] (DocEntry, LineId, U_BoxType) VALUES (1, 1, '20GP'), (1, 2, '20GP'), (1, 3, '40HQ');
        UPDATE ONNM SET AutoKey = 2 WHERE ObjectCode = 'PELVIVIO_SE_BusinessOpera';";

    /// <summary>
    /// Opens the last sea job, which is the seeded one, and then its fee form.
    /// </summary>
    static readonly string[] OpenFees = { "menu PELVIVIO_SE_BusinessOpera", "menu 1291", "click btn_Fee" };

    [Fact]
    public void FeeLinesOfAJobBecomeOrdersAndBothSidesAreApproved()
    {
        // The job has two 20GP containers, so the FRT line gets quantity 2, and receivables total
        // 2 × 100 + 30 = 230. The payable FRT line for S001 goes to a purchase order. Each side is
        // then approved after its confirmation.
        string output = Run(SeaJob, OpenFees[0], OpenFees[1], OpenFees[2],
            "click 67", "choose mtx_0 col_1 1 FRT", "select mtx_0 col_Unit 1 20GP", "cell mtx_0 col_Price 1 100",
            "click 67", "choose mtx_0 col_1 2 DOC", "cell mtx_0 col_Price 2 30",
            "click 43", "choose mtx_1 col_Card 1 S001", "choose mtx_1 col_1 1 FRT", "cell mtx_1 col_Price 1 50",
            "click 1", "click 68", "click 1", "answer 1", "click DApp", "answer 1", "click CApp", "form");

        // Only order lines linked to job 1 and marked checked are read.
        Assert.Equal("C001|FRT|2|100,C001|DOC|1|30", Addon.Value("SELECT GROUP_CONCAT(T0.CardCode || '|' || ItemCode || '|' || CAST(Quantity AS INT) || '|' || CAST(Price AS INT)) FROM ORDR T0 JOIN RDR1 T1 ON T0.DocEntry = T1.DocEntry WHERE T1.U_BoEntry = '1' AND T1.U_IsCheck = 'Y'"));
        Assert.Equal("S001|FRT|50", Addon.Value("SELECT T0.CardCode || '|' || ItemCode || '|' || CAST(Price AS INT) FROM OPOR T0 JOIN POR1 T1 ON T0.DocEntry = T1.DocEntry WHERE T1.U_BoType = 'S'"));
        Assert.Equal("R|Y|Y", Addon.Value("SELECT U_Status || '|' || U_ReceApproved || '|' || U_PayApproved FROM [@PELVIVIO_SE_OBNO]"));
        Assert.Contains("dlr2 EDIT = \"230.00\"", output);
    }

    [Fact]
    public void FeeLinesOfAJobAreSavedWhileAnotherJobsFeesAreOpen()
    {
        // Job 2 is seeded as a second record. The fee form of job 1 is filled, a second fee form
        // is opened for the last record, and then the first form is saved; its order still belongs
        // to job 1.
        Run(SeaJob + @"INSERT INTO [@PELVIVIO_SE_OBNO] (DocEntry, DocNum, UserSign, U_SerialNum, U_Status, U_CardCode, U_CardName, U_ReceApproved, U_PayApproved)
                VALUES (2, 2, 1, 'SE2026002', 'A', 'C001', 'Ocean Buyer', 'N', 'N');",
            OpenFees[0], "menu 1290", OpenFees[2], "click 67", "choose mtx_0 col_1 1 FRT", "cell mtx_0 col_Price 1 100",
            "activate PELVIVIO_SE_BusinessOpera_1", "menu 1291", OpenFees[2], "activate PELVIVIO_FF_CreateCost_1", "click 1");

        Assert.Equal("1|FRT|100", Addon.Value("SELECT T1.U_BoEntry || '|' || ItemCode || '|' || CAST(Price AS INT) FROM ORDR T0 JOIN RDR1 T1 ON T0.DocEntry = T1.DocEntry"));
    }

    [Fact]
    public void AReviewRequestOfOpenFeesIsSentToCustomerService()
    {
        // A position is seeded under the name the add-on looks for. The review alert goes to the
        // manager user, and no message form opens after the confirmation.
        string output = Run(SeaJob + "INSERT INTO OHPS (posID, name) VALUES (1, '客服');", OpenFees[0], OpenFees[1], OpenFees[2],
            "click 67", "choose mtx_0 col_1 1 FRT", "cell mtx_0 col_Price 1 100", "click 1",
            "click DSend", "clickcell grid RowsHeader 0", "click 1", "forms");

        Assert.Contains("费用审核信息已发送至客服", output);
        Assert.Equal("费用单审核|manager", Addon.Value("SELECT Subject || '|' || T2.USER_CODE FROM OALR T0 JOIN OAIB T1 ON T1.AlertCode = T0.Code JOIN OUSR T2 ON T2.USERID = T1.UserSign"));
        Assert.DoesNotContain("PELVIVIO_FF_Message", output.Substring(output.LastIndexOf("费用审核信息已发送至客服")));
    }

    [Fact]
    public void FeeLinesAreCopiedFromAFeeScheme()
    {
        // The scheme is found by name. SHIPMENT gives quantity 1, and CBM takes the job's volume
        // of 2.5.
        string output = Run(SeaJob + @"
            INSERT INTO [@PELVIVIO_FF_OFEE] (DocEntry, DocNum, Status, U_Name) VALUES (1, 1, 'O', 'Sea standard');
            INSERT INTO [@PELVIVIO_FF_FEE1] (DocEntry, LineId, U_ItemCode, U_ItemName) VALUES (1, 1, 'FRT', 'Ocean freight'), (1, 2, 'DOC', 'Documentation fee');
            INSERT INTO [@PELVIVIO_FF_FEE2] (DocEntry, LineId, U_LineID, U_Currency, U_Price, U_Unit) VALUES (1, 1, 1, 'RMB', 100, 'SHIPMENT'), (1, 2, 2, 'RMB', 30, 'CBM');",
            OpenFees[0], OpenFees[1], OpenFees[2], "click 57", "set 5 Name", "set 6 sea", "click 1", "click 1");

        // CBM: the job's volume 2.5
        Assert.Equal("FRT|1|100,DOC|2.5|30", Addon.Value("SELECT GROUP_CONCAT(ItemCode || '|' || Quantity || '|' || CAST(Price AS INT)) FROM (SELECT * FROM RDR1 ORDER BY LineNum)"));
        Assert.Contains("费用已保存", output);
    }

    /// <summary>A job of each type whose customer has an approved quote: a fee item under a port, a price line under it.</summary>
    [Theory]
    [InlineData("SE", "U_Price")]
    [InlineData("FF", "U_Value")]
    [InlineData("LN", "U_Value")]
    public void FeeLinesAreCopiedFromAnApprovedQuoteOfTheJobsType(string type, string price)
    {
        // Each job type keeps its quote prices in a differently named column, given as the second
        // argument. The approved quote Q1 of the same customer is chosen; its fee named Ocean
        // freight becomes item FRT, and its CBM condition yields quantity 2.5 in USD.
        Run(string.Format(@"
            INSERT INTO [@PELVIVIO_{0}_OBNO] (DocEntry, DocNum, UserSign, U_SerialNum, U_Status, U_CardCode, U_CardName, U_Volume, U_ReceApproved, U_PayApproved)
                VALUES (1, 1, 1, 'J1', 'A', 'C001', 'Ocean Buyer', 2.5, 'N', 'N');
            UPDATE ONNM SET AutoKey = 2 WHERE ObjectCode = 'PELVIVIO_{0}_BusinessOpera';
            INSERT INTO [@PELVIVIO_{0}_OQOT] (DocEntry, DocNum, U_SerialNum, U_Status, U_CardCode) VALUES (1, 1, 'Q1', 'R', 'C001');
            INSERT INTO [@PELVIVIO_{0}_QOT1] (DocEntry, LineId, U_FatherLineId, U_ItemName) VALUES (1, 1, 1, 'Ocean freight');
            INSERT INTO [@PELVIVIO_{0}_QOT2] (DocEntry, LineId, U_FatherLineId, U_Currency, {1}, U_Condition) VALUES (1, 1, 1, 'USD', 100, 'CBM');", type, price),
            "menu PELVIVIO_" + type + "_BusinessOpera", "menu 1291", "click btn_Fee", "click 57", "click opt_Q", "set 5 Name", "set 6 Q1", "click 1", "click 1");

        Assert.Equal("FRT|2.5|USD|100", Addon.Value("SELECT ItemCode || '|' || Quantity || '|' || Currency || '|' || CAST(Price AS INT) FROM RDR1"));
    }

    [Fact]
    public void AChangedFeeLineUpdatesItsOrderAndANewOneIsAddedToIt()
    {
        // After the first save the price becomes 120 and DOC is added; the second save changes the
        // existing order instead of adding another.
        Run(SeaJob, OpenFees[0], OpenFees[1], OpenFees[2],
            "click 67", "choose mtx_0 col_1 1 FRT", "cell mtx_0 col_Price 1 100", "click 1",
            "cell mtx_0 col_Price 1 120", "click 67", "choose mtx_0 col_1 2 DOC", "cell mtx_0 col_Price 2 30", "click 1");

        Assert.Equal(1L, Addon.Value("SELECT COUNT(*) FROM ORDR"));
        Assert.Equal("FRT|120,DOC|30", Addon.Value("SELECT GROUP_CONCAT(ItemCode || '|' || CAST(Price AS INT)) FROM (SELECT * FROM RDR1 ORDER BY LineNum)"));
    }

    [Fact]
    public void APayableLineWithoutSupplierIsRefused()
    {
        // The payable row has no supplier, so the save is refused and no purchase order is
        // written.
        string output = Run(SeaJob, OpenFees[0], OpenFees[1], OpenFees[2],
            "click 43", "choose mtx_1 col_1 1 FRT", "cell mtx_1 col_Price 1 50", "click 1");

        Assert.Contains("在业务伙伴 供应商 中没有添加", output);
        Assert.Equal(0L, Addon.Value("SELECT COUNT(*) FROM OPOR"));
    }

    [Fact]
    public void ABillIsEnteredInTwoCurrenciesAndApproved()
    {
        // FRT is 100 USD at the rate of 7, so 700 in RMB, plus DOC at 30 RMB makes 730. Button 49
        // approves the bill, storing status R and the operator as auditor.
        Run("", "menu PELVIVIO_FF_CreateVoucher", "menu 1282", "select 67 RMB", "choose mtx_0 col_2 1 Ocean Buyer",
            "cell mtx_1 col_2 1 FRT", "cell mtx_1 col_m 1 100", "select mtx_1 col_8 1 USD",
            "cell mtx_1 col_2 2 DOC", "cell mtx_1 col_m 2 30", "select mtx_1 col_8 2 RMB", "click 49", "click 1");

        Assert.Equal("R|Operator|730", Addon.Value("SELECT U_Status || '|' || U_AuditorName || '|' || CAST(U_DocSum AS INT) FROM [@PELVIVIO_FF_OCCV]"));
        Assert.Equal("Ocean Buyer|Y", Addon.Value("SELECT U_CardName || '|' || U_IsAudit FROM [@PELVIVIO_FF_CCV1]"));
        Assert.Equal("FRT|USD|700,DOC|RMB|30", Addon.Value("SELECT GROUP_CONCAT(U_CostCode || '|' || U_Currency || '|' || CAST(U_AmountRMB AS INT)) FROM (SELECT * FROM [@PELVIVIO_FF_CCV2] ORDER BY LineId)"));
    }

    [Fact]
    public void ABillWithoutFeesIsRefused()
    {
        // A partner but no fee rows: the save is refused and nothing is stored.
        string output = Run("", "menu PELVIVIO_FF_CreateVoucher", "menu 1282", "select 67 RMB", "choose mtx_0 col_2 1 Ocean Buyer", "click 1");

        Assert.Contains("费用信息缺失", output);
        Assert.Equal(0L, Addon.Value("SELECT COUNT(*) FROM [@PELVIVIO_FF_OCCV]"));
    }

    /// <summary>Two open sales orders: three fee lines of C001, one of C002 (partner added here).</summary>
    const string FeeOrders = @"
        INSERT INTO OCRD (CardCode, CardName, CardType) VALUES ('C002', 'Land Buyer', 'C');
        INSERT INTO ORDR (DocEntry, DocNum, CardCode, CardName, DocDate, DocCur) VALUES (1, 1, 'C001', 'Ocean Buyer', '2026-01-10', 'RMB'), (2, 2, 'C002', 'Land Buyer', '2026-01-11', 'RMB');
        INSERT INTO RDR1 (DocEntry, LineNum, ItemCode, Quantity, Price, Currency, Rate, LineTotal)
            VALUES (1, 0, 'FRT', 2, 100, 'RMB', 1, 200), (1, 1, 'DOC', 1, 30, 'RMB', 1, 30), (2, 0, 'FRT', 1, 500, 'RMB', 1, 500), (1, 2, 'DOC', 1, 20, 'RMB', 1, 20);";

    /// <summary>
    /// Lists the open fee lines in RMB.
    /// </summary>
    static readonly string[] OpenFeeLines = { "menu PELVIVIO_BillDraft_AR", "click rdofee", "select DocCurr RMB", "click Find" };

    [Fact]
    public void ABillDraftIsMadeFromFeeLinesAndThenModified()
    {
        Run(FeeOrders, OpenFeeLines[0], OpenFeeLines[1], OpenFeeLines[2], OpenFeeLines[3],
            "clickcell Grid Choose 0", "clickcell Grid Choose 1", "click 1",
            "click rdobill", "set BillNo 1", "click Find", "click AddBill", "clickcell Grid Choose 1", "clickcell Grid Choose 5", "click 1");

        Assert.Equal("13|C001|RMB|220", Addon.Value("SELECT ObjType || '|' || CardCode || '|' || DocCur || '|' || CAST(DocTotal AS INT) FROM ODRF"));
        Assert.Equal("FRT|17|1|0,DOC|17|1|2", Addon.Value("SELECT GROUP_CONCAT(ItemCode || '|' || BaseType || '|' || BaseEntry || '|' || BaseLine) FROM (SELECT * FROM DRF1 ORDER BY LineNum)"));
    }

    [Fact]
    public void ABillDraftTakesTheLinesOfOnePartnerOnly()
    {
        // The 500 line of C002 is ticked first, and ticking a C001 line is refused. The sum stays
        // 500 and the draft is for C002 alone.
        string output = Run(FeeOrders, OpenFeeLines[0], OpenFeeLines[1], OpenFeeLines[2], OpenFeeLines[3],
            "clickcell Grid Choose 2", "clickcell Grid Choose 0", "form", "click 1");

        Assert.Contains("请选择同一结算单位", output);
        Assert.Contains("sum EDIT = \"500\"", output);
        Assert.Equal("C002|500", Addon.Value("SELECT CardCode || '|' || CAST(DocTotal AS INT) FROM ODRF"));
    }

    [Fact]
    public void AnOpeningBalanceIsClosedItsLineCorrectedAndItIsReopened()
    {
        // Two balance lines are saved, and reopening an open document is refused. After
        // confirmation the document is closed and shown as C, its second line is corrected from 80
        // to 90, and it is reopened.
        string output = Run("", "menu PELVIVIO_OpenInvoiceAR", "menu 1292", "cell mtx_0 col_1 1 C001", "cell mtx_0 col_2 1 150",
            "menu 1292", "cell mtx_0 col_1 2 S001", "cell mtx_0 col_2 2 80", "click 1", "menu 1291",
            "rclick 3", "menu ModifyOrder", "rclick 3", "answer 1", "menu Close", "form",
            "rclick 3", "menu Modify", "cell mtx_0 col_2 2 90", "click 1", "rclick 3", "menu ModifyOrder");

        Assert.Contains("此单据不能进行此操作", output);   // an open document is not reopened
        Assert.Contains("7 COMBO_BOX = \"C\"", output);
        Assert.Equal("O", Addon.Value("SELECT Status FROM [@PELVIVIO_OOIR]"));
        Assert.Equal("C001|150,S001|90", Addon.Value("SELECT GROUP_CONCAT(U_CardCode || '|' || CAST(U_Amount AS INT)) FROM (SELECT * FROM [@PELVIVIO_OIR1] ORDER BY LineId)"));
    }

    [Fact]
    public void AnOpeningBalanceNotConfirmedForClosingStaysOpen()
    {
        // The close prompt is answered with the second button, so the document stays open.
        Run("", "menu PELVIVIO_OpenInvoiceAR", "menu 1292", "cell mtx_0 col_1 1 C001", "cell mtx_0 col_2 1 150", "click 1", "menu 1291",
            "rclick 3", "answer 2", "menu Close", "click 1");

        Assert.Equal("O", Addon.Value("SELECT Status FROM [@PELVIVIO_OOIR]"));
    }

    /// <summary>Two open statements (invoice drafts): A/R 1 of C001 (230), A/P 2 of S001 (50).</summary>
    const string Statements = @"
        UPDATE OITM SET ItmsGrpCod = 101;
        INSERT INTO ODRF (DocEntry, DocNum, ObjType, CardCode, CardName, DocDate, DocCur, DocRate, DocTotal, CurSource, CreateDate)
            VALUES (1, 1, '13', 'C001', 'Ocean Buyer', '2026-01-12', 'RMB', 1, 230, 'L', '2026-01-12'), (2, 2, '18', 'S001', 'Blue Line', '2026-01-12', 'RMB', 1, 50, 'L', '2026-01-12');
        INSERT INTO DRF1 (DocEntry, LineNum, ItemCode, Quantity, Price, Rate, LineTotal) VALUES (1, 0, 'FRT', 2, 100, 1, 200), (1, 1, 'DOC', 1, 30, 1, 30), (2, 0, 'FRT', 1, 50, 1, 50);";

    /// <summary>An invoice of C001 with two lines against statement 1, found by its number in the statement list.</summary>
    static readonly string[] EnterInvoice = { "menu PELVIVIO_Invoice", "choose 42 C001", "select 49 P", "click mtx_0",
        "menu 1292", "choose mtx_0 col_0 1 FRT", "cell mtx_0 col_2 1 2", "cell mtx_0 col_3 1 100",
        "menu 1292", "choose mtx_0 col_0 2 DOC", "cell mtx_0 col_2 2 1", "cell mtx_0 col_3 2 30",
        "click 57", "set 6 1", "click 1", "click 1", "set Invoice Ocean Buyer Ltd", "click 1" };

    [Fact]
    public void AnInvoiceIsRecordedAgainstAStatement()
    {
        // The first save in EnterInvoice has no title and is refused. The second, with the title,
        // records 2 × 100 + 30 = 230 against statement 1, which is then marked as invoiced by that
        // amount.
        string output = Run(Statements, EnterInvoice);

        Assert.Contains("发票抬头不能为空", output);   // the first save, without a title
        Assert.Equal("P|C001|Ocean Buyer Ltd|230", Addon.Value("SELECT U_Status || '|' || U_CardCode || '|' || U_Invoice || '|' || CAST(U_Amount AS INT) FROM [@PELVIVIO_OINV]"));
        Assert.Equal("Ocean freight|2,Documentation fee|1", Addon.Value("SELECT GROUP_CONCAT(U_CargoName || '|' || CAST(U_Quantity AS INT)) FROM (SELECT * FROM [@PELVIVIO_INV1] ORDER BY LineId)"));
        Assert.Equal("I|1", Addon.Value("SELECT U_Direction || '|' || U_BaseEntry FROM [@PELVIVIO_INV2]"));
        Assert.Equal("230|Y", Addon.Value("SELECT CAST(U_InvoiceAmount AS INT) || '|' || U_IsInvoice FROM ODRF WHERE DocEntry = 1"));
    }

    [Fact]
    public void AnInvoiceOverTwoStatementsGivesEachItsShare()
    {
        // Statement 3 of C001 totals 100. An FRT line of 3 × 110 = 330 over statements 1 and 3
        // gives statement 1 its full 230 and statement 3 the remaining 100.
        Run(Statements + "INSERT INTO ODRF (DocEntry, DocNum, ObjType, CardCode, CardName, DocDate, DocCur, DocRate, DocTotal, CurSource, CreateDate) VALUES (3, 3, '13', 'C001', 'Ocean Buyer', '2026-01-12', 'RMB', 1, 100, 'L', '2026-01-12');"
            + "INSERT INTO DRF1 (DocEntry, LineNum, ItemCode, Quantity, Price, Rate, LineTotal) VALUES (3, 0, 'DOC', 1, 100, 1, 100);",
            "menu PELVIVIO_Invoice", "choose 42 C001", "select 49 P", "set Invoice Ocean Buyer Ltd", "click mtx_0",
            "menu 1292", "choose mtx_0 col_0 1 FRT", "cell mtx_0 col_2 1 3", "cell mtx_0 col_3 1 110",
            "click 57", "clickcell Grid RowsHeader 0", "clickcell Grid RowsHeader 2 ctrl", "click 1", "click 1");

        Assert.Equal("1|230|Y,3|100|Y", Addon.Value("SELECT GROUP_CONCAT(DocEntry || '|' || CAST(U_InvoiceAmount AS INT) || '|' || U_IsInvoice) FROM ODRF WHERE ObjType = '13'"));
    }

    [Fact]
    public void AVoidedInvoiceGivesItsAmountBackToTheStatement()
    {
        // Voiding the recorded invoice after confirmation returns its 230 to statement 1 and
        // clears the statement's invoiced flag.
        var commands = new System.Collections.Generic.List<string>(EnterInvoice) { "menu 1291", "rclick 3", "answer 1", "menu Invalid" };
        Run(Statements, commands.ToArray());

        Assert.Equal("D", Addon.Value("SELECT U_Status FROM [@PELVIVIO_OINV]"));
        Assert.Equal("0|N", Addon.Value("SELECT CAST(U_InvoiceAmount AS INT) || '|' || U_IsInvoice FROM ODRF WHERE DocEntry = 1"));
    }

    [Fact]
    public void ARedInvoiceOfAnIssuedOneIsSentToTheTaxSystem()
    {
        // An issued invoice of 2 × 100 against statement 1 is seeded; cancelling it marks it Q and
        // canceled.
        Run(Statements + @"
              INSERT INTO [@PELVIVIO_OINV] (DocEntry, DocNum, Canceled, Status, U_Status, U_CardCode, U_CardName, U_Invoice, U_InvoiceTaxType, U_Amount, U_InvoiceNum)
                VALUES (1, 1, 'N', 'O', 'C', 'C001', 'Ocean Buyer', 'Ocean Buyer Ltd', 'P', 200, 'T0001');
              INSERT INTO [@PELVIVIO_INV1] (DocEntry, LineId, VisOrder, U_CargoCode, U_CargoName, U_Quantity, U_Price) VALUES (1, 1, 0, 'FRT', 'Ocean freight', 2, 100);
              INSERT INTO [@PELVIVIO_INV2] (DocEntry, LineId, VisOrder, U_Direction, U_BaseEntry) VALUES (1, 1, 0, 'I', '1');
              UPDATE ONNM SET AutoKey = 2 WHERE ObjectCode = 'PELVIVIO_Invoice';",
            "menu PELVIVIO_Invoice", "menu 1291", "rclick 3", "menu Canceled");

        Assert.Equal("Q|Y", Addon.Value("SELECT U_Status || '|' || Canceled FROM [@PELVIVIO_OINV]"));
        var sent = new System.Xml.XmlDocument();
        // The service reads the red invoice from the add-on's database file.
        sent.LoadXml(TaxService.GetInvoiceInfo((string)Addon.Value("SELECT file FROM pragma_database_list")));
        // The red invoice is sent with IS_RED 1.
        Assert.Equal("1", sent.SelectSingleNode("//T_FPHDR_OUT[INCOME_INVOICE_NUM='1']/IS_RED").InnerText);
        // The quantity is negated to -2; the split drops any decimal part.
        Assert.Equal("-2", sent.SelectSingleNode("//T_FPITEM_OUT[INCOME_INVOICE_NUM='1']/QUANTITY").InnerText.Split('.')[0]);
        // Reading the invoice through the service moves its status from Q to G.
        Assert.Equal("G", Addon.Value("SELECT U_Status FROM [@PELVIVIO_OINV]"));
    }
}

/// <summary>
/// The tax service (006) hosted as its own tests host it, on the add-on's database: its folder copied
/// with the connection pointed at that database, served on a free loopback port, called once.
/// </summary>
static class TaxService
{
    /// <summary>
    /// Copies the service into a temporary folder, starts it on a free port, makes one SOAP call
    /// and returns the text of the result.
    /// </summary>
    public static string GetInvoiceInfo(string database)
    {
        // Walks up from the test binaries to the folder holding the solution file, where the
        // service's source lives.
        string root = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(root, "EnterpriseApplications.sln"))) root = Path.GetDirectoryName(root);
        string src = Path.Combine(root, "006_TaxService", "src");
        // A fresh temporary folder for each call; it is deleted in the finally block.
        string folder = Path.Combine(Path.GetTempPath(), "tax" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(Path.Combine(folder, "bin"));
        Directory.CreateDirectory(Path.Combine(folder, "Invoices"));
        foreach (string file in new[] { "TaxService.asmx", "Web.config", "InvoiceTemplate.xml", "ResultTemplate.xml" })
            File.Copy(Path.Combine(src, file), Path.Combine(folder, file));
        foreach (string file in new[] { "TaxService.dll", "Log.dll", "SqlServer.dll" })
            File.Copy(Path.Combine(src, "bin", file), Path.Combine(folder, "bin", file));
        var config = new System.Xml.XmlDocument();
        config.Load(Path.Combine(folder, "Web.config"));
        // Only the CompanyDatabase connection string is changed, to the database file passed in.
        config.SelectSingleNode("//connectionStrings/add[@name='CompanyDatabase']/@connectionString").Value = "Data Source=" + database;
        config.Save(Path.Combine(folder, "Web.config"));

        // Binding port 0 lets the system pick a free loopback port, which is then released so the
        // host can bind it.
        var free = new TcpListener(IPAddress.Loopback, 0);
        free.Start();
        int port = ((IPEndPoint)free.LocalEndpoint).Port;
        free.Stop();
        var start = new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AspNetHost.exe") + "\" \"" + folder + "\" " + port) { UseShellExecute = false, RedirectStandardOutput = true };
        // MONO_IOMAP set to all lets Mono resolve file names whatever their case and path
        // separators.
        start.EnvironmentVariables["MONO_IOMAP"] = "all";
        using (Process host = Process.Start(start))
        {
            try
            {
                // The host's first line of output is taken as the sign that it is listening.
                host.StandardOutput.ReadLine();
                var request = (HttpWebRequest)WebRequest.Create("http://127.0.0.1:" + port + "/TaxService.asmx");
                request.Method = "POST";
                request.ContentType = "text/xml; charset=utf-8";
                // The SOAP action names the GetInvoiceInfo operation; the parameter XML in the
                // body is left empty.
                request.Headers.Add("SOAPAction", "\"http://tempuri.org/GetInvoiceInfo\"");
                // Allows two minutes for the call.
                request.Timeout = 120000;
                using (var writer = new StreamWriter(request.GetRequestStream()))
                    writer.Write("<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"><soap:Body>"
                        + "<GetInvoiceInfo xmlns=\"http://tempuri.org/\"><ParameterXml></ParameterXml></GetInvoiceInfo></soap:Body></soap:Envelope>");
                var answer = new System.Xml.XmlDocument();
                using (WebResponse response = request.GetResponse())
                    answer.Load(response.GetResponseStream());
                // The result element is found by its local name, ignoring its namespace; its text
                // is the invoice XML that the test parses.
                return answer.SelectSingleNode("//*[local-name()='GetInvoiceInfoResult']").InnerText;
            }
            finally
            {
                // The host is stopped and waited for before its folder is deleted, whether or not
                // the call succeeded.
                if (!host.HasExited) host.Kill();
                host.WaitForExit();
                Directory.Delete(folder, true);
            }
        }
    }
}
