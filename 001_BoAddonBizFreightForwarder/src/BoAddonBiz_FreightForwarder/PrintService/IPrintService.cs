namespace BoAddonBiz_FreightForwarder.PrintService
{
    using System.ServiceModel;
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [ServiceContractAttribute(ConfigurationName="PrintService.IPrintService")]
    public interface IPrintService
    {
        [OperationContractAttribute(Action="http://tempuri.org/IPrintService/PrintCommand", ReplyAction="http://tempuri.org/IPrintService/PrintCommandResponse")]
        bool PrintCommand(string FileName, string Parameter, string PrinterName, string UserName);

        [OperationContractAttribute(Action="http://tempuri.org/IPrintService/PrintCommandDefaultPrinter", ReplyAction="http://tempuri.org/IPrintService/PrintCommandDefaultPrinterResponse")]
        bool PrintCommandDefaultPrinter(string FileName, string Parameter, string UserName);
    }
}
