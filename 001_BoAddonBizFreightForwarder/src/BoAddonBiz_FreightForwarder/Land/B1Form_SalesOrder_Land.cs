/*
 * Sets up the land-transport sales order form. It feeds the shared sales order base class the
 * land-specific user table names, the source and target object codes, and the fields to sum. On
 * top of that it filters three business partner choose-from-lists before they open. Each list is
 * restricted to partners that carry the matching property flags and are marked valid.
 */
using SAPbobsCOM;
using SAPbouiCOM;
using BoAddonBiz_FreightForwarder.BusinessBase;
using SAPBoAddon;
namespace BoAddonBiz_FreightForwarder.Land
{
    /// <summary>
    /// 订单
    /// </summary>
    [ControlB1Form(FormType = "PELVIVIO_LN_SalesOrder", IsNew = true)]
    class B1Form_SalesOrder_Land : B1Form_SalesOrder_Base
    {
        /// <summary>
        /// The "@" prefix marks these as user-defined tables. Each property only returns a name,
        /// leaving it to the base class to use it.
        /// </summary>
        protected override string PELVIVIO_OSOD //订单主表
        {
            get { return "@PELVIVIO_LN_OSOD"; }
        }
        protected override string PELVIVIO_SOD1 //订单子表1
        {
            get { return "@PELVIVIO_LN_SOD1"; }
        }
        protected override string PELVIVIO_SOD2 //订单子表2
        {
            get { return "@PELVIVIO_LN_SOD2"; }
        }
        protected override string PELVIVIO_SOD3 //订单子表3
        {
            get { return "@PELVIVIO_LN_SOD3"; }
        }
        protected override string PELVIVIO_SOD4 //订单子表4
        {
            get { return "@PELVIVIO_LN_SOD4"; }
        }
        protected override string PELVIVIO_SOD5//订单子表5
        {
            get { return "@PELVIVIO_LN_SOD5"; }
        }
        protected override string PELVIVIO_OQOT //报价单主表
        {
            get { return "@PELVIVIO_LN_OQOT"; }
        }
        protected override string PELVIVIO_QOT3 //报价单子表3
        {
            get { return "@PELVIVIO_LN_QOT3"; }
        }
        protected override string PELVIVIO_QOT4 //报价单子表4
        {
            get { return "@PELVIVIO_LN_QOT4"; }
        }
        /// <summary>
        /// The target is the land delegate object and the base is the land quote object. Both codes
        /// are handed to the base class as plain strings.
        /// </summary>
        protected override string TargetObject
        {
            get { return "PELVIVIO_LN_Delegate"; }
        }
        protected override string BaseObject
        {
            get { return "PELVIVIO_LN_Quote"; }
        }
        /// <summary>
        /// Each entry is two field names joined by a colon. In every pair shown here the two names
        /// are identical, for example "U_Quantity:U_Quantity".
        /// </summary>
        protected override string[] SumMapping
        {
            get { return new string[] { "U_Quantity:U_Quantity", "U_GrossWeight:U_GrossWeight", "U_BillingWeight:U_BillingWeight", "U_Volume:U_Volume", "U_CargoValue:U_CargoValue" }; }
        }
        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_LN_SalesOrder";
            // Gives "PELVIVIO_LN_SalesOrderForm.srf", which must stay in step with the FormType
            // above and the ControlB1Form attribute.
            FormSetting.FormFileName = ("PELVIVIO_LN_SalesOrder"+ "Form.srf").ToString();
            // The base implementation runs after the FormType and FormFileName assignments, so
            // anything it sets comes after them.
            base.FormInfoSetting(FormSetting);
        }
        public B1Form_SalesOrder_Land()
            : base()
        {
          
            // The handler is attached once per instance in the constructor and is not detached
            // anywhere in this class.
            frm_ChooseFormListEvent += new IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_SalesOrder_Air_frm_ChooseFormListEvent);
            
        }
        void B1Form_SalesOrder_Air_frm_ChooseFormListEvent(SAPBoAddon.B1AddonBase.B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            SAPbobsCOM.Recordset recordset = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            // Conditions are only applied before the list opens, so they filter the rows the user
            // sees. Choose-from-list UIDs with no case here keep whatever conditions they already
            // have.
            if (pVal.BeforeAction)
            {
                // The list is looked up on the current form by the UID carried in the event, so it
                // must exist on this form's definition.
                ChooseFromList CFL = CurrentForm.ChooseFromLists.Item(pVal.ChooseFromListUID);
                switch (pVal.ChooseFromListUID)
                {
                    #region // ee代理客户选择
                    // Two conditions are joined by the first one's cr_AND. The result shows
                    // partners where QryGroup7 = Y and validFor = Y. The last condition needs no
                    // relationship because nothing follows it.
                    case "CFL_EPAgencyNameCardCode":
                        {
                            SAPbouiCOM.Conditions CFLCons = new SAPbouiCOM.Conditions();
                            Condition CFLCon = CFLCons.Add();
                            CFLCon.Alias = "QryGroup7";
                            CFLCon.CondVal = "Y";
                            CFLCon.Operation = BoConditionOperation.co_EQUAL;
                            CFLCon.Relationship = BoConditionRelationship.cr_AND;
                            CFLCon = CFLCons.Add();
                            CFLCon.Alias = "validFor";
                            CFLCon.CondVal = "Y";
                            CFLCon.Operation = BoConditionOperation.co_EQUAL;
                            CFL.SetConditions(CFLCons);
                        }
                        break;
                    #endregion
                    #region // 转运客户选择
                    // Applies the same QryGroup7 and validFor filter as the agency list above. The
                    // two choices therefore offer the same partners.
                    case "CFL_TPAgencyNameCardCode":
                        {
                            SAPbouiCOM.Conditions CFLCons = new SAPbouiCOM.Conditions();
                           
                            Condition CFLCon = CFLCons.Add();
                            CFLCon.Alias = "QryGroup7";
                            CFLCon.CondVal = "Y";
                            CFLCon.Operation = BoConditionOperation.co_EQUAL;
                            CFLCon.Relationship = BoConditionRelationship.cr_AND;
                            CFLCon = CFLCons.Add();
                            CFLCon.Alias = "validFor";
                            CFLCon.CondVal = "Y";
                            CFLCon.Operation = BoConditionOperation.co_EQUAL;
                            CFL.SetConditions(CFLCons);
                        }
                        break;
                    #endregion
                    #region // 货运代理商
                    // The chain is QryGroup5 OR QryGroup6 OR QryGroup7, then AND validFor. The
                    // three OR conditions are bracketed, so validFor applies to all of them.
                    case "CFL_CarrierNameCardCode":
                        {
                            SAPbouiCOM.Conditions CFLCons = new SAPbouiCOM.Conditions();
                            Condition CFLCon = CFLCons.Add();
                            // BracketOpenNum here and BracketCloseNum on the QryGroup7 condition
                            // wrap the three OR terms. For example, a partner with only QryGroup6
                            // = Y still has to pass validFor = Y.
                            CFLCon.BracketOpenNum = 1;
                            CFLCon.Alias = "QryGroup5";
                            CFLCon.CondVal = "Y";
                            CFLCon.Operation = BoConditionOperation.co_EQUAL;
                            CFLCon.Relationship = BoConditionRelationship.cr_OR;
                            CFLCon = CFLCons.Add();
                            CFLCon.Alias = "QryGroup6";
                            CFLCon.CondVal = "Y";
                            CFLCon.Operation = BoConditionOperation.co_EQUAL;
                            CFLCon.Relationship = BoConditionRelationship.cr_OR;
                            CFLCon = CFLCons.Add();
                            CFLCon.Alias = "QryGroup7";
                            CFLCon.BracketCloseNum = 1;
                            CFLCon.CondVal = "Y";
                            CFLCon.Operation = BoConditionOperation.co_EQUAL;
                            CFLCon.Relationship = BoConditionRelationship.cr_AND;
                            CFLCon = CFLCons.Add();
                            CFLCon.Alias = "validFor";
                            CFLCon.CondVal = "Y";
                            CFLCon.Operation = BoConditionOperation.co_EQUAL;
                            // A fresh Conditions object is built on each opening and set on the
                            // list. The filter is therefore rebuilt each time rather than added
                            // onto an earlier one.
                            CFL.SetConditions(CFLCons);


                        }
                        break;
                    #endregion

                }
            }
        }
    }
}
