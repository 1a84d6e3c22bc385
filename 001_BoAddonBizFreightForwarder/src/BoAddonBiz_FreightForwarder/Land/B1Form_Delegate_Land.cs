/*
 * Configures the land variant of the delegation form by giving its base class the LN table names,
 * object codes and summed fields. It also narrows the business partner choose-from lists. The
 * property overrides return fixed strings. FormInfoSetting sets the form type and file name before
 * handing over to the base. The single event handler sets conditions on four choose-from lists
 * just before they open, filtering partners by property flags and by validFor.
 */
using BoAddonBiz_FreightForwarder.BusinessBase;
using SAPBoAddon;
using SAPBoAddon.B1AddonBase;
using SAPbobsCOM;
using SAPbouiCOM;
using System.Windows.Forms;

namespace BoAddonBiz_FreightForwarder.Land
{
    /// <summary>
    /// The form type in this attribute matches the one FormInfoSetting assigns,
    /// PELVIVIO_LN_Delegate.
    /// </summary>
    [ControlB1Form(IsNew = true, FormType = "PELVIVIO_LN_Delegate")]
    class B1Form_Delegate_Land : B1Form_Delegate_Base
    {
        protected override string PELVIVIO_ODLG
        {
            get { return "@PELVIVIO_LN_ODLG"; }
        }

        protected override string PELVIVIO_DLG1
        {
            get { return "@PELVIVIO_LN_DLG1"; }
        }

        protected override string PELVIVIO_DLG2
        {
            get { return "@PELVIVIO_LN_DLG2"; }
        }

        protected override string PELVIVIO_DLG3
        {
            get { return "@PELVIVIO_LN_DLG3"; }
        }

        protected override string PELVIVIO_DLG4
        {
            get { return "@PELVIVIO_LN_DLG4"; }
        }

        protected override string PELVIVIO_OQOT
        {
            get { return "@PELVIVIO_LN_OQOT"; }
        }

        protected override string PELVIVIO_QOT3
        {
            get { return "@PELVIVIO_LN_QOT3"; }
        }

        protected override string PELVIVIO_OSOD
        {
            get { return "@PELVIVIO_LN_OSOD"; }
        }

        protected override string PELVIVIO_SOD1
        {
            get { return "@PELVIVIO_LN_SOD1"; }
        }

        protected override string PELVIVIO_SOD2
        {
            get { return "@PELVIVIO_LN_SOD2"; }
        }

        protected override string PELVIVIO_SOD3
        {
            get { return "@PELVIVIO_LN_SOD3"; }
        }

        protected override string BusinessType
        {
            get { return "LN"; }
        }
        /// <summary>
        /// The LN business operation is the target object, and the LN sales order and LN quote are
        /// the source objects.
        /// </summary>
        protected override string TargetObject
        {
            get
            {
                return "PELVIVIO_LN_BusinessOpera";
            }
        }
        protected override string SourceSalesOrderObject
        {
            get
            {
                return "PELVIVIO_LN_SalesOrder";
            }
        }

        protected override string SourceQuoteObject
        {
            get
            {
                return "PELVIVIO_LN_Quote";
            }
        }
        /// <summary>
        /// Each entry is two field names joined by a colon, and in all five entries both names are
        /// the same, for example U_Volume:U_Volume. A new array is built on every read.
        /// </summary>
        protected override string[] SumMapping
        {
            get
            {
                return new string[] { 
                    "U_Quantity:U_Quantity",
                    "U_GrossWeight:U_GrossWeight",
                    "U_BillingWeight:U_BillingWeight",
                    "U_Volume:U_Volume",
                    "U_CargoValue:U_CargoValue"
                };
            }
        }
        /// <summary>
        /// Type and file name are set before base.FormInfoSetting runs, so the base sees them; the
        /// file name resolves to PELVIVIO_LN_DelegateForm.srf.
        /// </summary>
        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_LN_Delegate";
            FormSetting.FormFileName = "PELVIVIO_LN_Delegate".ToString() + "Form.srf";
            base.FormInfoSetting(FormSetting);
        }
        public B1Form_Delegate_Land()
        {
            frm_ChooseFormListEvent += new IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_Delegate_Land_frm_ChooseFormListEvent);
        }


        void B1Form_Delegate_Land_frm_ChooseFormListEvent(B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            SAPbobsCOM.Recordset targetRs = (SAPbobsCOM.Recordset)SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset);

            // Conditions are applied only in the before-action event; the after-action event
            // passes through unchanged.
            if (pVal.BeforeAction)
            {
                ChooseFromList cfl = CurrentForm.ChooseFromLists.Item(pVal.ChooseFromListUID);
                switch (pVal.ChooseFromListUID)
                {
                    // Both agency lists use QryGroup7 = Y AND validFor = Y. The QryGroup fields
                    // are business partner property flags, and validFor is the partner's active
                    // flag.
                    case "CFL_EPAgencyNameCardCode":
                        {
                            SAPbouiCOM.Conditions cons = new SAPbouiCOM.Conditions();
                            Condition con = cons.Add();
                            con.Alias = "QryGroup7";
                            con.CondVal = "Y";
                            con.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL;
                            con.Relationship = SAPbouiCOM.BoConditionRelationship.cr_AND;

                            con = cons.Add();
                            con.Alias = "validFor";
                            con.CondVal = "Y";
                            // The last condition needs no Relationship because no condition
                            // follows it.
                            con.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL;

                            cfl.SetConditions(cons);
                        }
                        break;
                    // Uses the same filter as the EP agency list.
                    case "CFL_TPAgencyNameCardCode":
                        {
                            SAPbouiCOM.Conditions cons = new SAPbouiCOM.Conditions();
                            Condition con = cons.Add();
                            con.Alias = "QryGroup7";
                            con.CondVal = "Y";
                            con.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL;
                            con.Relationship = SAPbouiCOM.BoConditionRelationship.cr_AND;

                            con = cons.Add();
                            con.Alias = "validFor";
                            con.CondVal = "Y";
                            con.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL;

                            cfl.SetConditions(cons);
                        }
                        break;

                    // Two UIDs share one case, so the SP agency and carrier lists get the same
                    // filter: any active partner with property 5, 6 or 7. For example, a partner
                    // with only QryGroup6 = Y and validFor = Y is listed, but one with QryGroup6 =
                    // Y and validFor = N is not.
                    case "CFL_SPAgencyInfoCardCode":
                    case "CFL_CarrierNameCardCode":
                        {
                            SAPbouiCOM.Conditions cons = new SAPbouiCOM.Conditions();
                            Condition con = cons.Add();
                            con.Alias = "QryGroup5";
                            con.CondVal = "Y";
                            con.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL;
                            con.BracketOpenNum = 1;
                            // Brackets group the property conditions, so this reads as
                            // (QryGroup5 OR QryGroup6 OR QryGroup7) AND validFor.
                            con.Relationship = SAPbouiCOM.BoConditionRelationship.cr_OR;


                            con = cons.Add();
                            con.Alias = "QryGroup6";
                            con.CondVal = "Y";
                            con.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL;
                            con.Relationship = SAPbouiCOM.BoConditionRelationship.cr_OR;


                            con = cons.Add();
                            con.Alias = "QryGroup7";
                            con.CondVal = "Y";
                            con.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL;
                            // BracketCloseNum closes the group opened on the QryGroup5 condition,
                            // and cr_AND joins that whole group to the validFor condition.
                            con.BracketCloseNum = 1;
                            con.Relationship = SAPbouiCOM.BoConditionRelationship.cr_AND;

                            con = cons.Add();
                            con.Alias = "validFor";
                            con.CondVal = "Y";
                            con.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL;

                            // SetConditions replaces any conditions the list had before, so each
                            // opening starts from this set alone.
                            cfl.SetConditions(cons);
                        }
                        break;
                }
            }
        }
    }
}
