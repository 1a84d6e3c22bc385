/*
 * Declares a WCF service contract with two report-printing operations: one takes a printer name,
 * one does not.
 */
using System.ServiceModel;

namespace CrystalReportPrintService
{
    [ServiceContract]
    public interface IPrintService
    {
       [OperationContract]
       bool PrintCommand(string FileName, string Parameter, string PrinterName, string UserName);

        [OperationContract]
       bool PrintCommandDefaultPrinter(string FileName, string Parameter, string UserName);

    }
}
