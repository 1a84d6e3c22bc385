/*
 * Prints or previews a Crystal Reports template. It loads the file, points the report's first data
 * source connection at the login details from LogonInfo, and sets each caller-supplied parameter
 * after checking that the report declares it. It then either prints one copy or shows the report
 * modally in a viewer form. The ReportDocument is closed and disposed in every outcome.
 */
using System;
using System.Windows.Forms;
using System.Collections.Generic;
using CrystalDecisions.CrystalReports.Engine;
using CrystalDecisions.Shared;

namespace CrystalReportPrintLibrary
{
    public class PrintClass
    {
        public void CrystalReportPrint(OperateType oOperateType, string FileName, IList<Parameter> oParameters, string PrinterName=null)
        {
            //新建报表文档
            ReportDocument orpt = new ReportDocument();
            try
            {
                #region 读取报表模板
                if (string.IsNullOrEmpty(FileName))
                    throw new Exception("文件路径有问题！");
                orpt.Load(FileName);
                Log.Logger.Writer(FileName + " 报表加载成功！");
                #endregion

                #region 连接数据库，并连接报表数据库
                //通过LogOnInfo类的对象存储数据库的登录信息
                LogonInfo oLogOnInfo = new LogonInfo();
                //调用自定义函数ConnectLogon
                orpt = ConnectLogon(orpt, oLogOnInfo);
                Log.Logger.Writer("数据库连接成功！");
                #endregion

                #region 输入报表参数
                // Each supplied name must equal a report parameter name exactly. The first unknown
                // name throws before anything prints, so no output is produced.
                foreach (Parameter oParameter in oParameters)
                {
                    bool IsExist = false;
                    for (int i = 0; i < orpt.ParameterFields.Count; i++)
                    {
                        if (orpt.ParameterFields[i].Name == oParameter.ParameterName)
                        {
                            IsExist = true;
                            break;
                        }
                    }
                    if (IsExist)
                        orpt.SetParameterValue(oParameter.ParameterName, oParameter.ParemeterValue);
                    else
                        throw new Exception(oParameter.ParameterName + " 参数不存在于报表中，请检查");
                }
                Log.Logger.Writer("参数加载成功！");
                #endregion

                #region 打印或预览
                if (oOperateType == OperateType.Print)
                {
                    Log.Logger.Writer("开始打印！");
                    // A null or empty printer name leaves whatever printer the report already has
                    // set.
                    if (!string.IsNullOrEmpty(PrinterName))
                    {
                        System.Drawing.Printing.PrintDocument pd = new System.Drawing.Printing.PrintDocument();
                        pd.PrinterSettings.PrinterName = PrinterName;
                        orpt.PrintOptions.PrinterName = pd.PrinterSettings.PrinterName;
                    }

                    // Prints one uncollated copy. Start and end page 0 request all pages.
                    orpt.PrintToPrinter(1, false, 0, 0);
                    Log.Logger.Writer("打印完成！");
                }

                else
                {
                    // Any OperateType other than Print reaches this branch. ShowDialog blocks
                    // until the viewer closes, so the finally block disposes the report only after
                    // viewing ends.
                    CrystalReportPrintViewer CrystalReportPrintViewer = new CrystalReportPrintViewer();
                    CrystalReportPrintViewer.Text = FileName;
                    CrystalReportPrintViewer.orpt = orpt;
                    CrystalReportPrintViewer.ShowDialog();
                }
                #endregion

            }
            catch (Exception err)
            {
                throw err;
            }
            finally
            {
                // Runs after printing, after preview, or after any failure, including a bad path
                // or a missing parameter.
                orpt.Close();
                orpt.Dispose();
            }
        }
        /// <summary>
        /// Only the connection at index 0 is given the login details, and any further connections
        /// are left as they are. The same ReportDocument it received is returned.
        /// </summary>
        private ReportDocument ConnectLogon(ReportDocument Report, LogonInfo oLogonInfo)
        {
            //创建repoprt里面的数据库连接
            DataSourceConnections dsConnections = Report.DataSourceConnections;
            IConnectionInfo connectionInfo = dsConnections[0];
            connectionInfo.SetConnection(oLogonInfo.Server, oLogonInfo.DataBase, oLogonInfo.UserID, oLogonInfo.Password);
            return Report;
        }
    }

    /// <summary>
    /// One name/value pair passed to the report, with the value always held as a string.
    /// </summary>
    public class Parameter
    {
        private string _ParameterName;
        public string ParameterName
        {
            get { return _ParameterName; }
            set { _ParameterName = value; }
        }

        private string _ParemeterValue;
        public string ParemeterValue
        {
            get { return _ParemeterValue; }
            set { _ParemeterValue = value; }
        }
    }

    /// <summary>
    /// Chooses between direct printing and on-screen preview.
    /// </summary>
    public enum OperateType
    {
        /// <summary>
        /// 直接打印
        /// </summary>
        Print = 1,
        /// <summary>
        /// 预览
        /// </summary>
        Perview = 2
    }
}
