using Xunit;

/// <summary>
/// Costs, billing, invoices and approval (issue 12): each job through the add-on's start.
/// </summary>
public class CostTests
{
    static string Run(string seed, params string[] commands)
    {
        return Addon.StartWith(Company + seed, commands);
    }

    const string Company = @"
        INSERT INTO OUSR (USERID, USER_CODE, U_NAME, SUPERUSER) VALUES (1, 'manager', 'Manager', 'Y');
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

    static readonly string[] OpenFees = { "menu PELVIVIO_SE_BusinessOpera", "menu 1291", "click btn_Fee" };

    [Fact(Skip = "opened from the sea operation sheet, which has not joined yet")]
    public void FeeLinesOfAJobBecomeOrdersAndBothSidesAreApproved()
    {
        string output = Run(SeaJob, OpenFees[0], OpenFees[1], OpenFees[2],
            "click 67", "choose mtx_0 col_1 1 FRT", "select mtx_0 col_Unit 1 20GP", "cell mtx_0 col_Price 1 100",
            "click 67", "choose mtx_0 col_1 2 DOC", "cell mtx_0 col_Price 2 30",
            "click 43", "choose mtx_1 col_Card 1 S001", "choose mtx_1 col_1 1 FRT", "cell mtx_1 col_Price 1 50",
            "click 1", "click 68", "click 1", "answer 1", "click DApp", "answer 1", "click CApp", "form");

        Assert.Equal("C001|FRT|2|100,C001|DOC|1|30", Addon.Value("SELECT GROUP_CONCAT(T0.CardCode || '|' || ItemCode || '|' || CAST(Quantity AS INT) || '|' || CAST(Price AS INT)) FROM ORDR T0 JOIN RDR1 T1 ON T0.DocEntry = T1.DocEntry WHERE T1.U_BoEntry = '1' AND T1.U_IsCheck = 'Y'"));
        Assert.Equal("S001|FRT|50", Addon.Value("SELECT T0.CardCode || '|' || ItemCode || '|' || CAST(Price AS INT) FROM OPOR T0 JOIN POR1 T1 ON T0.DocEntry = T1.DocEntry WHERE T1.U_BoType = 'S'"));
        Assert.Equal("R|Y|Y", Addon.Value("SELECT U_Status || '|' || U_ReceApproved || '|' || U_PayApproved FROM [@PELVIVIO_SE_OBNO]"));
        Assert.Contains("dlr2 EDIT = \"230.00\"", output);
    }

    [Fact(Skip = "opened from the sea operation sheet, which has not joined yet")]
    public void FeeLinesAreCopiedFromAFeeScheme()
    {
        string output = Run(SeaJob + @"
            INSERT INTO [@PELVIVIO_FF_OFEE] (DocEntry, DocNum, Status, U_Name) VALUES (1, 1, 'O', 'Sea standard');
            INSERT INTO [@PELVIVIO_FF_FEE1] (DocEntry, LineId, U_ItemCode, U_ItemName) VALUES (1, 1, 'FRT', 'Ocean freight'), (1, 2, 'DOC', 'Documentation fee');
            INSERT INTO [@PELVIVIO_FF_FEE2] (DocEntry, LineId, U_LineID, U_Currency, U_Price, U_Unit) VALUES (1, 1, 1, 'RMB', 100, 'SHIPMENT'), (1, 2, 2, 'RMB', 30, 'CBM');",
            OpenFees[0], OpenFees[1], OpenFees[2], "click 57", "set 5 Name", "set 6 sea", "click 1", "click 1");

        // CBM: the job's volume 2.5
        Assert.Equal("FRT|1|100,DOC|2.5|30", Addon.Value("SELECT GROUP_CONCAT(ItemCode || '|' || Quantity || '|' || CAST(Price AS INT)) FROM (SELECT * FROM RDR1 ORDER BY LineNum)"));
        Assert.Contains("费用已保存", output);
    }

    [Fact(Skip = "opened from the sea operation sheet, which has not joined yet")]
    public void AChangedFeeLineUpdatesItsOrderAndANewOneIsAddedToIt()
    {
        Run(SeaJob, OpenFees[0], OpenFees[1], OpenFees[2],
            "click 67", "choose mtx_0 col_1 1 FRT", "cell mtx_0 col_Price 1 100", "click 1",
            "cell mtx_0 col_Price 1 120", "click 67", "choose mtx_0 col_1 2 DOC", "cell mtx_0 col_Price 2 30", "click 1");

        Assert.Equal(1L, Addon.Value("SELECT COUNT(*) FROM ORDR"));
        Assert.Equal("FRT|120,DOC|30", Addon.Value("SELECT GROUP_CONCAT(ItemCode || '|' || CAST(Price AS INT)) FROM (SELECT * FROM RDR1 ORDER BY LineNum)"));
    }

    [Fact(Skip = "opened from the sea operation sheet, which has not joined yet")]
    public void APayableLineWithoutSupplierIsRefused()
    {
        string output = Run(SeaJob, OpenFees[0], OpenFees[1], OpenFees[2],
            "click 43", "choose mtx_1 col_1 1 FRT", "cell mtx_1 col_Price 1 50", "click 1");

        Assert.Contains("在业务伙伴 供应商 中没有添加", output);
        Assert.Equal(0L, Addon.Value("SELECT COUNT(*) FROM OPOR"));
    }

    [Fact]
    public void ABillIsEnteredInTwoCurrenciesAndApproved()
    {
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
        string output = Run("", "menu PELVIVIO_FF_CreateVoucher", "menu 1282", "select 67 RMB", "choose mtx_0 col_2 1 Ocean Buyer", "click 1");

        Assert.Contains("费用信息缺失", output);
        Assert.Equal(0L, Addon.Value("SELECT COUNT(*) FROM [@PELVIVIO_FF_OCCV]"));
    }
}
