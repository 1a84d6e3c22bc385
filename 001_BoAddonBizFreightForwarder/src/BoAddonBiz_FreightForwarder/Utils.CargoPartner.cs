/*
 * When a business partner is chosen from a choose-from-list, this copies its code, name and
 * default contact details into row 0 of the form's named DBDataSource. An issue fills the
 * consignor fields and a receipt fills the consignee and delivery fields. Contact fields are
 * written only when a default contact is found.
 */
using System;
using System.Windows.Forms;
using System.Data;

using SAPbouiCOM;
using SAPbobsCOM;
using SAPBoAddon;
using SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder
{
    partial class Utils
    {
        /// <summary>
        /// 把貨件的托運人或收貨人资讯寫入貨件出貨籃裡
        /// </summary>
        /// <param name="CurrentForm">目标表单</param>
        /// <param name="pVal">選取物件list</param>
        /// <param name="oIssue_Receipt">把選取的BP作为托运人或收貨人</param>
        /// <param name="TableName_BpInfo">目標數據表</param>
        public static void CargoInfoToBpTable(SAPbouiCOM.Form CurrentForm, B1ChooseFormList pVal,
            IssueOrReceipt oIssue_Receipt, string TableName_BpInfo)
        {
            //拿表单上的container
            SAPbouiCOM.DBDataSource o_all_items = CurrentForm.DataSources.DBDataSources.Item(TableName_BpInfo);

            //選取的BP編號和名稱
            string CardCode = Convert.ToString(pVal.SelectedObjects.GetValue("CardCode", 0)).Trim();
            // Only the first selected row (index 0) is read, so any further selected partners are
            // ignored.
            string CardName = Convert.ToString(pVal.SelectedObjects.GetValue("CardName", 0)).Trim();

            //	 获取联系人
            dynamic oBP = GetDefaultContractPerson(B1Addon.b.SBOCompany, CardCode);

            //先設定格式行數
            o_all_items.Offset = 0;
            // Every write targets row 0. When that row has no LineId yet, both LineId and VisOrder
            // are set to "1" (Offset 0 + 1).
            if (String.IsNullOrEmpty(o_all_items.GetValue("LineId", o_all_items.Offset).Trim()))
            {
                o_all_items.SetValue("LineId", o_all_items.Offset, (o_all_items.Offset + 1).ToString());
                o_all_items.SetValue("VisOrder", o_all_items.Offset, (o_all_items.Offset + 1).ToString());
            }

            // If the value is neither Issue nor Receipt, nothing beyond the LineId/VisOrder setup
            // is written.
            if (oIssue_Receipt == IssueOrReceipt.Issue)
            {
                o_all_items.SetValue("U_ConsignorCode", o_all_items.Offset, CardCode); // 托运人编码
                o_all_items.SetValue("U_ConsignorName", o_all_items.Offset, CardName); // 托运人名称
                if (oBP != null)
                {
                    // 联系人信息
                    o_all_items.SetValue("U_ConsignorContact", o_all_items.Offset, oBP.FullName);
                    o_all_items.SetValue("U_Consignorphone", o_all_items.Offset, oBP.Cellolar);
                    o_all_items.SetValue("U_ConsignorAddress", o_all_items.Offset, oBP.Address);
                    o_all_items.SetValue("U_Consignoremail", o_all_items.Offset, oBP.Email);
                }
            }
            else if (oIssue_Receipt == IssueOrReceipt.Receipt)
            {
                o_all_items.SetValue("U_ConsigneeNo", o_all_items.Offset, CardCode); // 收货人编码
                o_all_items.SetValue("U_ConsigneeName", o_all_items.Offset, CardName); // 收货人名称

                // The receipt side uses a different mapping: the contact's full name goes into
                // U_DeliveryMan rather than a contact-name field.
                if (oBP != null)
                {
                    // 联系人信息
                    o_all_items.SetValue("U_Deliveryphone", o_all_items.Offset, oBP.Cellolar);
                    o_all_items.SetValue("U_DeliveryAddress", o_all_items.Offset, oBP.Address);
                    o_all_items.SetValue("U_Deliveryemail", o_all_items.Offset, oBP.Email);
                    o_all_items.SetValue("U_DeliveryMan", o_all_items.Offset, oBP.FullName);
                }
            }
        }
    }
}
