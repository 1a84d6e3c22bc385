using System.Configuration;

namespace CrystalReportPrintLibrary
{
    /// <summary>
    /// The report database logon, read from the appSettings Server, DataBase, UserID and Password.
    /// </summary>
    public class LogonInfo
    {
        public string Server = ConfigurationManager.AppSettings["Server"];
        public string DataBase = ConfigurationManager.AppSettings["DataBase"];
        public string UserID = ConfigurationManager.AppSettings["UserID"];
        public string Password = ConfigurationManager.AppSettings["Password"];
    }
}
