/*
 * Calls the tax service's web methods through TaxServiceSite and checks both the XML they return
 * and the rows they change. IClassFixture gives all tests in the class one site and one database,
 * so each test inserts rows under its own DocEntry numbers. GetInvoiceInfo sends invoices and
 * marks them G. ReturnInvoiceInfo writes tax invoice numbers and amounts back to invoices, their
 * lines and linked ODRF rows. DeleteInvoiceInfo sets sent invoices back to P. Bad or unknown input
 * is answered with a nonzero CODE.
 */
using System.IO;
using System.Linq;
using System.Xml;
using Xunit;

namespace TaxService.Tests
{
    public class TaxServiceTests : IClassFixture<TaxServiceSite>
    {
        private readonly TaxServiceSite site;

        public TaxServiceTests(TaxServiceSite site)
        {
            this.site = site;
        }

        private static XmlDocument Xml(string text)
        {
            var doc = new XmlDocument();
            doc.LoadXml(text);
            return doc;
        }

        [Fact]
        public void GetInvoiceInfo_SendsOpenAndCancelledInvoicesWithLinesAndMarksThemSent()
        {
            // 101 is open and not canceled, 102 is canceled with status Q, and 103 is not canceled
            // with status C; 101 and 102 each have one line.
            site.Sql(@"INSERT INTO [@PELVIVIO_OINV] (DocEntry, Canceled, U_ApplyDate, U_CardCode, U_CardName, U_Invoice, U_InvoiceTaxType, U_InvCurr, U_Status, U_Rate)
                       VALUES (101, 'N', '2024-03-01', 'C001', 'Customer', 'Title A', 'P', 'RMB', 'O', 1)
                       INSERT INTO [@PELVIVIO_OINV] (DocEntry, Canceled, U_CardCode, U_Status) VALUES (102, 'Y', 'C001', 'Q')
                       INSERT INTO [@PELVIVIO_OINV] (DocEntry, Canceled, U_CardCode, U_Status) VALUES (103, 'N', 'C001', 'C')
                       INSERT INTO [@PELVIVIO_INV1] (DocEntry, LineId, U_CargoCode, U_Quantity, U_Price) VALUES (101, 1, 'FRT', 2, 50)
                       INSERT INTO [@PELVIVIO_INV1] (DocEntry, LineId, U_CargoCode, U_Quantity, U_Price, U_TaxAmount) VALUES (102, 1, 'FRT', 3, 10, 1.8)");

            XmlDocument sent = Xml(site.Call("GetInvoiceInfo", ""));

            // A canceled invoice is sent with IS_RED 1 and its quantity negated: 102's 3 comes
            // back as -3, while 101's stays 2. Tax type P is sent as the CUSTOM_TYPE text checked
            // here.
            Assert.Equal("0", sent.SelectSingleNode("//T_FPHDR_OUT[INCOME_INVOICE_NUM='101']/IS_RED").InnerText);
            Assert.Equal("一般纳税人", sent.SelectSingleNode("//T_FPHDR_OUT[INCOME_INVOICE_NUM='101']/CUSTOM_TYPE").InnerText);
            Assert.Equal("1", sent.SelectSingleNode("//T_FPHDR_OUT[INCOME_INVOICE_NUM='102']/IS_RED").InnerText);
            // Status C keeps 103 out even though it is not canceled.
            Assert.Null(sent.SelectSingleNode("//T_FPHDR_OUT[INCOME_INVOICE_NUM='103']"));
            Assert.Equal("2", sent.SelectSingleNode("//T_FPITEM_OUT[INCOME_INVOICE_NUM='101']/QUANTITY").InnerText);
            Assert.Equal("-3", sent.SelectSingleNode("//T_FPITEM_OUT[INCOME_INVOICE_NUM='102']/QUANTITY").InnerText);
            // Both sent invoices become status G, and the message is also written as a file into
            // InvoiceFolder.
            Assert.Equal("G", site.Value("SELECT U_Status FROM [@PELVIVIO_OINV] WHERE DocEntry = 101"));
            Assert.Equal("G", site.Value("SELECT U_Status FROM [@PELVIVIO_OINV] WHERE DocEntry = 102"));
            Assert.Contains(Directory.GetFiles(site.InvoiceFolder), f => File.ReadAllText(f).Contains("<INCOME_INVOICE_NUM>101</INCOME_INVOICE_NUM>"));

            // With 101 and 102 now G, a second call returns ROOT holding only the no-invoice text.
            Assert.Equal("<ROOT>没有发票信息</ROOT>", site.Call("GetInvoiceInfo", ""));
        }

        [Fact]
        public void ReturnInvoiceInfo_WritesEachInvoicesNumbersAndAmountsBack()
        {
            // 201 has two lines and an INV2 row linking ODRF entry 21. Canceled 202 already
            // carries OLD202 and links ODRF 22, which holds the same number.
            site.Sql(@"INSERT INTO [@PELVIVIO_OINV] (DocEntry, Canceled, U_CardCode, U_Invoice, U_Status) VALUES (201, 'N', 'C001', 'Title B', 'G')
                       INSERT INTO [@PELVIVIO_OINV] (DocEntry, Canceled, U_CardCode, U_Status, U_InvoiceNum) VALUES (202, 'Y', 'C001', 'G', 'OLD202')
                       INSERT INTO [@PELVIVIO_INV1] (DocEntry, LineId, U_Quantity) VALUES (201, 1, 1)
                       INSERT INTO [@PELVIVIO_INV1] (DocEntry, LineId, U_Quantity) VALUES (201, 2, 1)
                       INSERT INTO [@PELVIVIO_INV2] (DocEntry, LineId, U_Direction, U_BaseEntry) VALUES (201, 1, 'I', 21)
                       INSERT INTO [@PELVIVIO_INV2] (DocEntry, LineId, U_Direction, U_BaseEntry) VALUES (202, 1, 'I', 22)
                       INSERT INTO ODRF (DocEntry, ObjType, DocTotal) VALUES (21, '13', 106)
                       INSERT INTO ODRF (DocEntry, ObjType, DocTotal, U_InvoiceNO, U_InvoiceAmount) VALUES (22, '13', 50, 'OLD202', 50)");
            // 201's line totals add up to its header total, 74.2 + 31.8 = 106; 202 has
            // INVOICE_STATU 2 and a negative TOTAL_MONEY.
            const string message = @"<ROOT>
                <T_FPHDR_OUT><INCOME_INVOICE_NUM>201</INCOME_INVOICE_NUM><TAX_INVOICE_NUM>TX201</TAX_INVOICE_NUM><TOTAL_MONEY>106</TOTAL_MONEY><INVOICE_STATU>0</INVOICE_STATU></T_FPHDR_OUT>
                <T_FPITEM_OUT><INCOME_INVOICE_NUM>201</INCOME_INVOICE_NUM><INCOME_INVOICE_LINE_ID>1</INCOME_INVOICE_LINE_ID><TAXES>4.2</TAXES><NO_TAX_AMOUNT>70</NO_TAX_AMOUNT><TOTAL_TAX_PRICE>74.2</TOTAL_TAX_PRICE></T_FPITEM_OUT>
                <T_FPITEM_OUT><INCOME_INVOICE_NUM>201</INCOME_INVOICE_NUM><INCOME_INVOICE_LINE_ID>2</INCOME_INVOICE_LINE_ID><TAXES>1.8</TAXES><NO_TAX_AMOUNT>30</NO_TAX_AMOUNT><TOTAL_TAX_PRICE>31.8</TOTAL_TAX_PRICE></T_FPITEM_OUT>
                <T_FPHDR_OUT><INCOME_INVOICE_NUM>202</INCOME_INVOICE_NUM><TAX_INVOICE_NUM>TX202</TAX_INVOICE_NUM><TOTAL_MONEY>-50</TOTAL_MONEY><INVOICE_STATU>2</INVOICE_STATU></T_FPHDR_OUT>
                </ROOT>";

            XmlDocument result = Xml(site.Call("ReturnInvoiceInfo", message));

            Assert.Equal("0", result.SelectSingleNode("//CODE").InnerText);
            // A + join gives NULL if any part is NULL, so ISNULL turns 201's missing comment into
            // '' and the row reads C|TX201|106|.
            Assert.Equal("C|TX201|106|", site.Value("SELECT U_Status + '|' + U_InvoiceNum + '|' + CONVERT(varchar(20), U_InvoiceAmount) + '|' + ISNULL(U_Comments, '') FROM [@PELVIVIO_OINV] WHERE DocEntry = 201"));
            // Each message line's TAXES, NO_TAX_AMOUNT and TOTAL_TAX_PRICE land in U_TaxAmount,
            // U_Amount and U_AmountTotal of the line with the same LineId.
            Assert.Equal("4.2|70|74.2", site.Value("SELECT CONVERT(varchar(20), U_TaxAmount) + '|' + CONVERT(varchar(20), U_Amount) + '|' + CONVERT(varchar(20), U_AmountTotal) FROM [@PELVIVIO_INV1] WHERE DocEntry = 201 AND LineId = 1"));
            Assert.Equal("1.8|30|31.8", site.Value("SELECT CONVERT(varchar(20), U_TaxAmount) + '|' + CONVERT(varchar(20), U_Amount) + '|' + CONVERT(varchar(20), U_AmountTotal) FROM [@PELVIVIO_INV1] WHERE DocEntry = 201 AND LineId = 2"));
            // ODRF 21 gets the tax number and total, and U_Invoice copies the header's Title B.
            Assert.Equal("TX201|106|Title B", site.Value("SELECT U_InvoiceNO + '|' + CONVERT(varchar(20), U_InvoiceAmount) + '|' + U_Invoice FROM ODRF WHERE DocEntry = 21"));
            // Status 2 returns canceled 202 to status P with Canceled N, stores TX202 and puts the
            // fixed text in U_Comments.
            Assert.Equal("P|N|TX202|红字发票", site.Value("SELECT U_Status + '|' + Canceled + '|' + U_InvoiceNum + '|' + U_Comments FROM [@PELVIVIO_OINV] WHERE DocEntry = 202"));
            // OLD202 is cleared on ODRF 22; Value gives '' for NULL and for an empty string alike.
            Assert.Equal("", site.Value("SELECT U_InvoiceNO FROM ODRF WHERE DocEntry = 22"));
        }

        [Fact]
        public void ReturnInvoiceInfo_UnknownInvoice_Code1()
        {
            XmlDocument result = Xml(site.Call("ReturnInvoiceInfo",
                "<ROOT><T_FPHDR_OUT><INCOME_INVOICE_NUM>999</INCOME_INVOICE_NUM><TAX_INVOICE_NUM>TX</TAX_INVOICE_NUM><TOTAL_MONEY>1</TOTAL_MONEY><INVOICE_STATU>0</INVOICE_STATU></T_FPHDR_OUT></ROOT>"));

            // Unknown invoice 999 gives CODE 1, with a message that opens with its number.
            Assert.Equal("1", result.SelectSingleNode("//CODE").InnerText);
            Assert.StartsWith("999 发票号码不是SAP中有效的单据", result.SelectSingleNode("//MESSAGE").InnerText);
        }

        [Fact]
        public void ReturnInvoiceInfo_InvalidXml_Code1()
        {
            XmlDocument result = Xml(site.Call("ReturnInvoiceInfo", "not xml"));

            // Text that is not XML also gives CODE 1, with a fixed message.
            Assert.Equal("1", result.SelectSingleNode("//CODE").InnerText);
            Assert.Equal("传入的参数数据不是有效的XML格式字符串", result.SelectSingleNode("//MESSAGE").InnerText);
        }

        [Fact]
        public void DeleteInvoiceInfo_SetsSentInvoiceBackToP()
        {
            // Both invoices start at G, the status GetInvoiceInfo leaves sent invoices in.
            site.Sql("INSERT INTO [@PELVIVIO_OINV] (DocEntry, Canceled, U_CardCode, U_Status) VALUES (401, 'N', 'C001', 'G'), (402, 'N', 'C001', 'G')");

            XmlDocument result = Xml(site.Call("DeleteInvoiceInfo", "<ROOT><Item><INCOME_INVOICE_NUM>401</INCOME_INVOICE_NUM><ORDER_STATU>1</ORDER_STATU></Item>"
                + "<Item><INCOME_INVOICE_NUM>402</INCOME_INVOICE_NUM><ORDER_STATU>1</ORDER_STATU></Item></ROOT>"));

            Assert.Equal("0", result.SelectSingleNode("//CODE").InnerText);
            Assert.Equal("P", site.Value("SELECT U_Status FROM [@PELVIVIO_OINV] WHERE DocEntry = 401"));
            Assert.Equal("P", site.Value("SELECT U_Status FROM [@PELVIVIO_OINV] WHERE DocEntry = 402"));
        }

        [Fact]
        public void DeleteInvoiceInfo_UnknownNumber_Code2()
        {
            XmlDocument result = Xml(site.Call("DeleteInvoiceInfo", "<ROOT><Item><INCOME_INVOICE_NUM>998</INCOME_INVOICE_NUM><ORDER_STATU>1</ORDER_STATU></Item></ROOT>"));

            // An unknown number gives CODE 2 here, where ReturnInvoiceInfo uses 1.
            Assert.Equal("2", result.SelectSingleNode("//CODE").InnerText);
        }

        [Fact]
        public void DeleteInvoiceInfo_EmptyParameter_Code1()
        {
            Assert.Equal("1", Xml(site.Call("DeleteInvoiceInfo", "")).SelectSingleNode("//CODE").InnerText);
        }
    }
}
