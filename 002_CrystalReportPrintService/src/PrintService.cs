/*
 * Implements the print contract by printing a report file from the folder set in the FilePath app
 * setting. Both operations pass the caller's Parameter as a single report parameter named
 * DocEntry. They check the path, log the request, call PrintClass.CrystalReportPrint with
 * OperateType.Print, then log success. Any exception is logged and returned as false. The
 * default-printer operation passes null in place of a printer name.
 */
using CrystalReportPrintLibrary;
using Log;
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;

namespace CrystalReportPrintService
{
    public class PrintService : IPrintService
    {
        /// <summary>
        /// Joins folder and file name, and rejects names that resolve outside the folder. For
        /// example, base "C:\Reports" with "..\x.rpt" gives root "C:\Reports\" and full "C:\x.rpt",
        /// which lacks that prefix, so ArgumentException is thrown.
        /// </summary>
        private static string ResolveReportPath(string baseFolder, string fileName)
        {
            string path = baseFolder + "\\" + fileName;
            string root = Path.GetFullPath((baseFolder + "\\").Replace('\\', Path.DirectorySeparatorChar));
            // The trailing separator stops a sibling such as "C:\ReportsOld\a.rpt" from passing
            // the prefix test.
            if (!root.EndsWith(Path.DirectorySeparatorChar.ToString()))
                root += Path.DirectorySeparatorChar;
            string full = Path.GetFullPath(path.Replace('\\', Path.DirectorySeparatorChar));
            if (!full.StartsWith(root, StringComparison.OrdinalIgnoreCase))
                throw new ArgumentException("FileName");
            // Returns the joined string as built, not the normalized full path.
            return path;
        }

        public bool PrintCommandDefaultPrinter(string FileName, string Parameter, string UserName)
        {
            try
            {
                PrintClass CPClass = new PrintClass();
                IList<CrystalReportPrintLibrary.Parameter> plist = new List<CrystalReportPrintLibrary.Parameter>();
                CrystalReportPrintLibrary.Parameter p = new Parameter();
                p.ParameterName = "DocEntry";
                p.ParemeterValue = Parameter;
                plist.Add(p);
                string FilePath = ConfigurationManager.AppSettings["FilePath"];
                // A rejected name throws here, before anything is logged or printed, and ends in
                // the catch below.
                FilePath = ResolveReportPath(FilePath, FileName);
                Logger.Writer(UserName + "  报表文件：" + FilePath + " ; 参数：" + Parameter);
                CPClass.CrystalReportPrint(OperateType.Print, FilePath, plist, null);
                Logger.Writer(UserName + "  sucessful");
                return true;
            }
            catch (Exception ex)
            {
                Logger.Writer(ex);
                // False covers both a rejected file name and a failed print.
                return false;
            }
        }
        public bool PrintCommand(string FileName, string Parameter, string PrinterName, string UserName)
        {
            try
            {
                PrintClass CPClass = new PrintClass();
                IList<CrystalReportPrintLibrary.Parameter> plist = new List<CrystalReportPrintLibrary.Parameter>();
                CrystalReportPrintLibrary.Parameter p = new Parameter();
                p.ParameterName = "DocEntry";
                p.ParemeterValue = Parameter;
                plist.Add(p);
                string FilePath = ConfigurationManager.AppSettings["FilePath"];
                FilePath = ResolveReportPath(FilePath, FileName);
                Logger.Writer(UserName + "  报表文件：" + FilePath + " ; 参数：" + Parameter + " ； 打印机：" + PrinterName);
                CPClass.CrystalReportPrint(OperateType.Print, FilePath, plist, PrinterName);
                Logger.Writer(UserName + "  sucessful");
                return true;

            }
            catch (Exception ex)
            {
                Logger.Writer(ex);
                return false;
            }
        }
    }
}
