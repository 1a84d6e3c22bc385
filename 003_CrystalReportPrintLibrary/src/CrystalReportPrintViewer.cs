using System;
using System.Windows.Forms;
using CrystalDecisions.CrystalReports.Engine;
using CrystalDecisions.Windows.Forms;

namespace CrystalReportPrintLibrary
{
    /// <summary>
    /// The preview window: shows orpt in a report viewer.
    /// </summary>
    public class CrystalReportPrintViewer : Form
    {
        public ReportDocument orpt;
        private CrystalReportViewer crystalReportViewer = new CrystalReportViewer();

        public CrystalReportPrintViewer()
        {
            crystalReportViewer.Dock = DockStyle.Fill;
            Controls.Add(crystalReportViewer);
            WindowState = FormWindowState.Maximized;
            Load += new EventHandler(CrystalReportPrintViewer_Load);
        }

        private void CrystalReportPrintViewer_Load(object sender, EventArgs e)
        {
            crystalReportViewer.ReportSource = orpt;
        }
    }
}
