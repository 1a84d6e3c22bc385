/*
 * Runs scripted steps through Addon.Start and checks the text it returns and the user tables read
 * back through Addon.Value. Program holds the shared steps that open the survey program menu, fill
 * its header and put two lines in each of mtx_0 and mtx_1. Combine appends each test's own closing
 * steps to Program.
 */
using Xunit;

/// <summary>
/// Survey programs and survey results, run from the add-on's start through their master-data menus.
/// </summary>
public class SurveyTests
{
    static readonly string[] Program =
    {
        "menu PELVIVIO_QS_SurveyProgram", "set SerialNum SP-001", "set Remarks 年度调查",
        "set DocDate 20260105", "set DocDueDate 20260131", "set TaxDate 20260105", "set ReferenceResOne 合同", "set ReferenceResTwo 报价",
        "cell mtx_0 V_11 1 服务质量", "cell mtx_0 V_11 2 运输时效",
        "cell mtx_1 V_11 1 是否满意", "rclick mtx_1 V_11 1", "menu 1292", "cell mtx_1 V_11 2 是否推荐",
    };

    [Fact]
    public void ASurveyProgramKeepsTheLinesOfBothTables()
    {
        // After the first click 1, the steps set SerialNum SP-001 again, press click 1 once more
        // and end with form, whose output the first two assertions read.
        string output = Addon.Start(Combine(Program, "set SurProName 客户满意度", "click 1", "menu 1281", "set SerialNum SP-001", "click 1", "form"));

        Assert.Contains("SurProName EDIT = \"客户满意度\"", output);
        Assert.Contains("row 2: 2 | 是否推荐", output);
        // ORDER BY LineId in the subquery sets the order GROUP_CONCAT joins in, so the expected
        // list also checks line order.
        Assert.Equal("服务质量,运输时效", Addon.Value("SELECT GROUP_CONCAT(U_ItemName) FROM (SELECT * FROM [@PELVIVIO_QS_QSP1] WHERE DocEntry = 1 ORDER BY LineId)"));
        Assert.Equal("是否满意,是否推荐", Addon.Value("SELECT GROUP_CONCAT(U_Question) FROM (SELECT * FROM [@PELVIVIO_QS_QSP2] WHERE DocEntry = 1 ORDER BY LineId)"));
    }

    [Fact]
    public void ASurveyProgramWithoutNameIsNotSaved()
    {
        string output = Addon.Start(Combine(Program, "click 1"));

        Assert.Contains("请输入调查方案名称。", output);
        // The count must come back as a long to equal 0L.
        Assert.Equal(0L, Addon.Value("SELECT COUNT(*) FROM [@PELVIVIO_QS_OQSP]"));
    }

    [Fact]
    public void ASurveyResultKeepsItsLines()
    {
        Addon.Start("menu PELVIVIO_QS_SurveyResult", "set SerialNum SR-001", "set CardCode C001", "set CardName 远洋买家", "set CntctCode 李明",
            "set Phone 021-5555", "set ReadDate 20260110", "set SurProcode 1", "set SurProName 客户满意度", "set DocDate 20260110",
            "set DocDueDate 20260120", "set TaxDate 20260110", "set SureryDate 20260109", "set ReferenceResOne 合同",
            "set ReferenceResTwo 报价", "set Remarks 电话回访",
            "cell mtx_0 V_11 1 满意", "rclick mtx_0 V_11 1", "menu 1292", "cell mtx_0 V_11 2 推荐", "click 1");

        Assert.Equal("SR-001|C001|李明", Addon.Value("SELECT U_SerialNum || '|' || U_CardCode || '|' || U_CntctCode FROM [@PELVIVIO_QS_OQSR] WHERE DocEntry = 1"));
        // There is no DocEntry filter, so every QSR1 line is read and only these two may exist.
        Assert.Equal("满意,推荐", Addon.Value("SELECT GROUP_CONCAT(U_Result) FROM (SELECT * FROM [@PELVIVIO_QS_QSR1] ORDER BY LineId)"));
    }

    static string[] Combine(string[] first, params string[] then)
    {
        return System.Linq.Enumerable.ToArray(System.Linq.Enumerable.Concat(first, then));
    }
}
