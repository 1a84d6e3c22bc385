// Stand-in for the report engine's ReportDocument (the engine is a renderer that can't be had here).
// A report file is a plain XML definition written for this stand-in:
//   <Report Title="..." Printer="saved printer"><Parameter Name="DocEntry"/>...<Query>SQL with @DocEntry</Query></Report>
// The query runs on the database that the logon names (the SQL Server stand-in's file).
// Printing writes the rendered text (header, parameter values, query rows) to a file named after the
// printer, in the folder of appSetting PrinterOutputPath (default: the current folder).
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data.Common;
using System.IO;
using System.Text;
using System.Xml;
using CrystalDecisions.Shared;

namespace CrystalDecisions.CrystalReports.Engine
{
    public class ReportDocument
    {
        private string fileName;
        private XmlDocument definition;
        private readonly Dictionary<string, object> values = new Dictionary<string, object>();

        public ReportDocument()
        {
            ParameterFields = new ParameterFields();
            PrintOptions = new PrintOptions();
            DataSourceConnections = new DataSourceConnections();
        }

        public ParameterFields ParameterFields { get; private set; }
        public PrintOptions PrintOptions { get; private set; }
        public DataSourceConnections DataSourceConnections { get; private set; }

        public void Load(string filename)
        {
            definition = new XmlDocument();
            definition.Load(filename);
            fileName = filename;
            foreach (XmlElement p in definition.SelectNodes("/Report/Parameter"))
                ParameterFields.Add(new ParameterField { Name = p.GetAttribute("Name") });
            PrintOptions.PrinterName = definition.DocumentElement.GetAttribute("Printer");
            DataSourceConnections.Add(new ConnectionInfo());
        }

        public void SetParameterValue(string name, object val)
        {
            if (!ParameterFields.Contains(name))
                throw new ArgumentException("Invalid parameter name: " + name);
            values[name] = val;
        }

        /// <summary>
        /// Unlike the engine, which prints only the pages from startPageN to endPageN (0 and 0 for
        /// all) and collates by the flag, this stub ignores collated and the page range and appends
        /// the whole rendered text once per copy.
        /// </summary>
        public void PrintToPrinter(int nCopies, bool collated, int startPageN, int endPageN)
        {
            string printer = string.IsNullOrEmpty(PrintOptions.PrinterName) ? "Default" : PrintOptions.PrinterName;
            string folder = ConfigurationManager.AppSettings["PrinterOutputPath"];
            string text = Render();
            for (int i = 0; i < nCopies; i++)
                File.AppendAllText(Path.Combine(string.IsNullOrEmpty(folder) ? "." : folder, printer + ".txt"), text, Encoding.UTF8);
        }

        public void Close()
        {
            definition = null;
            values.Clear();
        }

        public void Dispose()
        {
            Close();
        }

        internal string Render()
        {
            StringBuilder text = new StringBuilder();
            text.AppendLine("Report: " + Path.GetFileName(fileName) + "  " + definition.DocumentElement.GetAttribute("Title"));
            foreach (ParameterField p in ParameterFields)
            {
                object val;
                if (!values.TryGetValue(p.Name, out val))
                    throw new InvalidOperationException("Missing parameter value: " + p.Name);
                text.AppendLine(p.Name + " = " + val);
            }
            XmlNode query = definition.SelectSingleNode("/Report/Query");
            if (query != null)
                using (DbConnection connection = new SqlServer.SqlServerConnection("Data Source=" + ((ConnectionInfo)DataSourceConnections[0]).Database))
                {
                    connection.Open();
                    DbCommand command = connection.CreateCommand();
                    command.CommandText = query.InnerText;
                    foreach (KeyValuePair<string, object> val in values)
                    {
                        DbParameter parameter = command.CreateParameter();
                        parameter.ParameterName = "@" + val.Key;
                        parameter.Value = val.Value;
                        command.Parameters.Add(parameter);
                    }
                    using (DbDataReader rows = command.ExecuteReader())
                        while (rows.Read())
                        {
                            object[] row = new object[rows.FieldCount];
                            rows.GetValues(row);
                            text.AppendLine(string.Join("\t", row));
                        }
                }
            return text.ToString();
        }
    }

    public class PrintOptions
    {
        public string PrinterName { get; set; }
    }

    public class ParameterField
    {
        public string Name { get; set; }
    }

    public class ParameterFields : List<ParameterField>
    {
        internal bool Contains(string name)
        {
            return Exists(p => p.Name == name);
        }
    }
}

namespace CrystalDecisions.Shared
{
    public interface IConnectionInfo
    {
        void SetConnection(string server, string database, string user, string password);
    }

    public class DataSourceConnections : List<IConnectionInfo>
    {
    }

    internal class ConnectionInfo : IConnectionInfo
    {
        public string Server, Database, User, Password;

        public void SetConnection(string server, string database, string user, string password)
        {
            Server = server;
            Database = database;
            User = user;
            Password = password;
        }
    }
}

namespace CrystalDecisions.Windows.Forms
{
    /// <summary>Stand-in for the preview control: shows the rendered report as text.</summary>
    public class CrystalReportViewer : System.Windows.Forms.TextBox
    {
        public CrystalReportViewer()
        {
            Multiline = true;
            ReadOnly = true;
        }

        public object ReportSource
        {
            // Only a ReportDocument is taken here: a report file path, which the real viewer's
            // ReportSource also accepts, fails the cast, and the property has no getter.
            set { Text = ((CrystalDecisions.CrystalReports.Engine.ReportDocument)value).Render(); }
        }
    }
}
