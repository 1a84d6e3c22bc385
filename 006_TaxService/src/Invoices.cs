/*
 * Exports open and cancelled invoice records from the database as XML and applies the tax system's
 * replies back to those records. InvoicesXML fills copies of header and line fragments cut from a
 * template file, marks the exported records as status 'G' and saves a copy of the result to disk.
 * ReturnInvoice and DeleteInvoice parse an incoming XML string, check each referenced DocEntry and
 * update statuses and amounts. They answer with a CODE/MESSAGE document built from a result
 * template. Values taken from incoming XML reach SQL only through SqlNumber or SqlText.
 */
using System;
using System.Linq;
using System.Web;
using System.Xml;
using System.Data;
using Database;
using Log;
using System.Configuration;
using System.Globalization;
using System.Security.Cryptography;



namespace TaxService
{
    /// <summary>
    /// Holds no fields; every method reads its paths from AppSettings and creates its own database
    /// object, so instances carry no state between calls.
    /// </summary>
    class Invoices
    {

        /// <summary>
        /// 发票信息XML
        /// </summary>
        /// <returns></returns>
        public string InvoicesXML()
        {
            // The template must have a ROOT element with T_FPHDR_OUT and T_FPITEM_OUT as direct
            // children, or the selects and RemoveChild calls below fail.
            string xmlFile = ConfigurationManager.AppSettings["TemplateFilePath"].ToString() + "\\InvoiceTemplate.xml";
            XmlDocument doc = new XmlDocument();
            doc.Load(xmlFile);
            XmlDocument returnxml = null;
            XmlNode returnnode = null;
            // The fragments are kept as OuterXml strings before removal, so each exported row can
            // start from a fresh, unfilled copy.
            string hdrXML = doc.SelectSingleNode(".//T_FPHDR_OUT").OuterXml;
            string itemXML = doc.SelectSingleNode(".//T_FPITEM_OUT").OuterXml;
            // Removing both fragments leaves ROOT as an empty container that receives the filled
            // header and line elements in order.
            doc.SelectSingleNode("ROOT").RemoveChild(doc.SelectSingleNode(".//T_FPHDR_OUT"));
            doc.SelectSingleNode("ROOT").RemoveChild(doc.SelectSingleNode(".//T_FPITEM_OUT"));

            IDatabase ddb = DatabaseFactory.CreateDatabase();
            // The transaction spans the reads and the final status update, so the exported records
            // are marked only when the commit at the end runs.
            ddb.BeginTransaction();
            string strSql = string.Empty; ;
            // Two branches share one column list: records with status 'O' export with IS_RED '0',
            // and cancelled records with status 'Q' export with IS_RED '1'. TAXTYPE becomes '0'
            // for tax type 'P' and '2' otherwise, and CUSTOM_TYPE is chosen from OCRD.ShipType.
            // The inner join drops any record whose card code has no OCRD row.
            strSql = @"SELECT T0.DocEntry INCOME_INVOICE_NUM
                    ,U_ApplyDate INCOME_INVOICE_DATE
                    ,U_CardCode CUSTOM_NUM
                    ,U_CardName CUSTOM_NAME
                    ,'0' IS_RED
                    ,U_Invoice INVOICE_TITLE
                    ,''STATION_NUM
                    ,'' MACHINE_NUM
                    ,U_Remarks MEMO
                    ,Case When U_InvoiceTaxType = 'P' Then '0' Else '2' End TAXTYPE
                    ,T0.U_TaxpayerNo TAXNO
                    ,T0.U_TaxpayerAddress TAXADDRESS
                    ,T0.U_TaxpayerBank BANK
                    ,T0.U_TaxpayerCardNo BANK_ACCOUNT
                    ,'' HELP_INFO
                    ,T0.U_InvCurr CURRENCY_TYPE
                    ,Case When T1.ShipType = '1' Then '一般纳税人' Else '小规模' End CUSTOM_TYPE
                FROM [@PELVIVIO_OINV] T0 
                    INNER JOIN OCRD T1 ON T0.U_CardCode = T1.CardCode
                Where T0.U_Status = 'O'
                UNION ALL
                SELECT T0.DocEntry INCOME_INVOICE_NUM
                    ,U_ApplyDate INCOME_INVOICE_DATE
                    ,U_CardCode CUSTOM_NUM
                    ,U_CardName CUSTOM_NAME
                    ,'1' IS_RED
                    ,U_Invoice INVOICE_TITLE
                    ,''STATION_NUM
                    ,'' MACHINE_NUM
                    ,U_Remarks MEMO
                    ,Case When U_InvoiceTaxType = 'P' Then '0' Else '2' End TAXTYPE
                    ,T0.U_TaxpayerNo TAXNO
                    ,T0.U_TaxpayerAddress TAXADDRESS
                    ,T0.U_TaxpayerBank BANK
                    ,T0.U_TaxpayerCardNo BANK_ACCOUNT
                    ,'' HELP_INFO
                    ,T0.U_InvCurr CURRENCY_TYPE
                    ,Case When T1.ShipType = '1' Then '一般纳税人' Else '小规模' End CUSTOM_TYPE
                FROM [@PELVIVIO_OINV] T0 
                    INNER JOIN OCRD T1 ON T0.U_CardCode = T1.CardCode
                Where T0.U_Status = 'Q' And T0.Canceled = 'Y'
";
            // The reader is drained into a DataTable and closed before the loop, which issues
            // further commands on the same ddb while walking these rows.
            IDataReader read = ddb.ExceuteReader(strSql);
            DataTable dt = new DataTable();
            dt.Load(read);
            read.Close();
            //没有发票数据
            if (dt.Rows.Count <= 0)
            {
                // Setting InnerText replaces ROOT's children with this text; the status update is
                // skipped, but the transaction is still committed below.
                doc.SelectSingleNode("ROOT").InnerText = "没有发票信息";
            }
            else
            {
                foreach (DataRow row in dt.Rows)
                {
                    // A new document per row, loaded from the saved header string, ensures that no
                    // value from the previous row remains in the fragment.
                    returnxml = new XmlDocument();
                    returnxml.LoadXml(hdrXML);
                    // Every field is copied as trimmed text; a database NULL arrives as DBNull,
                    // whose ToString is empty, so the element is left empty.
                    returnxml.SelectSingleNode("//T_FPHDR_OUT/INCOME_INVOICE_NUM").InnerText = row["INCOME_INVOICE_NUM"].ToString().Trim();
                    returnxml.SelectSingleNode("//T_FPHDR_OUT/INCOME_INVOICE_DATE").InnerText = row["INCOME_INVOICE_DATE"].ToString().Trim();
                    returnxml.SelectSingleNode("//T_FPHDR_OUT/CUSTOM_NUM").InnerText = row["CUSTOM_NUM"].ToString().Trim();
                    returnxml.SelectSingleNode("//T_FPHDR_OUT/IS_RED").InnerText = row["IS_RED"].ToString().Trim();
                    returnxml.SelectSingleNode("//T_FPHDR_OUT/INVOICE_TITLE").InnerText = row["INVOICE_TITLE"].ToString().Trim();
                    returnxml.SelectSingleNode("//T_FPHDR_OUT/STATION_NUM").InnerText = row["STATION_NUM"].ToString().Trim();
                    returnxml.SelectSingleNode("//T_FPHDR_OUT/MACHINE_NUM").InnerText = row["MACHINE_NUM"].ToString().Trim();
                    returnxml.SelectSingleNode("//T_FPHDR_OUT/MEMO").InnerText = row["MEMO"].ToString().Trim();
                    returnxml.SelectSingleNode("//T_FPHDR_OUT/TAXTYPE").InnerText = row["TAXTYPE"].ToString().Trim();
                    returnxml.SelectSingleNode("//T_FPHDR_OUT/CUSTOM_NAME").InnerText = row["CUSTOM_NAME"].ToString().Trim();
                    returnxml.SelectSingleNode("//T_FPHDR_OUT/TAXNO").InnerText = row["TAXNO"].ToString().Trim();
                    returnxml.SelectSingleNode("//T_FPHDR_OUT/TAXADDRESS").InnerText = row["TAXADDRESS"].ToString().Trim();
                    returnxml.SelectSingleNode("//T_FPHDR_OUT/BANK").InnerText = row["BANK"].ToString().Trim();
                    returnxml.SelectSingleNode("//T_FPHDR_OUT/BANK_ACCOUNT").InnerText = row["BANK_ACCOUNT"].ToString().Trim();
                    returnxml.SelectSingleNode("//T_FPHDR_OUT/HELP_INFO").InnerText = row["HELP_INFO"].ToString().Trim();
                    returnxml.SelectSingleNode("//T_FPHDR_OUT/CURRENCY_TYPE").InnerText = row["CURRENCY_TYPE"].ToString().Trim();
                    returnxml.SelectSingleNode("//T_FPHDR_OUT/CUSTOM_TYPE").InnerText = row["CUSTOM_TYPE"].ToString().Trim();

                    // ImportNode makes a deep copy owned by doc, which AppendChild requires
                    // because nodes from returnxml belong to another document; LastChild is the
                    // fragment's own element.
                    returnnode = doc.SelectSingleNode("ROOT").OwnerDocument.ImportNode(returnxml.LastChild, true);
                    doc.SelectSingleNode("ROOT").AppendChild(returnnode);

                    // This is the line query for one record, with the same status filters as the
                    // header query, so only the branch matching that record returns rows. Red
                    // lines carry negated values: quantity 5, U_TaxAmount 13 and U_Amount 100
                    // export as QUANTITY -5, TOTAL_TAX_PRICE -13 and DISCOUNT_PRICE -100. Normal
                    // lines send 0 in both amount columns.
                    strSql = @"SELECT T1.DocEntry INCOME_INVOICE_NUM
                        ,T1.LineId INCOME_INVOICE_LINE_ID
                        ,T1.U_CargoCode GOODS_NUM
                        ,T1.U_CargoName SHORT_NAME
                        ,T1.U_Unit UNIT
                        ,U_Stlye SPEC
                        ,U_Quantity QUANTITY
                        ,U_Price PRICE
                        ,T1.U_Rate TAX_RATE
                        ,0 TOTAL_TAX_PRICE
                        ,0 DISCOUNT_PRICE
                        ,T0.U_Rate EXCHANGE_RATE
                        ,0 ITEM_TYPE /*Case When T1.U_IsTax = 'Y' Then 0 Else 1 End*/
                    FROM [@PELVIVIO_OINV] T0 
                        INNER JOIN [@PELVIVIO_INV1] T1 ON T0.DocEntry = T1.DocEntry
                    Where T0.U_Status = 'O' And T0.DocEntry = {0} 
                    UNION ALL
                    SELECT T1.DocEntry INCOME_INVOICE_NUM
                        ,T1.LineId INCOME_INVOICE_LINE_ID
                        ,T1.U_CargoCode GOODS_NUM
                        ,T1.U_CargoName SHORT_NAME
                        ,T1.U_Unit UNIT
                        ,U_Stlye SPEC
                        ,-U_Quantity QUANTITY
                        ,U_Price PRICE
                        ,T1.U_Rate TAX_RATE
                        ,-T1.U_TaxAmount TOTAL_TAX_PRICE
                        ,-T1.U_Amount DISCOUNT_PRICE
                        ,T0.U_Rate EXCHANGE_RATE
                        ,0 ITEM_TYPE
                    FROM [@PELVIVIO_OINV] T0 
                        INNER JOIN [@PELVIVIO_INV1] T1 ON T0.DocEntry = T1.DocEntry
                    Where T0.U_Status = 'Q' And T0.Canceled = 'Y' And T0.DocEntry = {0}
";

                    // {0} receives the header row's DocEntry text, so each line query targets the
                    // record just appended.
                    read = ddb.ExceuteReader(string.Format(strSql, row["INCOME_INVOICE_NUM"].ToString().Trim()));
                    DataTable dt1 = new DataTable();
                    dt1.Load(read);
                    read.Close();
                    // Lines are appended straight after their header, so a record 15 with two
                    // lines yields header 15 and then both of its lines before the next header.
                    foreach (DataRow row1 in dt1.Rows)
                    {
                        returnxml = new XmlDocument();
                        returnxml.LoadXml(itemXML);
                        returnxml.SelectSingleNode("//T_FPITEM_OUT/INCOME_INVOICE_NUM").InnerText = row1["INCOME_INVOICE_NUM"].ToString().Trim();
                        returnxml.SelectSingleNode("//T_FPITEM_OUT/INCOME_INVOICE_NUM").InnerText = row1["INCOME_INVOICE_NUM"].ToString().Trim();
                        returnxml.SelectSingleNode("//T_FPITEM_OUT/INCOME_INVOICE_LINE_ID").InnerText = row1["INCOME_INVOICE_LINE_ID"].ToString().Trim();
                        returnxml.SelectSingleNode("//T_FPITEM_OUT/GOODS_NUM").InnerText = row1["GOODS_NUM"].ToString().Trim();
                        returnxml.SelectSingleNode("//T_FPITEM_OUT/SHORT_NAME").InnerText = row1["SHORT_NAME"].ToString().Trim();
                        returnxml.SelectSingleNode("//T_FPITEM_OUT/UNIT").InnerText = row1["UNIT"].ToString().Trim();
                        returnxml.SelectSingleNode("//T_FPITEM_OUT/SPEC").InnerText = row1["SPEC"].ToString().Trim();
                        returnxml.SelectSingleNode("//T_FPITEM_OUT/QUANTITY").InnerText = row1["QUANTITY"].ToString().Trim();
                        returnxml.SelectSingleNode("//T_FPITEM_OUT/PRICE").InnerText = row1["PRICE"].ToString().Trim();
                        returnxml.SelectSingleNode("//T_FPITEM_OUT/TAX_RATE").InnerText = row1["TAX_RATE"].ToString().Trim();
                        returnxml.SelectSingleNode("//T_FPITEM_OUT/TOTAL_TAX_PRICE").InnerText = row1["TOTAL_TAX_PRICE"].ToString().Trim();
                        returnxml.SelectSingleNode("//T_FPITEM_OUT/DISCOUNT_PRICE").InnerText = row1["DISCOUNT_PRICE"].ToString().Trim();
                        returnxml.SelectSingleNode("//T_FPITEM_OUT/EXCHANGE_RATE").InnerText = row1["EXCHANGE_RATE"].ToString().Trim();
                        returnxml.SelectSingleNode("//T_FPITEM_OUT/ITEM_TYPE").InnerText = row1["ITEM_TYPE"].ToString().Trim();

                        returnnode = doc.SelectSingleNode("ROOT").OwnerDocument.ImportNode(returnxml.LastChild, true);
                        doc.SelectSingleNode("ROOT").AppendChild(returnnode);
                    }
                }                

                // After all rows are built, both exported groups are set to status 'G' using the
                // same filters as the select, which keeps them out of the next export once
                // committed.
                strSql = @"UPDATE T0 SET T0.U_Status = 'G'
                    FROM [@PELVIVIO_OINV] T0 
                        INNER JOIN OCRD T1 ON T0.U_CardCode = T1.CardCode
                    Where T0.U_Status = 'O'
                    UPDATE T0 SET T0.U_Status = 'G'
                    FROM [@PELVIVIO_OINV] T0 
                        INNER JOIN OCRD T1 ON T0.U_CardCode = T1.CardCode
                    Where T0.U_Status = 'Q' And T0.Canceled = 'Y'";
                ddb.ExceuteNonQuery(strSql);
            }
            // The commit runs on both paths; when no rows were found, nothing was changed, so it
            // only ends the transaction.
            ddb.EndTranscation(TransactionOptions.Commit);
            ddb.CloseConnection();

            //保存文件
            doc.Save(ConfigurationManager.AppSettings["InvoiceFilePath"].ToString() + "\\Invoice" + DateTime.Now.ToString("yyyyMMddHHmmssffff") + ".xml");
            // Returns the same XML that was just saved to the InvoiceFilePath folder, whose file
            // name carries a timestamp down to ten-thousandths of a second.
            return doc.OuterXml.ToString();

        }

        public string InvoicesXML(string DocEntry, DateTime StartDate, DateTime EndDate, string InvoiceTitle, string StationNo, string MachineNo, int OrderCounter)
        {
            return null;
        }

        /// <summary>
        /// 接收电子发票回传Xml
        /// </summary>
        /// <param name="ReturnInvoiceXml"></param>
        /// <returns></returns>
        public string ReturnInvoice(string ReturnInvoiceXml)
        {
            // ResultTemplate.xml must contain CODE and MESSAGE elements; every return path below
            // writes 0 into CODE for success and 1 for failure.
            string xmlFile = ConfigurationManager.AppSettings["TemplateFilePath"].ToString() + "\\ResultTemplate.xml";
            XmlDocument doc = new XmlDocument();
            doc.Load(xmlFile);
            XmlDocument returnXml = new XmlDocument();
            // A parse failure answers with code 1 before any database object is created.
            try
            {
                returnXml.LoadXml(ReturnInvoiceXml);
            }
            catch (Exception ex)
            {
                doc.SelectSingleNode("//CODE").InnerText = "1";
                doc.SelectSingleNode("//MESSAGE").InnerText = "传入的参数数据不是有效的XML格式字符串";
                return doc.OuterXml;
            }
            IDatabase ddb = DatabaseFactory.CreateDatabase();
            // All headers in one message share this transaction, so a failure on any header also
            // undoes the updates already made for earlier ones.
            ddb.BeginTransaction();
            try
            {
                string strSql = string.Empty;

                // With no T_FPHDR_OUT elements, the loop does nothing, and the method still
                // commits and reports success.
                foreach (XmlNode InvoiceNode in returnXml.SelectNodes("//T_FPHDR_OUT"))
                {                
                    string INCOME_INVOICE_NUM = InvoiceNode.SelectSingleNode("INCOME_INVOICE_NUM").InnerText;
                    // A number that is not a decimal makes SqlNumber throw inside InvoiceExists,
                    // which lands in the catch below rather than in this check.
                    bool existsInvoice = InvoiceExists(ddb, INCOME_INVOICE_NUM);

                    if (!existsInvoice)
                    {
                        doc.SelectSingleNode("//CODE").InnerText = "1";
                        doc.SelectSingleNode("//MESSAGE").InnerText = INCOME_INVOICE_NUM + " 发票号码不是SAP中有效的单据。（不是SAP传给金额的）";
                        // The rollback and close happen here because returning skips both the
                        // commit and the catch block.
                        ddb.EndTranscation(TransactionOptions.Rollback);
                        ddb.CloseConnection();
                        return doc.OuterXml;
                    }

                    string TAX_INVOICE_NUM = InvoiceNode.SelectSingleNode("TAX_INVOICE_NUM").InnerText;
                    string TOTAL_MONEY = InvoiceNode.SelectSingleNode("TOTAL_MONEY").InnerText;
                    string INVOICE_STATU = InvoiceNode.SelectSingleNode("INVOICE_STATU").InnerText;

                    // Status "0", compared after trimming, and any value other than "2" both store
                    // the returned invoice number and line amounts; "2" resets the record instead.
                    if (INVOICE_STATU.Trim() == "0")
                    {
                        // The second statement copies the amount, date, invoice title and number
                        // onto ODRF rows linked through [@PELVIVIO_INV2]. Direction 'I' matches
                        // ObjType '13' and direction 'O' matches ObjType '18', each by U_BaseEntry
                        // = DocEntry.
                        strSql = @"UPDATE [@PELVIVIO_OINV] 
                                SET U_Status = 'C',U_InvoiceDate = GETDATE(),U_InvoiceNum = '{1}',U_InvoiceAmount = {2} 
                           Where DocEntry = {0}
                           UPDATE T2 
	                            SET T2.U_InvoiceAmount ={2}
                                    ,T2.U_InvoiceData = Getdate()
                                    ,T2.U_Invoice = T0.U_Invoice
                                    ,T2.U_InvoiceNO = '{1}'
                            FROM [@PELVIVIO_OINV] T0
	                            INNER JOIN [@PELVIVIO_INV2] T1 ON T0.DocEntry = T1.DocEntry
	                            INNER JOIN ODRF T2 ON ((T1.U_Direction = 'I' And T2.ObjType = '13') Or (T1.U_Direction = 'O' And T2.ObjType = '18')) And T1.U_BaseEntry = T2.DocEntry
                            Where T0.DocEntry = {0}	";
                        // {0} is the record number, {1} the invoice number placed inside quotes
                        // after SqlText, and {2} the unquoted total; a TOTAL_MONEY of '1,130.50'
                        // is written as 1130.50.
                        ddb.ExceuteNonQuery(string.Format(strSql, SqlNumber(INCOME_INVOICE_NUM), SqlText(TAX_INVOICE_NUM), SqlNumber(TOTAL_MONEY)));


                        // Selects the lines whose INCOME_INVOICE_NUM text equals the header's;
                        // XPath compares them as strings, so '15' does not match '015'.
                        foreach (XmlNode itemNode in returnXml.SelectNodes("//T_FPITEM_OUT[INCOME_INVOICE_NUM='" + INCOME_INVOICE_NUM + "']"))
                        {
                            string INCOME_INVOICE_LINE_ID = itemNode.SelectSingleNode("INCOME_INVOICE_LINE_ID").InnerText;
                            string TAXES = itemNode.SelectSingleNode("TAXES").InnerText;
                            string NO_TAX_AMOUNT = itemNode.SelectSingleNode("NO_TAX_AMOUNT").InnerText;
                            string TOTAL_TAX_PRICE = itemNode.SelectSingleNode("TOTAL_TAX_PRICE").InnerText;

                            // Lines are matched by DocEntry and LineId; a LineId with no row
                            // updates nothing and raises no error.
                            strSql = @"UPDATE [@PELVIVIO_INV1] SET U_TaxAmount = {2},U_Amount= {3},U_AmountTotal = {4} Where DocEntry = {0} And LineId = {1}";
                            ddb.ExceuteNonQuery(string.Format(strSql, SqlNumber(INCOME_INVOICE_NUM), SqlNumber(INCOME_INVOICE_LINE_ID), SqlNumber(TAXES), SqlNumber(NO_TAX_AMOUNT), SqlNumber(TOTAL_TAX_PRICE)));
                        }
                    }
                    //红字发票，金税开红票成功。
                    else if (INVOICE_STATU == "2")
                    {
                        // Sets the record to status 'P', clears its Canceled flag and blanks the
                        // invoice fields on the linked ODRF rows; this branch writes no line
                        // amounts.
                        strSql = @"UPDATE [@PELVIVIO_OINV] 
                                SET U_Status = 'P',Canceled = 'N',U_InvoiceDate = GETDATE(),U_InvoiceNum = '{1}',U_InvoiceAmount = {2},U_Comments = '红字发票'                                    
                            Where DocEntry = {0}
                            UPDATE T2   
	                            SET T2.U_InvoiceAmount =''
                                    ,T2.U_InvoiceData = ''
                                    ,T2.U_Invoice = ''
                                    ,T2.U_InvoiceNO = ''
                            FROM [@PELVIVIO_OINV] T0
	                            INNER JOIN [@PELVIVIO_INV2] T1 ON T0.DocEntry = T1.DocEntry
	                            INNER JOIN ODRF T2 ON ((T1.U_Direction = 'I' And T2.ObjType = '13') Or (T1.U_Direction = 'O' And T2.ObjType = '18')) And T1.U_BaseEntry = T2.DocEntry
                            Where T0.DocEntry = {0}	";
                        ddb.ExceuteNonQuery(string.Format(strSql, SqlNumber(INCOME_INVOICE_NUM), SqlText(TAX_INVOICE_NUM), SqlNumber(TOTAL_MONEY)));
                    }
                    else
                    {
                        // In U_Comments, the right-hand U_InvoiceNum is read before the update, so
                        // the comment holds the previous number followed by the new one.
                        strSql = @"UPDATE [@PELVIVIO_OINV] 
                                SET U_Status = 'C',U_InvoiceDate = GETDATE(),U_InvoiceNum = '{1}',U_InvoiceAmount = {2} 
                                    ,U_Comments = U_InvoiceNum + ' 发票已作废，新发票号：' + '{1}'
                           Where DocEntry = {0}
                           UPDATE T2 
	                            SET T2.U_InvoiceAmount ={2}
                                    ,T2.U_InvoiceData = Getdate()
                                    ,T2.U_Invoice = T0.U_Invoice
                                    ,T2.U_InvoiceNO = '{1}'
                            FROM [@PELVIVIO_OINV] T0
	                            INNER JOIN [@PELVIVIO_INV2] T1 ON T0.DocEntry = T1.DocEntry
	                            INNER JOIN ODRF T2 ON ((T1.U_Direction = 'I' And T2.ObjType = '13') Or (T1.U_Direction = 'O' And T2.ObjType = '18')) And T1.U_BaseEntry = T2.DocEntry
                            Where T0.DocEntry = {0}	";
                        ddb.ExceuteNonQuery(string.Format(strSql, SqlNumber(INCOME_INVOICE_NUM), SqlText(TAX_INVOICE_NUM), SqlNumber(TOTAL_MONEY)));

                        // Line amounts are written exactly as in the status "0" branch.
                        foreach (XmlNode itemNode in returnXml.SelectNodes("//T_FPITEM_OUT[INCOME_INVOICE_NUM='" + INCOME_INVOICE_NUM + "']"))
                        {
                            string INCOME_INVOICE_LINE_ID = itemNode.SelectSingleNode("INCOME_INVOICE_LINE_ID").InnerText;
                            string TAXES = itemNode.SelectSingleNode("TAXES").InnerText;
                            string NO_TAX_AMOUNT = itemNode.SelectSingleNode("NO_TAX_AMOUNT").InnerText;
                            string TOTAL_TAX_PRICE = itemNode.SelectSingleNode("TOTAL_TAX_PRICE").InnerText;

                            strSql = @"UPDATE [@PELVIVIO_INV1] SET U_TaxAmount = {2},U_Amount= {3},U_AmountTotal = {4} Where DocEntry = {0} And LineId = {1}";
                            ddb.ExceuteNonQuery(string.Format(strSql, SqlNumber(INCOME_INVOICE_NUM), SqlNumber(INCOME_INVOICE_LINE_ID), SqlNumber(TAXES), SqlNumber(NO_TAX_AMOUNT), SqlNumber(TOTAL_TAX_PRICE)));
                        }
                    }

                }
                // This point is reached only when every header passed its check and every
                // statement ran, so all updates commit together.
                ddb.EndTranscation(TransactionOptions.Commit);
                ddb.CloseConnection();
                doc.SelectSingleNode("//CODE").InnerText = "0";
                doc.SelectSingleNode("//MESSAGE").InnerText = "successful";
                return doc.OuterXml;
            }
            catch (Exception ex)
            {
                // Any exception, including a missing node or a non-numeric value, rolls back all
                // updates and returns code 1 with the exception message.
                ddb.EndTranscation(TransactionOptions.Rollback);
                ddb.CloseConnection();
                doc.SelectSingleNode("//CODE").InnerText = "1";
                doc.SelectSingleNode("//MESSAGE").InnerText = ex.Message;
                return doc.OuterXml;
            }
        }

        private bool InvoiceExists(IDatabase db, string InvoiceNo)
        {
            int exists = Convert.ToInt32(db.ExceuteScalar("SELECT COUNT('A') FROM [@PELVIVIO_OINV] Where DocEntry = " + SqlNumber(InvoiceNo)));
            if (exists > 0)
                return true;
            else
                return false;
        }

        private static string SqlNumber(string value)
        {
            // Parses the text as an invariant-culture decimal and prints it back, so only a plain
            // number reaches the SQL: ' 1,234.50 ' becomes 1234.50. Non-numeric text throws
            // FormatException, and null throws at Trim.
            return decimal.Parse(value.Trim(), NumberStyles.Number, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture);
        }

        private static string SqlText(string value)
        {
            // Doubles each single quote so the value stays inside a '...' literal: a'b becomes
            // a''b.
            return value.Replace("'", "''");
        }

        /// <summary>
        /// 接收电子发票作废通知
        /// </summary>
        /// <param name="DeleteInvoiceXml"></param>
        /// <returns></returns>
        public string DeleteInvoice(string DeleteInvoiceXml)
        {
            // Uses the same result template as ReturnInvoice; here code 1 means missing input or
            // invalid XML, and code 2 an unknown record.
            string xmlFile = ConfigurationManager.AppSettings["TemplateFilePath"].ToString() + "\\ResultTemplate.xml";
            XmlDocument doc = new XmlDocument();
            doc.Load(xmlFile);
            // Null or empty input is answered before parsing or creating a database object.
            if (string.IsNullOrEmpty(DeleteInvoiceXml))
            {
                doc.SelectSingleNode("//CODE").InnerText = "1";
                doc.SelectSingleNode("//MESSAGE").InnerText = "INCOME_INVOICE_NUM 节点值不存在，请检查金税发送XML数据。";
                return doc.OuterXml;
            }
            XmlDocument returnXml = new XmlDocument();
            try
            {
                returnXml.LoadXml(DeleteInvoiceXml);
            }
            catch (Exception ex)
            {
                doc.SelectSingleNode("//CODE").InnerText = "1";
                doc.SelectSingleNode("//MESSAGE").InnerText = "传入的参数数据不是有效的XML格式字符串";
                return doc.OuterXml;
            }


            IDatabase ddb = DatabaseFactory.CreateDatabase();
            // This loop is not inside a try block, so its exceptions propagate to the calling web
            // method, which returns their text.
            ddb.BeginTransaction();
            // Each Item is checked and updated in turn; an input with no Item elements commits
            // nothing and reports success.
            foreach (XmlNode item in returnXml.SelectNodes("//Item"))
            {
                string otid = item.SelectSingleNode("INCOME_INVOICE_NUM").InnerText;

                if (string.IsNullOrEmpty(otid))
                {
                    // An empty number stops the whole message and rolls back the items already
                    // updated.
                    doc.SelectSingleNode("//CODE").InnerText = "1";
                    doc.SelectSingleNode("//MESSAGE").InnerText = "INCOME_INVOICE_NUM 节点值不存在，请检查金税发送XML数据。";
                    ddb.EndTranscation(TransactionOptions.Rollback);
                    ddb.CloseConnection();
                    return doc.OuterXml;
                }

                // This is the same count as InvoiceExists, done inline; a missing record answers
                // with code 2.
                int exists = Convert.ToInt32(ddb.ExceuteScalar("SELECT COUNT('A') FROM [@PELVIVIO_OINV] Where DocEntry = " + SqlNumber(otid)));
                if (exists <= 0)
                {
                    doc.SelectSingleNode("//CODE").InnerText = "2";
                    doc.SelectSingleNode("//MESSAGE").InnerText = otid + " 号码在SAP中不存在，不是有效的单据编码，请检查金税发送的XML数据。";
                    ddb.EndTranscation(TransactionOptions.Rollback);
                    ddb.CloseConnection();
                    return doc.OuterXml;
                }

                string ORDER_STATU = item.SelectSingleNode("ORDER_STATU").InnerText;
                // Only a record currently in status 'G' with an OCRD match moves to 'P'; any other
                // record is left unchanged without an error.
                string sql = @"UPDATE T0 SET T0.U_Status = 'P'
                                FROM [@PELVIVIO_OINV] T0 
                                    INNER JOIN OCRD T1 ON T0.U_CardCode = T1.CardCode
                                Where T0.U_Status = 'G' And T0.DocEntry = {0}";
                ddb.ExceuteNonQuery(string.Format(sql, SqlNumber(otid)));                
            }
            // Commits the status changes of all items together.
            ddb.EndTranscation(TransactionOptions.Commit);
            ddb.CloseConnection();
            doc.SelectSingleNode("//CODE").InnerText = "0";
            doc.SelectSingleNode("//MESSAGE").InnerText = "successful";
            return doc.OuterXml;
        }
    }
}
