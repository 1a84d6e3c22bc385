using Xunit;

/// <summary>
/// Approval stages, templates and requests (issue 12): each job through the add-on's start.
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
        string output = Addon.StartWith(Users + @"
            INSERT INTO [@PELVIVIO_OWST] (Code, Name, U_AppCode) VALUES ('1', '1', 'Finance check');
            INSERT INTO [@PELVIVIO_WST1] (Code, LineId, U_UserID, U_Department) VALUES ('1', 1, 3, 2);
            INSERT INTO [@PELVIVIO_OWTM] (Code, Name, U_AppCode) VALUES ('1', '1', 'Invoices');
            INSERT INTO [@PELVIVIO_WTM2] (Code, LineId, U_WstCode) VALUES ('1', 1, 'Finance check');",
            "menu PELVIVIO_ApprovalStages", "menu 1291", "menu 1283");

        Assert.Contains("此审批阶段已被使用，不能直接删除。", output);
        Assert.Equal(1L, Addon.Value("SELECT COUNT(*) FROM [@PELVIVIO_OWST]"));
    }
}
