/*
 * Exposes the invoice export and the two reply handlers as ASMX web methods, each taking and
 * returning XML as plain strings. Each call creates a new Guid and prefixes it with its own label
 * to form the log key, so all entries of one call share a key. A fresh Invoices object does the
 * work, and the input, the result and an end marker are logged. An exception that escapes Invoices
 * is logged with status End and returned as ex.ToString() text instead of result XML, so callers
 * must handle both shapes.
 */
using System;
using System.ComponentModel;
using System.Web;
using System.Web.Services;
using Log;
using System.Security.Cryptography;

namespace TaxService
{
    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [ToolboxItem(false)]
    public class TaxService : System.Web.Services.WebService
    {

        /// <summary>
        /// ParameterXml is only written to the log; the export itself takes no input and returns
        /// the XML built by InvoicesXML.
        /// </summary>
        [WebMethod]
        public string GetInvoiceInfo(string ParameterXml)
        {
            Guid calTimeId = Guid.NewGuid();

            try
            {
                Logger.Writer("invoice" + calTimeId.ToString(), QueueStatus.Info, "访问接口：GetInvoicesInfo");
                Logger.Writer("invoice" + calTimeId.ToString(), QueueStatus.Info, "访问参数：" + ParameterXml);

               
                Invoices wo = new Invoices();
                string state = wo.InvoicesXML();
                Logger.Writer("invoice" + calTimeId.ToString(), QueueStatus.Info, state);
                Logger.Writer("invoice" + calTimeId.ToString(), QueueStatus.End, "接口访问结束");
                return state;
            }
            catch (Exception ex)
            {
                Logger.Writer("invoice" + calTimeId.ToString(), QueueStatus.End, ex);
                // The caller receives the exception text rather than XML, so a client that parses
                // the reply must allow for it.
                return ex.ToString();
            }
        }

        [WebMethod]
        public string ReturnInvoiceInfo(string ParameterXml)
        {
            Guid calTimeId = Guid.NewGuid();

            try
            {
                Logger.Writer("ReturnInvoiceInfo" + calTimeId.ToString(), QueueStatus.Info, "访问接口：ReturnInvoiceInfo");
                Logger.Writer("ReturnInvoiceInfo" + calTimeId.ToString(), QueueStatus.Info, "访问参数：" + ParameterXml);
                Invoices wo = new Invoices();
                // Malformed XML and missing records come back as result XML; only errors outside
                // ReturnInvoice's try blocks reach the catch here.
                string state = wo.ReturnInvoice(ParameterXml);
                Logger.Writer("ReturnInvoiceInfo" + calTimeId.ToString(), QueueStatus.Info, "返回结果：" + state);
                Logger.Writer("ReturnInvoiceInfo" + calTimeId.ToString(), QueueStatus.End, "接口访问结束");
                return state;
            }
            catch (Exception ex)
            {
                Logger.Writer("ReturnInvoiceInfo" + calTimeId.ToString(), QueueStatus.End, ex);
                return ex.ToString();
            }
        }

        [WebMethod]
        public string DeleteInvoiceInfo(string ParameterXml)
        {
            Guid calTimeId = Guid.NewGuid();

            try
            {
                Logger.Writer("DeleteInvoiceInfo" + calTimeId.ToString(), QueueStatus.Info, "访问接口：DeleteInvoiceInfo");
                Logger.Writer("DeleteInvoiceInfo" + calTimeId.ToString(), QueueStatus.Info, "访问参数：" + ParameterXml);
                Invoices wo = new Invoices();
                // Exceptions thrown inside DeleteInvoice's item loop are not caught there and end
                // up in this catch.
                string state = wo.DeleteInvoice(ParameterXml);
                Logger.Writer("DeleteInvoiceInfo" + calTimeId.ToString(), QueueStatus.Info, "返回结果：" + state);
                Logger.Writer("DeleteInvoiceInfo" + calTimeId.ToString(), QueueStatus.End, "接口访问结束");
                return state;
            }
            catch (Exception ex)
            {
                Logger.Writer("DeleteInvoiceInfo" + calTimeId.ToString(), QueueStatus.End, ex);
                return ex.ToString();
            }
        }
    }
}
