/*
 * Exercises PrintClass.CrystalReportPrint on a small XML report file written by Report, with
 * parameters built by DocEntry. Preview is checked through the viewer form it opens, and print
 * through the exception raised by a parameter the report does not declare.
 */
using System;
using System.IO;
using System.Windows.Forms;
using CrystalReportPrintLibrary;
using Xunit;

public class PrintClassTests
{
    static string Report()
    {
        string file = Path.GetTempFileName();
        File.WriteAllText(file, "<Report Title=\"Delivery note\"><Parameter Name=\"DocEntry\"/><Query>SELECT 'Entry', @DocEntry</Query></Report>");
        return file;
    }

    static Parameter DocEntry(string value)
    {
        return new Parameter { ParameterName = "DocEntry", ParemeterValue = value };
    }

    [Fact]
    public void PreviewShowsTheReportInTheViewer()
    {
        string shown = null;
        EventHandler close = null;
        // Application.Idle fires only while a message loop runs, so the handler finds the viewer
        // while CrystalReportPrint is still showing it; unhooking first stops later idle events
        // from running it again.
        close = (s, e) =>
        {
            foreach (Form form in Application.OpenForms)
                if (form is CrystalReportPrintViewer && form.Visible)
                {
                    Application.Idle -= close;
                    shown = form.Controls[0].Text;
                    form.Close();
                    return;
                }
        };
        Application.Idle += close;

        new PrintClass().CrystalReportPrint(OperateType.Perview, Report(), new[] { DocEntry("12") });

        Assert.Contains("DocEntry = 12", shown);
        // The query row shows as its values joined by a tab.
        Assert.Contains("Entry\t12", shown);
    }

    [Fact]
    public void ParameterTheReportLacksStopsThePrint()
    {
        Parameter other = new Parameter { ParameterName = "CardCode", ParemeterValue = "C1" };
        Exception error = Assert.Throws<Exception>(() =>
            new PrintClass().CrystalReportPrint(OperateType.Print, Report(), new[] { DocEntry("12"), other }, "Office"));
        Assert.Contains("CardCode", error.Message);
    }
}
