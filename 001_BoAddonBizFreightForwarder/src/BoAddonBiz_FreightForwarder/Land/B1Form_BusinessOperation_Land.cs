/*
 * Sets up the land-export business operation form by overriding the shared base form's table
 * names, object codes and field-mapping strings with land-specific values. The constructor
 * subscribes four handlers. The choose-from-list handler filters business partners before a list
 * opens. Item events go to SBLOtherPaySelected. After a successful data load or menu "1287", the
 * prepaid/collect fields are re-applied from the BNO4 other-pay method. In add mode the NCV and
 * NVD fields are pre-filled after the base has handled the mode change.
 */
using System;
using System.Windows.Forms;
using SAPbouiCOM;
using SAPBoAddon.B1AddonBase;
using SAPbobsCOM;
using BoAddonBiz_FreightForwarder.BusinessBase;

using SAPBoAddon;



namespace BoAddonBiz_FreightForwarder.Land
{
    #region 业务操作单 - 陆运出口
    /// <summary>
    /// 业务操作单 - 陆运出口 服务类
    /// </summary>
    [ControlB1Form(IsNew = true, FormType = "PELVIVIO_LN_BusinessOpera")]
    partial class B1Form_BusinessOperation_Land : B1Form_BusinessOperation_Base
    {
        #region 重写父类属性
        /// <summary>
        /// The "@"-prefixed names are user-defined tables, and each of these points to the LN
        /// variant of a table the base form reads through the property.
        /// </summary>
        protected override string PELVIVIO_OBNO { get { return "@PELVIVIO_LN_OBNO"; } }
        protected override string PELVIVIO_BNO1 { get { return "@PELVIVIO_LN_BNO1"; } }
        protected override string PELVIVIO_BNO2 { get { return "@PELVIVIO_LN_BNO2"; } }
        protected override string PELVIVIO_BNO3 { get { return "@PELVIVIO_LN_BNO3"; } }
        protected override string PELVIVIO_BNO4 { get { return "@PELVIVIO_LN_BNO4"; } }
        protected override string PELVIVIO_BNO5 { get { return "@PELVIVIO_LN_BNO5"; } }
        protected override string PELVIVIO_ODLG { get { return "@PELVIVIO_LN_ODLG"; } }
        protected override string PELVIVIO_DLG1 { get { return "@PELVIVIO_LN_DLG1"; } }
        protected override string PELVIVIO_DLG2 { get { return "@PELVIVIO_LN_DLG2"; } }
        protected override string PELVIVIO_DLG3 { get { return "@PELVIVIO_LN_DLG3"; } }
        protected override string PELVIVIO_DLG6 { get { return "@PELVIVIO_LN_DLG6"; } }
        /// <summary>
        /// These four names use the FF prefix instead of LN, so this form refers to the same
        /// air-order objects and tables named here.
        /// </summary>
        protected override string PELVIVIO_AirOrder { get { return "PELVIVIO_FF_AirOrder"; } }
        protected override string PELVIVIO_AirOrderUsed { get { return "PELVIVIO_FF_AirOrderUsed"; } }
        protected override string PELVIVIO_OAOU { get { return "@PELVIVIO_FF_OAOU"; } }
        protected override string PELVIVIO_OAOD { get { return "@PELVIVIO_FF_OAOD"; } }
        protected override string SourceObject { get { return "PELVIVIO_LN_Delegate"; } }
        /// <summary>
        /// Business type code returned to the base form for land operations.
        /// </summary>
        protected override string BusinessType { get { return "LN"; } }

        /// <summary>
        /// Each entry pairs two field names with a colon; here both sides of every pair are the
        /// same field, for example "U_Quantity:U_Quantity".
        /// </summary>
        protected override string[] SumMapping
        {
            get
            {
                return new string[] { "U_Quantity:U_Quantity", "U_GrossWeight:U_GrossWeight", "U_BillingWeight:U_BillingWeight", "U_Volume:U_Volume","U_CargoValue:U_CargoValue" };
            }
        }

        /// <summary>
        /// Each entry has seven colon-separated parts, following the property name: checkbox ID,
        /// button ID, user data source, database field, object code, table and description.
        /// </summary>
        protected override string[] CB_LABEL_UDS_DBDS_OBJECT_TABLE_DESC
        {
            get
            {
                // The table part may hold two tables joined by "/", as in the customs, storage and
                // clearance entries, where a header table is followed by a line table.
                return new string[] {
                 "cb_opup:btn_opup:OPUP_UID:U_IsPickup:PELVIVIO_LN_Pickup:@PELVIVIO_LN_OPUP:提货",
                 "cb_oisu:btn_oisu:OISU_UID:U_IsInsure:PELVIVIO_LN_Insure:@PELVIVIO_LN_OISU:投保",
                 "cb_oatc:btn_oact:OATC_UID:U_IsCustoms:PELVIVIO_LN_ApplyCustoms:@PELVIVIO_LN_OATC/@PELVIVIO_LN_ATC1:出口报关/报检",
                 "cb_ostg:btn_ostg:OSTG_UID:U_IsWarehouse:PELVIVIO_LN_Storage:@PELVIVIO_LN_OSTG/@PELVIVIO_LN_STG1:仓储",
                 "cb_odlv:btn_odlv:ODLV_UID:U_IsDelivery:PELVIVIO_LN_Deliver:@PELVIVIO_LN_ODLV:送货",
                 "cb_octc:btn_octc:OCTC_UID:U_IsClearance:PELVIVIO_LN_Clearance:@PELVIVIO_LN_OCTC/@PELVIVIO_LN_CTC1:进口报关/报检",
                 "cb_oarp:btn_oarp:OARP_UID:U_IsArrivePort:PELVIVIO_LN_ArrivePort:@PELVIVIO_LN_OARP:到港"
                };
            }
        }

        #endregion
        #region 构造函数
        /// <summary>
        /// 构造方法
        /// </summary>
        public B1Form_BusinessOperation_Land()
        {
            //委托事件
            this.frm_ItemEvent += B1Form_BusinessOperation_Air_frm_ItemEvent;
            // All four subscriptions are made in the constructor, so every instance handles these
            // events from the moment it is created.
            this.frm_FormDataEvent += B1Form_BusinessOperation_Air_frm_FormDataEvent;
            this.frm_MenuEvent += B1Form_BusinessOperation_Air_frm_MenuEvent;
            this.frm_ChooseFormListEvent += B1Form_BusinessOperation_Air_frm_ChooseFormListEvent;

        }
        #endregion
        #region 窗体事件处理

        private void B1Form_BusinessOperation_Air_frm_ChooseFormListEvent(B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            // Conditions are only set in the before-action phase, so they take effect before the
            // choose-from-list opens.
            if (pVal.Before_Action)
            {
                ChooseFromList oCFL = CurrentForm.ChooseFromLists.Item(pVal.ChooseFromListUID);
                switch (pVal.ChooseFromListUID)
                {
                    // Both lists get (QryGroup5 = Y OR QryGroup6 = Y OR QryGroup7 = Y) AND
                    // validFor = Y. A partner with only QryGroup6 = Y is listed, but one with
                    // QryGroup5 = Y and validFor = N is not.
                    case "CFL_OCRD_D":      //交货人/目的地收货人
                    case "CFL_OCRD_F"://发货人
                        {
                            Conditions oCons = new Conditions();
                            Condition oCon = oCons.Add();
                            // The bracket opened here closes on the QryGroup7 condition. Each
                            // Relationship links its condition to the next one, so only the third
                            // condition carries AND.
                            oCon.BracketOpenNum = 1;
                            oCon.Alias = "QryGroup5";
                            oCon.CondVal = "Y";
                            oCon.Operation = BoConditionOperation.co_EQUAL;
                            oCon.Relationship = BoConditionRelationship.cr_OR;
                            oCon = oCons.Add();
                            oCon.Alias = "QryGroup6";
                            oCon.CondVal = "Y";
                            oCon.Operation = BoConditionOperation.co_EQUAL;
                            oCon.Relationship = BoConditionRelationship.cr_OR;
                            oCon = oCons.Add();
                            oCon.Alias = "QryGroup7";
                            oCon.CondVal = "Y";
                            oCon.Operation = BoConditionOperation.co_EQUAL;
                            oCon.BracketCloseNum = 1;
                            oCon.Relationship = BoConditionRelationship.cr_AND;
                            oCon = oCons.Add();
                            oCon.Alias = "validFor";
                            oCon.CondVal = "Y";
                            oCon.Operation = BoConditionOperation.co_EQUAL;
                            // Applies the freshly built condition set to the list, based only on
                            // the partner properties above and not on any form value.
                            oCFL.SetConditions(oCons);
                        }break;
                    // These three lists are narrowed to active partners with QryGroup7 = Y.
                    case "CFL_OCRD_ED":     //交货人
                    case "CFL_OCRD_TP"://发货人
                    case "CFL_OCRD_T"://承运人
                        {
                            Conditions oCons = new Conditions();
                            Condition oCon = oCons.Add();
                            oCon.Alias = "QryGroup7";
                            oCon.CondVal = "Y";
                            oCon.Operation = BoConditionOperation.co_EQUAL;
                            oCon.Relationship = BoConditionRelationship.cr_AND;
                            oCon = oCons.Add();
                            oCon.Alias = "validFor";
                            oCon.CondVal = "Y";
                            oCon.Operation = BoConditionOperation.co_EQUAL;
                            oCFL.SetConditions(oCons);
                        }break;
                    // Any other choose-from-list keeps its existing conditions.
                    default:
                        break;
                }
            }
        }

        private void B1Form_BusinessOperation_Air_frm_ItemEvent(B1ItemEvent pVal, ref bool BubbleEvent)
        {
            // Every item event, in both the before and after phase, is passed on unchecked, so any
            // filtering by item or event type happens inside SBLOtherPaySelected.
            SBLOtherPaySelected(pVal);
        }

        private void B1Form_BusinessOperation_Air_frm_FormDataEvent(B1BusinessObjectInfo BusinessObjectInfo, ref bool BubbleEvent)
        {
            // 载入单据后按分提单其他费付款方式设置预付/到付栏
            if (BusinessObjectInfo.BeforeAction || !BusinessObjectInfo.ActionSuccess || BusinessObjectInfo.EventType != BoEventTypes.et_FORM_DATA_LOAD) return;
            // Reads the other-pay method at the BNO4 data source's current offset and trims
            // padding before it is compared.
            DBDataSource bno4 = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_BNO4);
            SBLOtherPayChange(CurrentForm, bno4.GetValue("U_OtherPayMethod", bno4.Offset).Trim());
        }

        private void B1Form_BusinessOperation_Air_frm_MenuEvent(B1MenuEvent pVal, ref bool BubbleEvent)
        {
            // Menu handling runs only in the after-action phase, once the menu action has already
            // changed the form data.
            if (pVal.BeforeAction == true)
            {
                return;
            }
            switch (pVal.MenuUID)
            {
                // After menu "1287", the prepaid/collect fields are re-applied from BNO4 in the
                // same way as after a data load.
                case "1287":
                    {
                        SBLOtherPayChange(CurrentForm, CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_BNO4).GetValue("U_OtherPayMethod", (CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_BNO4)).Offset).Trim());
                    }break;
                default:
                    break;
            }
        }
        #endregion
        #region FormInfoSetting

        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_LN_BusinessOpera";
            FormSetting.FormFileName = "PELVIVIO_LN_BusinessOperaForm.srf";
            // These item IDs are enabled in new mode and disabled otherwise.
            string[] ItemNew = new string[] { "274", "275", "277", "278", "279", "276", "268", "269", "270", "271", "272", "273" };
            // The enabled list is built by Utils.GetFormItems from the form XML, while the
            // disabled list is the raw ID array.
            FormSetting.FormModeSetting.itmNewModeEnable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, ItemNew, null);
            FormSetting.FormModeSetting.itmNewModeDisable = ItemNew;
            // The base call comes after the form type, file name and mode lists are assigned, so
            // the base runs with these values already set.
            base.FormInfoSetting(FormSetting);
        }
        #endregion

        #region FormLoadPartControler

        protected override void FormEditModeChange(frmItemEditMode frmEditMode)
        {
            // The base handles the mode change first, so the defaults written below are applied
            // afterwards and are not replaced by it.
            base.FormEditModeChange(frmEditMode);
            switch (frmEditMode)
            {
                case frmItemEditMode.fe_AddMode:
                    {
                        // In add mode, row 0 of both BNO3 and BNO4 is given the default texts
                        // "N.C.V" and "N.V.D"; other modes leave these fields unchanged.
                        CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_BNO3).SetValue("U_NCV", 0, "N.C.V");
                        CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_BNO3).SetValue("U_NVD", 0, "N.V.D");
                        CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_BNO4).SetValue("U_NCV", 0, "N.C.V");
                        CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_BNO4).SetValue("U_NVD", 0, "N.V.D");
                    }
                    break;
                default:
                    break;
            }
        }
        #endregion


    }
    #endregion

}
