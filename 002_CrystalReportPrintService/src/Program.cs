using System;
using System.ServiceModel;

namespace CrystalReportPrintService
{
    static class Program
    {
        /// <summary>
        /// Hosts PrintService at the address of App.config until the input ends.
        /// </summary>
        static void Main()
        {
            using (ServiceHost host = new ServiceHost(typeof(PrintService)))
            {
                host.Open();
                Console.WriteLine("PrintService is listening at " + host.Description.Endpoints[0].Address);
                while (Console.ReadLine() != null) { }
            }
        }
    }
}
