/*
 * Handles the fee list form. Its option buttons reload the list, a changed field 6 filters it, and
 * button 1 writes the choice back to the parent form. LoadList reads the BaseType user data source
 * to choose between open fee schemes and approved quotations for the customer in CardCode.
 */
using SAPbouiCOM;

namespace BoAddonBiz_FreightForwarder
{
    /// <summary>
    /// 费用清单：事件与列表
    /// </summary>
    public partial class B1Form_CreateCostList
    {
        void B1Form_CreateCostList_frm_ItemEvent(SAPBoAddon.B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            if (pVal.BeforeAction) return;
            if (pVal.EventType == BoEventTypes.et_ITEM_PRESSED)
            {
                if (pVal.ItemUID == "1") AddDataToParentForm(pVal.FormUID);            //回写费用列表
                if (pVal.ItemUID == "opt_S" || pVal.ItemUID == "opt_Q") LoadList();   //费用方案或报价单
            }
            if (pVal.EventType == BoEventTypes.et_VALIDATE && pVal.ItemUID == "6" && pVal.ItemChanged) ListFind(pVal.FormUID);
        }

        /// <summary>
        /// 列表：未关闭的费用方案（S），或本业务客户已批准的报价单
        /// </summary>
        private void LoadList()
        {
            SAPbouiCOM.DataTable dt_List = CurrentForm.DataSources.DataTables.Item("Table");
            // Any BaseType other than S lists quotations.
            if (CurrentForm.DataSources.UserDataSources.Item("BaseType").Value == "S")
            {
                dt_List.ExecuteQuery("SELECT DocEntry, U_Name Name FROM [@PELVIVIO_FF_OFEE] WHERE Status = 'O' ORDER BY DocEntry");
                return;
            }
            SAPbouiCOM.Form oParentForm = SBOApp.Forms.Item(CurrentForm.DataSources.UserDataSources.Item("ParentUID").Value);
            // The two characters at index 9 of the TypeEx of the parent's parent form, found
            // through two ParentUID hops, name the quotation table. Anything other than SE or LN
            // falls back to FF.
            string BusinessType = SBOApp.Forms.Item(oParentForm.DataSources.UserDataSources.Item("ParentUID").Value).TypeEx.Substring(9, 2);
            if (BusinessType != "SE" && BusinessType != "LN") BusinessType = "FF";
            // Single quotes are doubled so the code stays one SQL string literal.
            string CardCode = CurrentForm.DataSources.UserDataSources.Item("CardCode").Value.Replace("'", "''");
            dt_List.ExecuteQuery(string.Format("SELECT DocEntry, U_SerialNum Name FROM [@PELVIVIO_{0}_OQOT] WHERE U_Status = 'R' AND U_CardCode = N'{1}' ORDER BY DocEntry", BusinessType, CardCode));
        }

        /// <summary>
        /// 矩阵最后一行的行号（# 列）
        /// </summary>
        private int GetMatrixLineId(SAPbouiCOM.Matrix oMatrix)
        {
            // The number is the col_0 cell text of row RowCount, so an empty matrix has no row to
            // read.
            return int.Parse(oMatrix.Columns.Item("col_0").Cells.Item(oMatrix.RowCount).Specific.Value);
        }
    }
}
