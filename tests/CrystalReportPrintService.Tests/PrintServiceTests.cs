/*
 * Each test gets a fresh instance, so the constructor starts the print service under mono in its
 * own temporary folder holding Reports\Delivery.rpt and opens a WCF channel to it, and Dispose
 * stops it. Printed reads what a given printer produced.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.ServiceModel;
using System.Threading;
using CrystalReportPrintService;
using Xunit;

/// <summary>
/// Starts the print service program as its README start does, in a folder holding Reports\Delivery.rpt,
/// and calls it as a WCF client.
/// </summary>
public class PrintServiceTests : IDisposable
{
    readonly string folder = Path.Combine(Path.GetTempPath(), "printservice" + Guid.NewGuid().ToString("N"));
    readonly Process service;
    readonly IPrintService client;

    public PrintServiceTests()
    {
        Directory.CreateDirectory(Path.Combine(folder, "Reports"));
        File.WriteAllText(Path.Combine(folder, "Reports", "Delivery.rpt"), "<Report Title=\"Delivery note\"><Parameter Name=\"DocEntry\"/></Report>");
        ProcessStartInfo start = new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CrystalReportPrintService.exe") + "\"");
        start.WorkingDirectory = folder;
        start.UseShellExecute = false;
        start.RedirectStandardInput = true;
        start.RedirectStandardOutput = true;
        // MONO_IOMAP=all lets Mono resolve Windows-style paths such as Reports\Delivery.rpt on a
        // case-sensitive file system.
        start.EnvironmentVariables["MONO_IOMAP"] = "all";
        service = Process.Start(start);
        // Blocks until the service writes its first line, so no test calls it earlier.
        service.StandardOutput.ReadLine();
        client = new ChannelFactory<IPrintService>(new BasicHttpBinding(), "http://127.0.0.1:8733/PrintService").CreateChannel();
    }

    public void Dispose()
    {
        // Closing standard input is the stop signal; the wait allows ten seconds for exit.
        service.StandardInput.Close();
        service.WaitForExit(10000);
    }

    string Printed(string printer)
    {
        // A printer's output is read from its .txt file in the working folder; null means that
        // printer got nothing.
        string file = Path.Combine(folder, printer + ".txt");
        return File.Exists(file) ? File.ReadAllText(file) : null;
    }

    [Fact]
    public void DefaultPrinterPrintsTheReportWithItsDocEntry()
    {
        Assert.True(client.PrintCommandDefaultPrinter("Delivery.rpt", "12", "manager"));
        Assert.Contains("Delivery.rpt", Printed("Default"));
        Assert.Contains("DocEntry = 12", Printed("Default"));
    }

    [Fact]
    public void NamedPrinterGetsTheReport()
    {
        Assert.True(client.PrintCommand("Delivery.rpt", "7", "Office", "manager"));
        Assert.Contains("DocEntry = 7", Printed("Office"));
        Assert.Null(Printed("Default"));
    }

    [Fact]
    public void FileNameOutsideTheReportFolderIsRefused()
    {
        // x.rpt exists just outside Reports, so the false result comes from the ..\\ path, not
        // from a missing file.
        File.WriteAllText(Path.Combine(folder, "x.rpt"), "<Report><Parameter Name=\"DocEntry\"/></Report>");
        Assert.False(client.PrintCommandDefaultPrinter("..\\x.rpt", "12", "manager"));
        Assert.Null(Printed("Default"));
    }
}
