/*
 * Computes a matrix row's line total as quantity times price, reading and writing through the
 * bound data source.
 */
using System.Globalization;
using SAPbouiCOM;

namespace BoAddonBiz_FreightForwarder
{
    partial class Utils
    {
        /// <summary>
        /// 计算行总价：明细行的 数量 × 单价 写入 总价（报关单商品行）
        /// </summary>
        /// <param name="form">窗体</param>
        /// <param name="mtxUID">矩阵</param>
        /// <param name="tableName">矩阵绑定的明细表</param>
        /// <param name="row">矩阵行（从1起）</param>
        public static void CalcLineTotal(Form form, string mtxUID, string tableName, int row)
        {
            Matrix matrix = form.Items.Item(mtxUID).Specific as Matrix;
            DBDataSource lines = form.DataSources.DBDataSources.Item(tableName);
            // Flushed first so values just typed into the matrix are read.
            matrix.FlushToDataSource();
            double quantity, price;
            // Matrix rows start at 1, data source rows at 0; an unparsable value becomes 0, so a
            // blank price gives total 0.
            double.TryParse(lines.GetValue("U_Quantity", row - 1), NumberStyles.Any, CultureInfo.InvariantCulture, out quantity);
            double.TryParse(lines.GetValue("U_Price", row - 1), NumberStyles.Any, CultureInfo.InvariantCulture, out price);
            lines.SetValue("U_LineTotal", row - 1, (quantity * price).ToString(CultureInfo.InvariantCulture));
            // SetLineData copies the data source row at Offset back into the matrix, so Offset
            // must point at this row first.
            lines.Offset = row - 1;
            matrix.SetLineData(row);
        }
    }
}
