namespace BoAddonBiz_FreightForwarder.PrintService
{
    using System.ServiceModel;

    /// <summary>
    /// The print service's client; its endpoint (contract PrintService.IPrintService) is in the
    /// add-on's App.config.
    /// </summary>
    public class PrintServiceClient : ClientBase<IPrintService>, IPrintService
    {
        public bool PrintCommand(string FileName, string Parameter, string PrinterName, string UserName)
        {
            return Channel.PrintCommand(FileName, Parameter, PrinterName, UserName);
        }

        public bool PrintCommandDefaultPrinter(string FileName, string Parameter, string UserName)
        {
            return Channel.PrintCommandDefaultPrinter(FileName, Parameter, UserName);
        }
    }
}
