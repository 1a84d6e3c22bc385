/*
 * Static helpers reformat XML and read Excel workbooks through OLE DB, and a generic class wraps
 * XmlSerializer. ExcelToDataTable and GetSheetNames both take a connection string from
 * GetConnectionString based on the file extension, insert the path, and return an empty result if
 * the file does not exist. ObjectToXML converts between its type parameter and an XML string,
 * mapping null or empty input to null or the type's default.
 */
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;
using System.IO;
using System.Text;
using System.Xml;

namespace SAPBoAddonUI
{
    public class Utilities
    {
        public static string FormatXml(string inputXml)
        {

            var document = new XmlDocument();
            // Setting the resolver to null stops Load from fetching any external DTDs or entities
            // that the input refers to.
            document.XmlResolver = null;
            document.Load(new StringReader(inputXml));
            var builder = new StringBuilder();
            // Saving through an XmlTextWriter with Indented formatting rewrites the document with
            // line breaks and nested indentation. The using block flushes the writer before the
            // builder is read.
            using (var writer = new XmlTextWriter(new StringWriter(builder)))
            {
                writer.Formatting = System.Xml.Formatting.Indented;
                document.Save(writer);
            }
            return builder.ToString();
        }

        public static DataTable ExcelToDataTable(string fileName, string SheetName)
        {
            string connectionString = GetConnectionString(fileName);
            string sqlStatement = "select * from [{0}]";

            DataTable dataTable = new DataTable();
            if (File.Exists(fileName))
            {
                using (var connection = new OleDbConnection(string.Format(connectionString, fileName)))
                {
                    connection.Open();
                    // A closing bracket is doubled so the sheet name stays inside the bracket
                    // quotes; for example, Data]1 becomes [Data]]1].
                    string safeSheetName = SheetName == null ? null : SheetName.Replace("]", "]]");
                    var dataAdapter = new OleDbDataAdapter(string.Format(sqlStatement, safeSheetName), connection);
                    dataAdapter.Fill(dataTable);
                    dataTable.TableName = SheetName;
                }
            }
            return dataTable;
        }

        public static List<string> GetSheetNames(string fileName)
        {
            string connectionString = GetConnectionString(fileName);
            DataTable dataTable = new DataTable();
            List<string> Sheets = new List<string>();
            if (File.Exists(fileName))
            {
                using (var connection = new OleDbConnection(string.Format(connectionString, fileName)))
                {
                    connection.Open();

                    // The Tables schema returns one row for each table the provider exposes, and
                    // only its TABLE_NAME is kept.
                    dataTable = connection.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, null);
                    foreach (DataRow item in dataTable.Rows)
                    {
                        Sheets.Add(item["TABLE_NAME"].ToString());
                    }
                }
            }
            return Sheets;
        }

        private static string GetConnectionString(string fileName)
        {
            string connectionString;
            // Only names ending in xls get the Jet 4.0 provider, and every other extension, such
            // as xlsx, goes to ACE 12.0. HDR=NO treats the first row as data rather than headers,
            // and IMEX=1 reads mixed-type columns as text.
            if (fileName.EndsWith("xls", System.StringComparison.InvariantCultureIgnoreCase))
            {
                connectionString = "Provider=Microsoft.Jet.OLEDB.4.0;" + "Data Source= {0};" + "Extended Properties='Excel 8.0;HDR=NO;IMEX=1'";
            }
            else
            {
                connectionString =
                "Provider=Microsoft.ACE.OLEDB.12.0;" + "Data Source= {0};" + "Extended Properties='Excel 12.0 Xml;HDR=NO;IMEX=1'";
            }
            return connectionString;
        }
    }

    public class ObjectToXML<ObjectType>
    {
        public string FromObjectToXML(ObjectType obj)
        {
            if (obj == null) return null;

            // The serializer is built from the runtime type, so a derived instance is written with
            // its own members.
            System.Xml.Serialization.XmlSerializer ser =
                new System.Xml.Serialization.XmlSerializer(obj.GetType());

            StringBuilder sb = new StringBuilder();
            StringWriter writer = new StringWriter(sb);
            ser.Serialize(writer, obj);

            string s = sb.ToString();
            return s;
        }

        public ObjectType FromXMLToObject(string s)
        {
            if (s == "" || s == null) return default(ObjectType);

            StringReader stream = new StringReader(s);
            // Unlike FromObjectToXML, deserialization uses the declared type parameter, so the XML
            // root must match ObjectType.
            System.Xml.Serialization.XmlSerializer ser =
                new System.Xml.Serialization.XmlSerializer(typeof(ObjectType));
            ObjectType obj = (ObjectType)ser.Deserialize(stream);
            return obj;
        }

    }
}
