/*
 * Runs the approval module through the add-on's start: stages with their approvers, templates that
 * tie originators, document types and stages together, and a sea quote that is sent for approval,
 * then approved, rejected or withdrawn. The seed strings Users, Stage, Template and Quote are
 * concatenated so each test sets up only the rows it needs. Open supplies the steps that bring
 * quote 1 into view before each test's own steps. Results are checked through alerts (OALR, OAIB),
 * the approval rows and the quote's status.
 */
using System.Linq;
using Xunit;

/// <summary>
/// Approval stages, templates and requests: each job through the add-on's start.
/// </summary>
public class ApprovalTests
{
    /// <summary>Two departments and two more users (the manager is the company's own).</summary>
    const string Users = @"
        INSERT INTO OUDP (Code, Name) VALUES (1, 'Sales'), (2, 'Finance');
        INSERT INTO OUSR (USERID, USER_CODE, U_NAME, Department) VALUES (2, 'clerk', 'Clerk', 1), (3, 'boss', 'Boss', 2);";

    [Fact]
    public void AStageIsDefinedWithItsApproversAndANameIsTakenOnce()
    {
        // Users 2 and 3 are added as approvers and saved; a second save under the same name is
        // refused, leaving one stage.
        string output = Addon.StartWith(Users, "menu PELVIVIO_ApprovalStages", "set 4 Finance check",
            "click mtx_0", "menu 1292", "select mtx_0 col_1 1 2", "click mtx_0", "menu 1292", "select mtx_0 col_1 2 3", "click 1",
            "set 4 Finance check", "click 1");

        Assert.Contains("此名称：Finance check 已存在系统中", output);
        Assert.Equal("1|Finance check", Addon.Value("SELECT GROUP_CONCAT(Code || '|' || U_AppCode) FROM [@PELVIVIO_OWST]"));
        // each approver with the department of the user
        Assert.Equal("2|1,3|2", Addon.Value("SELECT GROUP_CONCAT(U_UserID || '|' || U_Department) FROM (SELECT * FROM [@PELVIVIO_WST1] ORDER BY LineId)"));
    }

    [Fact]
    public void AStageThatATemplateUsesIsNotRemoved()
    {
        // Template Invoices refers to the stage by its name, so removing the stage from the last
        // record is refused.
        string output = Addon.StartWith(Users + @"
            INSERT INTO [@PELVIVIO_OWST] (Code, Name, U_AppCode) VALUES ('1', '1', 'Finance check');
            INSERT INTO [@PELVIVIO_WST1] (Code, LineId, U_UserID, U_Department) VALUES ('1', 1, 3, 2);
            INSERT INTO [@PELVIVIO_OWTM] (Code, Name, U_AppCode) VALUES ('1', '1', 'Invoices');
            INSERT INTO [@PELVIVIO_WTM2] (Code, LineId, U_WstCode) VALUES ('1', 1, 'Finance check');",
            "menu PELVIVIO_ApprovalStages", "menu 1291", "menu 1283");

        Assert.Contains("此审批阶段已被使用，不能直接删除。", output);
        Assert.Equal(1L, Addon.Value("SELECT COUNT(*) FROM [@PELVIVIO_OWST]"));
    }
    [Fact]
    public void ATemplateKeepsItsOriginatorsTheCheckedDocumentsAndItsStages()
    {
        // The first save has no document types and is refused. Two rows of the document list are
        // then ticked and the stage is added before saving again.
        string output = Addon.StartWith(Users + Stage, "menu PELVIVIO_ApprovalTem", "menu 1282", "set 4 Invoices",
            "click mtx_1", "menu 1292", "select mtx_1 col_1 1 2", "click 1",
            "click 20", "clickcell mtx_2 col_1 2", "clickcell mtx_2 col_1 4",
            "click 22", "click mtx_3", "menu 1292", "choose mtx_3 col_1 1 Finance check", "click 1");

        Assert.Contains("请选择需要审批的单据！", output);
        Assert.Equal("1|Invoices", Addon.Value("SELECT Code || '|' || U_AppCode FROM [@PELVIVIO_OWTM]"));
        // the originator with the department of the user
        Assert.Equal("2|1", Addon.Value("SELECT U_UserID || '|' || U_Department FROM [@PELVIVIO_WTM1]"));
        // only the two checked document types are kept
        Assert.Equal(2L, Addon.Value("SELECT COUNT(DISTINCT U_TransType) FROM [@PELVIVIO_WTM3] WHERE U_TransType LIKE 'PELVIVIO_%'"));
        Assert.Equal("Finance check", Addon.Value("SELECT U_WstCode FROM [@PELVIVIO_WTM2]"));
    }

    [Fact]
    public void ARequestGoesToTheStagesApproversAndMarksTheQuote()
    {
        // User 1 is the template's originator for sea quotes, so the request goes to the stage's
        // approver, user 3, and the quote moves from P to A.
        string output = Addon.StartWith(Users + Stage + Template + Quote("P"), Open("rclick DocEntry", "menu 1280001",
            "set 29 Please check the quote", "click 1"));

        Assert.Contains("审批信息已发送到boss", output);
        Assert.Equal("A", Addon.Value("SELECT U_Status FROM [@PELVIVIO_SE_OQOT]"));
        Assert.Equal("1|1|PELVIVIO_SE_Quote|1|SQ0001|Quotes|Finance check|P", Addon.Value("SELECT Code || '|' || U_OwnerID || '|' || U_OrderType || '|' || U_DocEntry || '|' || U_SerialNum || '|' || U_WtmCode || '|' || U_WstCode || '|' || U_Status FROM [@PELVIVIO_OWDD]"));
        Assert.Equal("单据审批|Please check the quote|3", Addon.Value("SELECT Subject || '|' || UserText || '|' || b.UserSign FROM OALR a JOIN OAIB b ON b.AlertCode = a.Code"));
    }

    [Fact]
    public void NoRequestIsMadeWhileAFieldTheApprovedQuoteNeedsIsEmpty()
    {
        // The rule makes a port field of the quote's lines required. The seeded quote has no such
        // line, so the request is refused and no approval row is written.
        string output = Addon.StartWith(Users + Stage + Template + Quote("P")
            + "INSERT INTO [@PELVIVIO_OCNT] (Code, Name, U_ObjectType, U_Status, U_TableName, U_Field, U_FieldName, U_IsEmpty, U_IsCheckChild) "
            + "VALUES ('1', '1', 'PELVIVIO_SE_Quote', 'R', '@PELVIVIO_SE_QOT4', 'U_StartPort', 'Port of loading', 'N', 'N');",
            Open("rclick DocEntry", "menu 1280001"));

        Assert.Contains("Port of loading 数据项不允许为空", output);
        Assert.Equal(0L, Addon.Value("SELECT COUNT(*) FROM [@PELVIVIO_OWDD]"));
    }

    [Fact]
    public void TheApproverApprovesFromTheMessageAndTheRequesterIsTold()
    {
        // After the request, the approver opens the message, follows its link to the approval and
        // approves with a response. The quote becomes R, and the requester, user 1, gets the
        // second alert.
        Addon.StartWith(Users + Stage + Template + Quote("P"), Open("rclick DocEntry", "menu 1280001",
            "set 29 Please check the quote", "click 1", "close", "close",
            "message 1", "link 6 C0 1", "click 40", "set 27 Fine by me", "click 1"));

        Assert.Equal("R|1", Addon.Value("SELECT U_Status || '|' || U_Appraiser FROM [@PELVIVIO_SE_OQOT]"));
        Assert.Equal("C|2|Fine by me", Addon.Value("SELECT U_Status || '|' || U_AppStatus || '|' || U_Response FROM [@PELVIVIO_OWDD]"));
        Assert.Equal("审批通过|1", Addon.Value("SELECT Subject || '|' || b.UserSign FROM OALR a JOIN OAIB b ON b.AlertCode = a.Code WHERE a.Code = 2"));
        // Exactly one history line is expected, holding the stage, the user and the response.
        Assert.Equal("1|Finance check|1|Fine by me", Addon.Value("SELECT COUNT(*) || '|' || IFNULL(MAX(U_WstCode),'-') || '|' || IFNULL(MAX(U_UserID),'-') || '|' || IFNULL(MAX(U_Response),'-') FROM [@PELVIVIO_WDD1]"));
    }

    [Fact]
    public void ARejectedQuoteGoesBackToPlannedWithTheReason()
    {
        // Rejecting sends the quote back to P, and the second alert's text ends with the reason.
        Addon.StartWith(Users + Stage + Template + Quote("P"), Open("rclick DocEntry", "menu 1280001", "click 1", "close", "close",
            "message 1", "link 6 C0 1", "click 41", "set 27 Price too low", "click 1"));

        Assert.Equal("P", Addon.Value("SELECT U_Status FROM [@PELVIVIO_SE_OQOT]"));
        Assert.Equal("审批未通过", Addon.Value("SELECT Subject FROM OALR WHERE Code = 2"));
        Assert.EndsWith("原因：\r\nPrice too low", (string)Addon.Value("SELECT UserText FROM OALR WHERE Code = 2"));
    }

    [Fact]
    public void AnApprovalIsWithdrawnFromTheApprovedQuote()
    {
        // Withdrawing needs no stage or template: an approved quote in R goes back to P.
        Addon.StartWith(Users + Quote("R"), Open("rclick DocEntry", "menu 1280002"));

        Assert.Equal("P", Addon.Value("SELECT U_Status FROM [@PELVIVIO_SE_OQOT]"));
    }

    const string Stage = @"
        INSERT INTO [@PELVIVIO_OWST] (Code, Name, U_AppCode) VALUES ('1', '1', 'Finance check');
        INSERT INTO [@PELVIVIO_WST1] (Code, LineId, U_UserID, U_Department) VALUES ('1', 1, 3, 2);";

    /// <summary>The sea quotes of the manager go through the stage.</summary>
    const string Template = @"
        INSERT INTO [@PELVIVIO_OWTM] (Code, Name, U_AppCode, U_AppName) VALUES ('1', '1', 'Quotes', 'Quote approval');
        INSERT INTO [@PELVIVIO_WTM1] (Code, LineId, U_UserID) VALUES ('1', 1, 1);
        INSERT INTO [@PELVIVIO_WTM2] (Code, LineId, U_WstCode, U_WstName) VALUES ('1', 1, 'Finance check', 'Finance check');
        INSERT INTO [@PELVIVIO_WTM3] (Code, LineId, U_TransType, U_TransName) VALUES ('1', 1, 'PELVIVIO_SE_Quote', 'Sea quotation');";

    /// <summary>A saved sea quote in the given status; the quote is one of the add-on's documents.</summary>
    static string Quote(string status)
    {
        // The form-type row makes the quote one of the add-on's documents; the status is placed
        // into the quote's SQL as given.
        return "INSERT INTO [@PELVIVIO_FORMTYPES] (Code, Name, U_FormType, U_FileName, U_IsServer, U_Print) VALUES ('1', '1', 'PELVIVIO_SE_Quote', 'SeaQuote.rpt', 'N', 'N');"
            + "INSERT INTO [@PELVIVIO_SE_OQOT] (DocEntry, DocNum, Object, U_CardCode, U_CardName, U_Status, U_SerialNum, U_DocDate) "
            + "VALUES (1, 1, 'PELVIVIO_SE_Quote', 'C001', 'Ocean Buyer', '" + status + "', 'SQ0001', '2026-12-01');";
    }

    /// <summary>The quote opened by its number, then the given steps.</summary>
    static string[] Open(params string[] more)
    {
        // Find mode, then DocEntry 1, brings the seeded quote up before the given steps.
        return new[] { "menu PELVIVIO_SE_Quote", "menu 1281", "set DocEntry 1", "click 1" }.Concat(more).ToArray();
    }
}
