/*
 * Sets up an air-freight sales order form by overriding the table names, object codes, sum mapping
 * and form settings declared by the base sales order class. The class adds one behaviour of its
 * own. Its constructor subscribes a handler to choose-from-list events. Before an agency or
 * carrier list opens, that handler narrows the business partners shown by their property flags and
 * their validFor flag.
 */
using SAPbobsCOM;
using SAPbouiCOM;
using SAPBoAddon;
using SAPBoAddon.B1AddonBase;
using BoAddonBiz_FreightForwarder.BusinessBase;

namespace BoAddonBiz_FreightForwarder.Air
{
    /// <summary>
    /// The FormType here matches the value assigned in FormInfoSetting, so a change to one must be
    /// made to the other.
    /// </summary>
    [ControlB1Form(FormType = "PELVIVIO_FF_SalesOrder", IsNew = true)]
    class B1Form_SalesOrder_Air : B1Form_SalesOrder_Base
    {

        /// <summary>
        /// Each table property returns a user-defined table name, and the leading @ is how SAP
        /// Business One names user tables.
        /// </summary>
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

        protected override string PELVIVIO_SOD4
        {
            get { return "@PELVIVIO_FF_SOD4"; }
        }

        protected override string PELVIVIO_SOD5
        {
            get { return "@PELVIVIO_FF_SOD5"; }
        }

        protected override string PELVIVIO_OQOT
        {
            get { return "@PELVIVIO_FF_OQOT"; }
        }

        protected override string PELVIVIO_QOT3
        {
            get { return "@PELVIVIO_FF_QOT3"; }
        }

        protected override string PELVIVIO_QOT4
        {
            get { return "@PELVIVIO_FF_QOT4"; }
        }

        /// <summary>
        /// Object codes have no @ prefix, unlike the table names above.
        /// </summary>
        protected override string TargetObject
        {
            get { return "PELVIVIO_FF_Delegate"; }
        }

        protected override string BaseObject
        {
            get { return "PELVIVIO_FF_Quote"; }
        }

        /// <summary>
        /// Each entry pairs two field names around a colon. In this list every field maps to a
        /// field of the same name, for example U_Volume:U_Volume.
        /// </summary>
        protected override string[] SumMapping
        {
            get
            {
                return new string[] { "U_Quantity:U_Quantity", "U_GrossWeight:U_GrossWeight", 
                    "U_BillingWeight:U_BillingWeight", "U_Volume:U_Volume", "U_CargoValue:U_CargoValue"}; 
            }
        }

        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            // The file name becomes PELVIVIO_FF_SalesOrderForm.srf. Both values are assigned
            // before the base call, so the base method receives them already filled.
            FormSetting.FormType = "PELVIVIO_FF_SalesOrder";
            FormSetting.FormFileName = "PELVIVIO_FF_SalesOrder" + "Form.srf";


            base.FormInfoSetting(FormSetting);
        }

        public B1Form_SalesOrder_Air()
        {
            // Subscribing in the constructor puts the filter in place for each instance before any
            // list can be opened.
            frm_ChooseFormListEvent += B1Form_SalesOrder_Air_frm_ChooseFormListEvent;
        }

        void B1Form_SalesOrder_Air_frm_ChooseFormListEvent(B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            Recordset oRecordset = (Recordset)SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            // Conditions only take effect if they are set before the list opens, so after-action
            // events are ignored.
            if (pVal.BeforeAction == true)
            {
                ChooseFromList oCFL = CurrentForm.ChooseFromLists.Item(pVal.ChooseFromListUID);
                // Any list UID not named below falls out of the switch and keeps whatever
                // conditions it already had.
                switch (pVal.ChooseFromListUID)
                {
                    // Export agency list: only partners with property 7 set to Y and validFor set
                    // to Y. The cr_AND on the first condition joins it to the second. Return ends
                    // the handler without changing BubbleEvent, so the list still opens.
                    case "CFL_EPAgencyNameCardCode":
                        Conditions oCond = new Conditions();
                        Condition oC;
                        oC = oCond.Add();
                        oC.Alias = "QryGroup7";
                        oC.CondVal = "Y";
                        oC.Operation = BoConditionOperation.co_EQUAL;
                        oC.Relationship = BoConditionRelationship.cr_AND;
                        oC = oCond.Add();
                        oC.Alias = "validFor";
                        oC.CondVal = "Y";
                        oC.Operation = BoConditionOperation.co_EQUAL;
                        oCFL.SetConditions(oCond);
                        return;
                    // Uses the same filter as the export agency case, applied to the other agency
                    // field's list.
                    case "CFL_TPAgencyNameCardCode":
                        Conditions oCond_1 = new Conditions();
                        Condition oC_1;
                        oC_1 = oCond_1.Add();
                        oC_1.Alias = "QryGroup7";
                        oC_1.CondVal = "Y";
                        oC_1.Operation = BoConditionOperation.co_EQUAL;
                        oC_1.Relationship = BoConditionRelationship.cr_AND;
                        oC_1 = oCond_1.Add();
                        oC_1.Alias = "validFor";
                        oC_1.CondVal = "Y";
                        oC_1.Operation = BoConditionOperation.co_EQUAL;
                        oCFL.SetConditions(oCond_1);
                        return;
                    // A condition's Relationship links it to the next condition. So this chain
                    // reads QryGroup5 OR QryGroup6 OR QryGroup7, then AND validFor. The three OR
                    // conditions are bracketed, so validFor applies to all of them.
                    case "CFL_CarrierNameCardCode":
                        // For example, a partner with only QryGroup6 = Y and validFor = Y appears.
                        // A partner with QryGroup5 = Y but validFor = N does not.
                        Conditions oCond_2 = new Conditions();
                        Condition oC_2;
                        oC_2 = oCond_2.Add();
                        oC_2.BracketOpenNum = 1;
                        oC_2.Alias = "QryGroup5";
                        oC_2.CondVal = "Y";
                        oC_2.Operation = BoConditionOperation.co_EQUAL;
                        oC_2.Relationship = BoConditionRelationship.cr_OR;
                        oC_2 = oCond_2.Add();
                        oC_2.Alias = "QryGroup6";
                        oC_2.CondVal = "Y";
                        oC_2.Operation = BoConditionOperation.co_EQUAL;
                        oC_2.Relationship = BoConditionRelationship.cr_OR;
                        oC_2 = oCond_2.Add();
                        oC_2.Alias = "QryGroup7";
                        oC_2.CondVal = "Y";
                        oC_2.Operation = BoConditionOperation.co_EQUAL;
                        oC_2.BracketCloseNum = 1;
                        oC_2.Relationship = BoConditionRelationship.cr_AND;
                        oC_2 = oCond_2.Add();
                        oC_2.Alias = "validFor";
                        oC_2.CondVal = "Y";
                        oC_2.Operation = BoConditionOperation.co_EQUAL;
                        oCFL.SetConditions(oCond_2);
                        return;

                }
            }
        }
    }
}
