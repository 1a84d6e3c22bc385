/*
 * Handles the air customs-clearance form, whose header is the @PELVIVIO_FF_OCTC data source. On
 * initialization, the transport-type combo is filled with modes whose U_Type is Air or empty. A
 * form opened in add mode gets a serial number from GetSerialNumberByProc and today's date as
 * yyyyMMdd. In add mode, changing the transport type fetches the serial number again, and a
 * successful Add that leaves the form in add mode prepares the next document. Before a data add, a
 * blank U_BaseSerial is filled, and a chosen customer's code and name go into the header.
 */
using System;
using SAPbouiCOM;
using SAPBoAddon;
using B1AddonBase = SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder.Air.AirPortWork.Custom
{
    /// <summary>
    /// 报关(北京仓储)：窗体事件
    /// </summary>
    public partial class B1Form_ClearCustoms
    {
        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            //运输方式：空运或不分运输方式
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("cmb_tt"), "Code", "Name", "@PELVIVIO_FF_OMOT", "Code", null, "U_Type='Air' or U_Type IS NULL", true, true, true);
            // Only add mode prepares a new document; a form opened in another mode keeps its
            // loaded serial number and date.
            if (CurrentForm.Mode == BoFormMode.fm_ADD_MODE) NewDocument();
        }

        /// <summary>
        /// 新单：流水号与单据日期
        /// </summary>
        private void NewDocument()
        {
            GetSerialNumberByProc(CurrentForm);
            CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OCTC").SetValue("U_DocDate", 0, DateTime.Now.ToString("yyyyMMdd"));
        }

        void B1Form_ClearCustoms_frm_ChooseFormListEvent(B1AddonBase.B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            // Only the completed choice on field "123" is handled; with several chosen rows, only
            // the first is used.
            if (pVal.BeforeAction || pVal.ItemUID != "123") return;
            SAPbouiCOM.DataTable selected = pVal.SelectedObjects;
            if (selected == null || selected.Rows.Count == 0) return;
            //客户名称
            DBDataSource OCTC = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OCTC");
            OCTC.SetValue("U_CardCode", 0, selected.GetValue("CardCode", 0).ToString().Trim());
            OCTC.SetValue("U_CardName", 0, selected.GetValue("CardName", 0).ToString().Trim());
        }

        void B1Form_ClearCustoms_frm_ItemEvent(B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            // All branches below need an after-action event in add mode, so a saved document keeps
            // its serial number.
            if (pVal.BeforeAction || CurrentForm.Mode != BoFormMode.fm_ADD_MODE) return;
            //运输方式改变：流水号按运输方式重新生成
            if (pVal.EventType == BoEventTypes.et_COMBO_SELECT && pVal.ItemUID == "cmb_tt")
            {
                GetSerialNumberByProc(CurrentForm);
            }
            //添加成功后窗体仍为新增模式：下一张单据的流水号与日期
            else if (pVal.EventType == BoEventTypes.et_ITEM_PRESSED && pVal.ItemUID == "1" && pVal.ActionSuccess)
            {
                NewDocument();
            }
        }

        void B1Form_ClearCustoms_frm_FormDataEvent(B1AddonBase.B1BusinessObjectInfo BusinessObjectInfo, ref bool BubbleEvent)
        {
            //添加时单据须有流水号
            if (BusinessObjectInfo.BeforeAction && BusinessObjectInfo.EventType == BoEventTypes.et_FORM_DATA_ADD
                && CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OCTC").GetValue("U_BaseSerial", 0).Trim() == "")
            {
                // The serial number is fetched before the add is carried out, so the stored
                // document always has one even if none was set earlier.
                GetSerialNumberByProc(CurrentForm);
            }
        }
    }
}
