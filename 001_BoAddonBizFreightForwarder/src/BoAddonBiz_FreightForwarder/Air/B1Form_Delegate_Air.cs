/*
 * Configures the shared delegate form for the FF business type: each override returns a user table
 * name, object code or field mapping that the base class works with, so the inherited logic reads
 * and writes these tables. The constructor hooks up a choose-from-list handler. Before a list
 * opens, that handler replaces the list's filter so only active business partners with certain
 * property groups set can be chosen. The handler does nothing once the action has run and the list
 * is already showing.
 */
using System;
using SAPbouiCOM;
using SAPbobsCOM;
using BoAddonBiz_FreightForwarder.BusinessBase;

namespace BoAddonBiz_FreightForwarder.Air
{
    /// <summary>
    /// The FormType here and the one set in FormInfoSetting are the same string, so renaming it
    /// means changing both.
    /// </summary>
    [ControlB1Form(IsNew = true, FormType = "PELVIVIO_FF_Delegate")]
    class B1Form_Delegate_Air : B1Form_Delegate_Base
    {
        /// <summary>
        /// Each table property returns a user table name. The leading @ marks a user-defined table
        /// in the database, and every name carries the same FF part that BusinessType returns.
        /// </summary>
        protected override string PELVIVIO_ODLG
        {
            get { return "@PELVIVIO_FF_ODLG"; }
        }
        protected override string PELVIVIO_DLG1
        {
            get { return "@PELVIVIO_FF_DLG1"; }
        }
        protected override string PELVIVIO_DLG2
        {
            get { return "@PELVIVIO_FF_DLG2"; }
        }

        protected override string PELVIVIO_DLG3
        {
            get { return "@PELVIVIO_FF_DLG3"; }
        }

        protected override string PELVIVIO_DLG4
        {
            get { return "@PELVIVIO_FF_DLG4"; }
        }

        protected override string PELVIVIO_OQOT
        {
            get { return "@PELVIVIO_FF_OQOT"; }
        }

        protected override string PELVIVIO_QOT3
        {
            get { return "@PELVIVIO_FF_QOT3"; }
        }

        protected override string PELVIVIO_OSOD
        {
            get { return "@PELVIVIO_FF_OSOD"; }
        }

        protected override string PELVIVIO_SOD1
        {
            get { return "@PELVIVIO_FF_SOD1"; }
        }

        protected override string PELVIVIO_SOD2
        {
            get { return "@PELVIVIO_FF_SOD2"; }
        }

        protected override string PELVIVIO_SOD3
        {
            get { return "@PELVIVIO_FF_SOD3"; }
        }

        /// <summary>
        /// Business type code; it matches the middle part of every table and object name in this
        /// class.
        /// </summary>
        protected override string BusinessType
        {
            get { return "FF"; }
        }

        /// <summary>
        /// Object code returned as the target; the next two properties return the source sales
        /// order and quote object codes.
        /// </summary>
        protected override string TargetObject
        {
            get { return "PELVIVIO_FF_BusinessOpera"; }
        }

        protected override string SourceSalesOrderObject
        {
            get { return "PELVIVIO_FF_SalesOrder"; }
        }

        protected override string SourceQuoteObject
        {
            get { return "PELVIVIO_FF_Quote"; }
        }

        protected override string[] SumMapping
        {
            get
            {
                // Each entry is two field names joined by a colon, and here every pair maps a
                // field to the field of the same name, e.g. U_Volume to U_Volume.
                return new string[]{
                "U_Quantity:U_Quantity"
                ,"U_GrossWeight:U_GrossWeight"
                ,"U_BillingWeight:U_BillingWeight"
                ,"U_Volume:U_Volume"
                ,"U_CargoValue:U_CargoValue"
                };
            }
        }

        protected override void FormInfoSetting(SAPBoAddon.B1FormSetting FormSetting)
        {
            // The screen file name is the form type plus Form.srf, giving
            // PELVIVIO_FF_DelegateForm.srf. base.FormInfoSetting runs last, so it gets both values
            // already set.
            FormSetting.FormType = "PELVIVIO_FF_Delegate";
            FormSetting.FormFileName = "PELVIVIO_FF_Delegate" + "Form.srf";
            base.FormInfoSetting(FormSetting);
        }

        public B1Form_Delegate_Air()
        {
            // Because the handler is subscribed in the constructor, every instance filters its
            // lists from the start.
            this.frm_ChooseFormListEvent += B1Form_Delegate_Air_frm_ChooseFormListEvent;
        }

        void B1Form_Delegate_Air_frm_ChooseFormListEvent(SAPBoAddon.B1AddonBase.B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            dynamic 查询 = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            // Conditions are set only in the before-action phase, so the list opens already
            // filtered; calls after the action change nothing.
            if (pVal.BeforeAction)
            {
                switch (pVal.ChooseFromListUID)
                {
                    // Resulting filter: QryGroup7 = 'Y' AND validFor = 'Y', so only active
                    // partners with property 7 set are listed.
                    case "CFL_EPAgencyNameCardCode"://目的港代理
                        Conditions blefzz = new Conditions();//创建条件类型实例
                        //创建条件参数
                        Condition blefz1 = blefzz.Add();
                        blefz1.Alias = "QryGroup7";
                        blefz1.CondVal = "Y";
                        blefz1.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL;
                        // The relationship set on a condition links it to the next one; the last
                        // condition sets none.
                        blefz1.Relationship = SAPbouiCOM.BoConditionRelationship.cr_AND;
                        Condition blefz2 = blefzz.Add();
                        blefz2.Alias = "validFor";
                        blefz2.CondVal = "Y";
                        blefz2.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL;
                        //调用菜单
                        ((SAPbouiCOM.ChooseFromList)CurrentForm.ChooseFromLists.Item(pVal.ChooseFromListUID)).SetConditions(blefzz);
                        break;
                    // Same filter as the destination agent list: property 7 and validFor must both
                    // be 'Y'.
                    case "CFL_TPAgencyNameCardCode"://代理商
                        Conditions bltpp = new Conditions();//创建条件类型实例
                        //创建条件参数
                        Condition bltpp1 = bltpp.Add();
                        bltpp1.Alias = "QryGroup7";
                        bltpp1.CondVal = "Y";
                        bltpp1.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL;
                        bltpp1.Relationship = SAPbouiCOM.BoConditionRelationship.cr_AND;
                        Condition bltpp2 = bltpp.Add();
                        bltpp2.Alias = "validFor";
                        bltpp2.CondVal = "Y";
                        bltpp2.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL;
                        //调用菜单
                        ((SAPbouiCOM.ChooseFromList)CurrentForm.ChooseFromLists.Item(pVal.ChooseFromListUID)).SetConditions(bltpp);
                        break;
                    // Both UIDs fall through to one filter: (QryGroup5 = 'Y' OR QryGroup6 = 'Y' OR
                    // QryGroup7 = 'Y') AND validFor = 'Y'. A partner with only property 6 set
                    // passes, while an inactive partner with all three set does not.
                    case "CFL_SPAgencyInfoCardCode":
                    case "CFL_CarrierNameCardCode":
                        //供应商
                        Conditions blzsp = new Conditions();//创建条件类型实例
                        //创建条件参数
                        Condition blzsp1 = blzsp.Add();
                        // QryGroup5, QryGroup6 and QryGroup7 are chained with OR inside brackets, and
                        // the bracket is joined to validFor by AND.
                        blzsp1.BracketOpenNum = 1;
                        blzsp1.Alias = "QryGroup5";
                        blzsp1.CondVal = "Y";
                        blzsp1.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL;
                        blzsp1.Relationship = SAPbouiCOM.BoConditionRelationship.cr_OR;
                        Condition blzsp2 = blzsp.Add();
                        blzsp2.Alias = "QryGroup6";
                        blzsp2.CondVal = "Y";
                        blzsp2.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL;
                        blzsp2.Relationship = SAPbouiCOM.BoConditionRelationship.cr_OR;
                        Condition blzsp3 = blzsp.Add();
                        blzsp3.Alias = "QryGroup7";
                        blzsp3.CondVal = "Y";
                        blzsp3.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL;
                        // Closes the single bracket opened on the QryGroup5 condition, so the open
                        // and close counts balance.
                        blzsp3.BracketCloseNum = 1;
                        blzsp3.Relationship = SAPbouiCOM.BoConditionRelationship.cr_AND;
                        Condition blzsp4 = blzsp.Add();
                        blzsp4.Alias = "validFor";
                        blzsp4.CondVal = "Y";
                        blzsp4.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL;
                        //调用菜单
                        ((SAPbouiCOM.ChooseFromList)CurrentForm.ChooseFromLists.Item(pVal.ChooseFromListUID)).SetConditions(blzsp);
                        break;
                    // Any other list keeps the conditions it already had.
                    default:
                        break;
                }
            }
        }
    }
}
