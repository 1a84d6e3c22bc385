-- The procedures the add-on calls with EXEC. Installed by Transform: procedures <this file>.
-- The next serial number of an object: transport type + fixed part + date part + counter, from the
-- object's rule in [@PELVIVIO_FF_ONNM] and its parts in [@PELVIVIO_FF_NNM1]. The counter goes on
-- from the last number given (U_CurrentKey) and starts again at 1 when the date part changes;
-- without parts it is the counter alone, U_Length digits. No row when the object numbers by hand.
CREATE PROCEDURE PELVIVIO_AL_GetSerialNumber @ObjectCode NVARCHAR(50), @TransportType NVARCHAR(50)
AS
BEGIN
    DECLARE @Code NVARCHAR(50), @Length INT, @Current NVARCHAR(100), @Fixed NVARCHAR(100), @Pattern NVARCHAR(20)
    DECLARE @Date NVARCHAR(20), @Digits INT, @No INT, @Pad NVARCHAR(30), @SerNum NVARCHAR(100)
    SELECT @Code = Code, @Length = ISNULL(U_Length, 0), @Current = ISNULL(U_CurrentKey, '')
        FROM [@PELVIVIO_FF_ONNM] WITH(UPDLOCK) WHERE U_ObjectCode = @ObjectCode AND ISNULL(U_IsAutoKey, 'Y') <> 'N'
    IF @Code IS NOT NULL
    BEGIN
        SET @Fixed = ''
        SET @Pattern = ''
        SET @Digits = @Length
        SELECT @Fixed = ISNULL(U_Chars, '') FROM [@PELVIVIO_FF_NNM1] WHERE Code = @Code AND U_CharType = 'F'
        SELECT @Pattern = ISNULL(U_Chars, '') FROM [@PELVIVIO_FF_NNM1] WHERE Code = @Code AND U_CharType = 'C'
        SELECT @Digits = U_EndsWith - U_StartsWith + 1 FROM [@PELVIVIO_FF_NNM1] WHERE Code = @Code AND U_CharType = 'S'
        IF @Digits < 1 SET @Digits = 1
        SET @Date = ''
        IF @Pattern LIKE 'yyyy%' SET @Date = SUBSTRING(CONVERT(NVARCHAR(8), GETDATE(), 112), 1, LEN(@Pattern))
        IF @Pattern LIKE 'yy%' AND @Pattern NOT LIKE 'yyyy%' SET @Date = SUBSTRING(CONVERT(NVARCHAR(8), GETDATE(), 112), 3, LEN(@Pattern))
        SET @No = 1
        IF LEN(@Current) >= @Digits + LEN(@Date) AND SUBSTRING(@Current, LEN(@Current) - @Digits - LEN(@Date) + 1, LEN(@Date)) = @Date
            SET @No = CAST(SUBSTRING(@Current, LEN(@Current) - @Digits + 1, @Digits) AS INT) + 1
        SET @Pad = '000000000000' + CAST(@No AS NVARCHAR(12))
        SET @SerNum = '' + ISNULL(@TransportType, '') + @Fixed + @Date + SUBSTRING(@Pad, LEN(@Pad) - @Digits + 1, @Digits)
        UPDATE [@PELVIVIO_FF_ONNM] SET U_CurrentKey = @SerNum WHERE Code = @Code
        SELECT @SerNum AS SerNum
    END
END
GO
-- The released sales orders of the current order's customer, from which one delegation is made:
-- Choose (Y for the current order), DocEntry, serial number, customer code and name.
CREATE PROCEDURE PELVIVIO_SP_FilterSalesOrder @DocEntry NVARCHAR(20), @Table NVARCHAR(50)
AS
BEGIN
    IF @Table LIKE '%FF_OSOD'
        SELECT CASE WHEN DocEntry = @DocEntry THEN 'Y' ELSE 'N' END Choose, DocEntry, U_SerialNum, U_CardCode, U_CardName
        FROM [@PELVIVIO_FF_OSOD] WHERE (U_Status = 'R' OR DocEntry = @DocEntry)
            AND U_CardCode = (SELECT U_CardCode FROM [@PELVIVIO_FF_OSOD] WHERE DocEntry = @DocEntry) ORDER BY DocEntry
    IF @Table LIKE '%SE_OSOD'
        SELECT CASE WHEN DocEntry = @DocEntry THEN 'Y' ELSE 'N' END Choose, DocEntry, U_SerialNum, U_CardCode, U_CardName
        FROM [@PELVIVIO_SE_OSOD] WHERE (U_Status = 'R' OR DocEntry = @DocEntry)
            AND U_CardCode = (SELECT U_CardCode FROM [@PELVIVIO_SE_OSOD] WHERE DocEntry = @DocEntry) ORDER BY DocEntry
    IF @Table LIKE '%LN_OSOD'
        SELECT CASE WHEN DocEntry = @DocEntry THEN 'Y' ELSE 'N' END Choose, DocEntry, U_SerialNum, U_CardCode, U_CardName
        FROM [@PELVIVIO_LN_OSOD] WHERE (U_Status = 'R' OR DocEntry = @DocEntry)
            AND U_CardCode = (SELECT U_CardCode FROM [@PELVIVIO_LN_OSOD] WHERE DocEntry = @DocEntry) ORDER BY DocEntry
END
GO
-- The released delegations of the current delegation's customer, from which one operation sheet
-- is made; the same columns.
CREATE PROCEDURE PELVIVIO_SP_FilterDelegate @DocEntry NVARCHAR(20), @Table NVARCHAR(50)
AS
BEGIN
    IF @Table LIKE '%FF_ODLG'
        SELECT CASE WHEN DocEntry = @DocEntry THEN 'Y' ELSE 'N' END Choose, DocEntry, U_SerialNum, U_CardCode, U_CardName
        FROM [@PELVIVIO_FF_ODLG] WHERE (U_Status = 'R' OR DocEntry = @DocEntry)
            AND U_CardCode = (SELECT U_CardCode FROM [@PELVIVIO_FF_ODLG] WHERE DocEntry = @DocEntry) ORDER BY DocEntry
    IF @Table LIKE '%SE_ODLG'
        SELECT CASE WHEN DocEntry = @DocEntry THEN 'Y' ELSE 'N' END Choose, DocEntry, U_SerialNum, U_CardCode, U_CardName
        FROM [@PELVIVIO_SE_ODLG] WHERE (U_Status = 'R' OR DocEntry = @DocEntry)
            AND U_CardCode = (SELECT U_CardCode FROM [@PELVIVIO_SE_ODLG] WHERE DocEntry = @DocEntry) ORDER BY DocEntry
    IF @Table LIKE '%LN_ODLG'
        SELECT CASE WHEN DocEntry = @DocEntry THEN 'Y' ELSE 'N' END Choose, DocEntry, U_SerialNum, U_CardCode, U_CardName
        FROM [@PELVIVIO_LN_ODLG] WHERE (U_Status = 'R' OR DocEntry = @DocEntry)
            AND U_CardCode = (SELECT U_CardCode FROM [@PELVIVIO_LN_ODLG] WHERE DocEntry = @DocEntry) ORDER BY DocEntry
END
GO
-- The fee lines of a job: the lines of its sales orders ('S', receivable) or purchase orders ('P',
-- payable) that carry its business type and entry, one row a line with the fields of an order line,
-- its amount (CostMoney) and its amount in local currency (AmountRMB).
CREATE PROCEDURE PELVIVIO_GetFeeLists @BoType NVARCHAR(50), @BoEntry INT, @BoSerial NVARCHAR(50), @Side NVARCHAR(1)
AS
BEGIN
    IF @Side = 'S'
        SELECT ROW_NUMBER() OVER (ORDER BY T0.DocEntry, T1.LineNum) [Index], T0.DocEntry, T1.LineNum, T1.VisOrder, T0.CardCode, T0.CardName,
            T0.DocDueDate, T1.U_BoType BoType, T1.U_BoEntry BoEntry, ISNULL(T1.U_BoSerialNum, @BoSerial) BoSerialNum, T1.ItemCode, T2.ItemName,
            T1.CodeBars, T1.Currency, T1.Price, T1.Quantity, T1.Rate, T1.LineTotal, T1.Quantity * T1.Price CostMoney,
            T1.Quantity * T1.Price * T1.Rate AmountRMB, T1.FreeTxt, ISNULL(T1.U_IsCheck, 'N') IsCheck, T1.U_CheckDate CheckDate,
            T1.U_Checker Checker, T1.U_Enterman Enterman, T1.U_EnterDate EnterDate, T1.U_BillNumber BillNumber, T1.U_UnitMeasure UnitMeasure,
            T1.U_IsShowTax IsShowTax, T1.U_Cashier Cashier, CASE WHEN T0.DocStatus = 'C' OR T1.LinManClsd = 'Y' THEN 'C' ELSE 'O' END LineStatus
        FROM ORDR T0 INNER JOIN RDR1 T1 ON T0.DocEntry = T1.DocEntry LEFT JOIN OITM T2 ON T1.ItemCode = T2.ItemCode
        WHERE T0.CANCELED = 'N' AND T1.U_BoType = @BoType AND T1.U_BoEntry = @BoEntry
    ELSE
        SELECT ROW_NUMBER() OVER (ORDER BY T0.DocEntry, T1.LineNum) [Index], T0.DocEntry, T1.LineNum, T1.VisOrder, T0.CardCode, T0.CardName,
            T0.DocDueDate, T1.U_BoType BoType, T1.U_BoEntry BoEntry, ISNULL(T1.U_BoSerialNum, @BoSerial) BoSerialNum, T1.ItemCode, T2.ItemName,
            T1.CodeBars, T1.Currency, T1.Price, T1.Quantity, T1.Rate, T1.LineTotal, T1.Quantity * T1.Price CostMoney,
            T1.Quantity * T1.Price * T1.Rate AmountRMB, T1.FreeTxt, ISNULL(T1.U_IsCheck, 'N') IsCheck, T1.U_CheckDate CheckDate,
            T1.U_Checker Checker, T1.U_Enterman Enterman, T1.U_EnterDate EnterDate, T1.U_BillNumber BillNumber, T1.U_UnitMeasure UnitMeasure,
            T1.U_IsShowTax IsShowTax, T1.U_Cashier Cashier, CASE WHEN T0.DocStatus = 'C' OR T1.LinManClsd = 'Y' THEN 'C' ELSE 'O' END LineStatus
        FROM OPOR T0 INNER JOIN POR1 T1 ON T0.DocEntry = T1.DocEntry LEFT JOIN OITM T2 ON T1.ItemCode = T2.ItemCode
        WHERE T0.CANCELED = 'N' AND T1.U_BoType = @BoType AND T1.U_BoEntry = @BoEntry
END
GO
-- What a bill can be made of. 'AR'/'AP': a partner's open fee lines (sales/purchase order lines,
-- @Sel 'F') and open deliveries/goods receipts (@Sel 'B'), or both ('A'), by partner name, date
-- range and currency. 'DR'/'DP': the lines of the A/R or A/P invoice draft @BillNo, chosen, with the order line or
-- the delivery/goods receipt (one row) each is based on.
CREATE PROCEDURE PELVIVIO_OpenBill @Type NVARCHAR(2), @CardName NVARCHAR(100), @StartDate NVARCHAR(30), @EndDate NVARCHAR(30),
    @Currency NVARCHAR(3), @Sel NVARCHAR(1), @BillNo NVARCHAR(20) = ''
AS
BEGIN
    IF @Type = 'AR'
        SELECT 'N' Choose, N'费用' OrderType, T0.CardCode, T0.CardName, T0.DocEntry, T0.DocDate, 17 BaseType, T1.DocEntry BaseEntry, T1.LineNum BaseLine,
            T1.ItemCode, T1.Currency, T1.LineTotal Total
        FROM ORDR T0 INNER JOIN RDR1 T1 ON T0.DocEntry = T1.DocEntry
        WHERE @Sel IN ('A', 'F') AND T0.DocStatus = 'O' AND T0.CANCELED = 'N' AND T1.LinManClsd = 'N' AND T0.CardName LIKE '%' + @CardName + '%'
            AND (ISNULL(@StartDate, '') = '' OR T0.DocDate >= CONVERT(DATETIME, @StartDate)) AND (ISNULL(@EndDate, '') = '' OR T0.DocDate <= CONVERT(DATETIME, @EndDate))
            AND (ISNULL(@Currency, '') = '' OR T1.Currency = @Currency)
        UNION ALL
        SELECT 'N', N'交货', T0.CardCode, T0.CardName, T0.DocEntry, T0.DocDate, 15, T0.DocEntry, 0, '', T0.DocCur, T0.DocTotal
        FROM ODLN T0
        WHERE @Sel IN ('A', 'B') AND T0.DocStatus = 'O' AND T0.CANCELED = 'N' AND T0.CardName LIKE '%' + @CardName + '%'
            AND (ISNULL(@StartDate, '') = '' OR T0.DocDate >= CONVERT(DATETIME, @StartDate)) AND (ISNULL(@EndDate, '') = '' OR T0.DocDate <= CONVERT(DATETIME, @EndDate))
            AND (ISNULL(@Currency, '') = '' OR T0.DocCur = @Currency)
    IF @Type = 'AP'
        SELECT 'N' Choose, N'费用' OrderType, T0.CardCode, T0.CardName, T0.DocEntry, T0.DocDate, 22 BaseType, T1.DocEntry BaseEntry, T1.LineNum BaseLine,
            T1.ItemCode, T1.Currency, T1.LineTotal Total
        FROM OPOR T0 INNER JOIN POR1 T1 ON T0.DocEntry = T1.DocEntry
        WHERE @Sel IN ('A', 'F') AND T0.DocStatus = 'O' AND T0.CANCELED = 'N' AND T1.LinManClsd = 'N' AND T0.CardName LIKE '%' + @CardName + '%'
            AND (ISNULL(@StartDate, '') = '' OR T0.DocDate >= CONVERT(DATETIME, @StartDate)) AND (ISNULL(@EndDate, '') = '' OR T0.DocDate <= CONVERT(DATETIME, @EndDate))
            AND (ISNULL(@Currency, '') = '' OR T1.Currency = @Currency)
        UNION ALL
        SELECT 'N', N'收货', T0.CardCode, T0.CardName, T1.DocEntry, T0.DocDate, 20, T1.DocEntry, 0, '', T1.Currency, 0
        FROM PDN1 T1 INNER JOIN OPOR T0 ON T1.BaseType = 22 AND T1.BaseEntry = T0.DocEntry
        WHERE @Sel IN ('A', 'B') AND T1.LinManClsd = 'N' AND T1.LineNum = 0 AND T0.CardName LIKE '%' + @CardName + '%'
            AND (ISNULL(@StartDate, '') = '' OR T0.DocDate >= CONVERT(DATETIME, @StartDate)) AND (ISNULL(@EndDate, '') = '' OR T0.DocDate <= CONVERT(DATETIME, @EndDate))
            AND (ISNULL(@Currency, '') = '' OR T1.Currency = @Currency)
    IF @Type IN ('DR', 'DP')
        SELECT 'Y' Choose, CASE WHEN T1.BaseType IN (15, 20) THEN CASE @Type WHEN 'DR' THEN N'交货' ELSE N'收货' END ELSE N'费用' END OrderType,
            T0.CardCode, T0.CardName, T0.DocEntry, T0.DocDate, T1.BaseType, T1.BaseEntry, T1.BaseLine, T1.ItemCode, T0.DocCur Currency, T1.LineTotal Total
        FROM ODRF T0 INNER JOIN DRF1 T1 ON T0.DocEntry = T1.DocEntry
        WHERE T0.DocEntry = @BillNo AND T0.ObjType = CASE @Type WHEN 'DR' THEN '13' ELSE '18' END AND (T1.BaseType NOT IN (15, 20) OR T1.BaseLine = 0)
END
GO
