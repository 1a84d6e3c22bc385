/*
 * Builds a temporary tax service site. The constructor copies the service files from the
 * 006_TaxService source folder and the built assemblies into a new folder, points Web.config at a
 * new company.db, creates the invoice tables, then starts AspNetHost.exe under mono on a free
 * loopback port. Call posts SOAP requests to that host, Sql and Value run statements on the same
 * database, and Dispose stops the host and deletes the folder.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Security;
using System.Xml;
using SqlServer;

namespace TaxService.Tests
{
    /// <summary>
    /// A copy of the 006 folder on a new database, served by the ASP.NET host on a free loopback
    /// port; SOAP 1.1 calls to TaxService.asmx and SQL on the database.
    /// </summary>
    public sealed class TaxServiceSite : IDisposable
    {
        /// <summary>
        /// Runs as one batch through Sql. The ALTER TABLE steps and the OCRD insert need ODRF and
        /// OCRD to exist already in that database, and C001 is the card code the test invoices use.
        /// </summary>
        private const string Tables = @"
            CREATE TABLE [@PELVIVIO_OINV] (DocEntry INT PRIMARY KEY, Canceled CHAR(1), U_ApplyDate DATETIME, U_CardCode NVARCHAR(15), U_CardName NVARCHAR(100),
                U_Invoice NVARCHAR(100), U_Remarks NVARCHAR(254), U_InvoiceTaxType CHAR(1), U_TaxpayerNo NVARCHAR(50), U_TaxpayerAddress NVARCHAR(100),
                U_TaxpayerBank NVARCHAR(100), U_TaxpayerCardNo NVARCHAR(50), U_InvCurr NVARCHAR(3), U_Status CHAR(1), U_Rate NUMERIC(19,6),
                U_InvoiceDate DATETIME, U_InvoiceNum NVARCHAR(50), U_InvoiceAmount NUMERIC(19,6), U_Comments NVARCHAR(254))
            CREATE TABLE [@PELVIVIO_INV1] (DocEntry INT, LineId INT, U_CargoCode NVARCHAR(20), U_CargoName NVARCHAR(100), U_Unit NVARCHAR(10), U_Stlye NVARCHAR(50),
                U_Quantity NUMERIC(19,6), U_Price NUMERIC(19,6), U_Rate NUMERIC(19,6), U_TaxAmount NUMERIC(19,6), U_Amount NUMERIC(19,6), U_AmountTotal NUMERIC(19,6))
            CREATE TABLE [@PELVIVIO_INV2] (DocEntry INT, LineId INT, U_Direction CHAR(1), U_BaseEntry INT)
            ALTER TABLE ODRF ADD U_InvoiceAmount NUMERIC(19,6)
            ALTER TABLE ODRF ADD U_InvoiceData DATETIME
            ALTER TABLE ODRF ADD U_Invoice NVARCHAR(100)
            ALTER TABLE ODRF ADD U_InvoiceNO NVARCHAR(50)
            INSERT INTO OCRD (CardCode, CardName, ShipType) VALUES ('C001', 'Customer', 1)";

        private readonly string folder = Path.Combine(Path.GetTempPath(), "TaxService.Tests." + Guid.NewGuid().ToString("N"));
        private readonly Process host;
        private readonly string url;

        public TaxServiceSite()
        {
            string source = AppDomain.CurrentDomain.BaseDirectory;
            string src = source;
            while (!File.Exists(Path.Combine(src, "EnterpriseApplications.sln"))) src = Path.GetDirectoryName(src);
            src = Path.Combine(src, "006_TaxService", "src");

            Directory.CreateDirectory(Path.Combine(folder, "bin"));
            Directory.CreateDirectory(InvoiceFolder);
            foreach (string file in new[] { "TaxService.asmx", "Web.config", "InvoiceTemplate.xml", "ResultTemplate.xml" })
                File.Copy(Path.Combine(src, file), Path.Combine(folder, file));
            // The assemblies go into bin, the folder ASP.NET loads a site's assemblies from.
            foreach (string file in new[] { "TaxService.dll", "Log.dll", "SqlServer.dll" })
                File.Copy(Path.Combine(source, file), Path.Combine(folder, "bin", file));
            var config = new XmlDocument();
            config.Load(Path.Combine(folder, "Web.config"));
            // The connection string is replaced before the host starts, so the service, Sql and
            // Value all use company.db.
            config.SelectSingleNode("//connectionStrings/add[@name='CompanyDatabase']/@connectionString").Value = ConnectionString;
            config.Save(Path.Combine(folder, "Web.config"));
            Sql(Tables);

            // Port 0 makes the system pick a free port, which is read and then released for the
            // host to bind.
            var free = new TcpListener(IPAddress.Loopback, 0);
            free.Start();
            url = "http://127.0.0.1:" + ((IPEndPoint)free.LocalEndpoint).Port + "/TaxService.asmx";
            free.Stop();
            var start = new ProcessStartInfo("mono", "\"" + Path.Combine(source, "AspNetHost.exe") + "\" \"" + folder + "\" " + new Uri(url).Port)
            {
                UseShellExecute = false,
                RedirectStandardOutput = true
            };
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            host = Process.Start(start);
            host.StandardOutput.ReadLine();
        }

        public string InvoiceFolder { get { return Path.Combine(folder, "Invoices"); } }

        private string ConnectionString { get { return "Data Source=" + Path.Combine(folder, "company.db"); } }

        /// <summary>Calls a web method of the service with its one parameter; its string result.</summary>
        public string Call(string method, string parameterXml)
        {
            var request = (HttpWebRequest)WebRequest.Create(url);
            request.Method = "POST";
            request.ContentType = "text/xml; charset=utf-8";
            request.Headers.Add("SOAPAction", "\"http://tempuri.org/" + method + "\"");
            request.Timeout = 120000;
            // SecurityElement.Escape turns <, >, & and quotes into entities, so parameterXml
            // travels as the text of ParameterXml: <ROOT> is sent as &lt;ROOT&gt;.
            string envelope = "<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"><soap:Body>"
                + "<" + method + " xmlns=\"http://tempuri.org/\"><ParameterXml>" + SecurityElement.Escape(parameterXml) + "</ParameterXml></" + method + ">"
                + "</soap:Body></soap:Envelope>";
            using (var writer = new StreamWriter(request.GetRequestStream()))
                writer.Write(envelope);
            var answer = new XmlDocument();
            using (WebResponse response = request.GetResponse())
                answer.Load(response.GetResponseStream());
            // The result element is matched by local name, whatever its namespace, and InnerText
            // gives back the returned string unescaped. An HTTP error status makes GetResponse
            // throw a WebException.
            return answer.SelectSingleNode("//*[local-name()='" + method + "Result']").InnerText;
        }

        public void Sql(string sql)
        {
            using (var connection = new SqlServerConnection(ConnectionString))
            {
                connection.Open();
                using (var command = new SqlServerCommand(sql, connection))
                    command.ExecuteNonQuery();
            }
        }

        public string Value(string sql)
        {
            using (var connection = new SqlServerConnection(ConnectionString))
            {
                connection.Open();
                using (var command = new SqlServerCommand(sql, connection))
                    return Convert.ToString(command.ExecuteScalar(), System.Globalization.CultureInfo.InvariantCulture);
            }
        }

        public void Dispose()
        {
            // Kill throws on an exited process, hence the check; the host must have exited before
            // the folder holding its files is deleted.
            if (!host.HasExited) host.Kill();
            host.WaitForExit();
            Directory.Delete(folder, true);
        }
    }
}
