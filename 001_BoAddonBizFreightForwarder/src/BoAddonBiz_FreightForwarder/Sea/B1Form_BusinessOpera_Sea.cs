/*
 * Configures the sea-freight ("SE") variant of a business operation form on top of the shared base
 * class. The property overrides hand the base class sea-specific user-table names, summed field
 * pairs, the business type code and the service checkbox definitions. FormInfoSetting decides
 * which items stay editable in status R and binds the "mtxService" matrix to the BNO6 table.
 * InitializeForm fills combo boxes and derives the header U_ServiceType from U_ContainerType. The
 * choose-from-list handler filters business partner lists before they open and copies the picked
 * row into the header afterwards. The menu handler takes over row add and delete on the service
 * matrix and resets a flag after duplication.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using SAPBoAddon;
using SAPBoAddon.B1AddonBase;
using B1Assistant = SAPBoAddon.B1Assistant;
using SAPbobsCOM;
using SAPbouiCOM;
using System.Data;
using System.Runtime.InteropServices;

namespace BoAddonBiz_FreightForwarder.Sea
{
    [BusinessBase.ControlB1Form(IsNew = true, FormType = "PELVIVIO_SE_BusinessOpera")]
    partial class B1Form_BusinessOpera_Sea : BusinessBase.B1Form_BusinessOperation_Base
    {
        #region Properties MddTableOrFieldName
        /// <summary>
        /// These overrides give the base class sea-specific names for the tables it declares;
        /// DBDataSources.Item in this file looks tables up by these exact strings, so each value
        /// must match a data source defined on the form.
        /// </summary>
        protected override string PELVIVIO_OBNO
        {
            get { return "@PELVIVIO_SE_OBNO"; }
        }
        protected override string PELVIVIO_BNO1
        {
            get { return "@PELVIVIO_SE_BNO1"; }
        }
        protected override string PELVIVIO_BNO2
        {
            get { return "@PELVIVIO_SE_BNO2"; }
        }
        protected override string PELVIVIO_BNO3
        {
            get { return "@PELVIVIO_SE_BNO3"; }
        }

        protected override string PELVIVIO_BNO4
        {
            get { return "@PELVIVIO_SE_BNO4"; }
        }
        protected override string PELVIVIO_BNO5
        {
            get { return "@PELVIVIO_SE_BNO5"; }
        }

        protected override string PELVIVIO_ODLG
        {
            get { return "@PELVIVIO_SE_ODLG"; }
        }
        protected override string PELVIVIO_DLG1
        {
            get { return "@PELVIVIO_SE_DLG1"; }
        }
        protected override string PELVIVIO_DLG2
        {
            get { return "@PELVIVIO_SE_DLG2"; }
        }
        protected override string PELVIVIO_DLG3
        {
            get { return "@PELVIVIO_SE_DLG3"; }
        }
        protected override string PELVIVIO_DLG6
        {
            get { return "@PELVIVIO_SE_DLG6"; }
        }
        /// <summary>
        /// This property is private and not an override. It names the table behind the service
        /// matrix, used both as MatrixSetting.TableName and by ClearDBDS.
        /// </summary>
        string PELVIVIO_BNO6
        {
            get { return "@PELVIVIO_SE_BNO6"; }
        }
        protected override string PELVIVIO_AirOrder
        {
            // Unlike the table names above, these two values carry no leading @ and use the FF
            // prefix rather than SE.
            get { return "PELVIVIO_FF_AirOrder"; }
        }
        protected override string PELVIVIO_AirOrderUsed
        {
            get { return "PELVIVIO_FF_AirOrderUsed"; }
        }
        protected override string PELVIVIO_OAOU
        {
            get { return "@PELVIVIO_FF_OAOU"; }
        }
        protected override string PELVIVIO_OAOD
        {
            get { return "@PELVIVIO_FF_OAOD"; }
        }


    protected override string SourceObject
    {
        get { return "PELVIVIO_SE_Delegate"; }
    }

    /// <summary>
    /// Each entry is a pair of field names joined by a colon. Only the last pair joins two
    /// different names, U_CargoValue and U_InvoiceValue.
    /// </summary>
    protected override string[] SumMapping
    {
        get
        {
            return new string[]
            { 
                "U_Quantity:U_Quantity",
                "U_GrossWeight:U_GrossWeight",
                "U_BillingWeight:U_BillingWeight",
                "U_Volume:U_Volume",
                "U_CargoValue:U_InvoiceValue"
            };
        }
    }

    protected override string BusinessType
    {
        get
        {
            return "SE";
        }
    }

    /// <summary>
    /// Each entry has seven colon-separated parts: the checkbox UID, the button UID, a UID name,
    /// the header flag field, an object name, the tables joined by "/", and a display label. The
    /// table part holds one to three names; the packing entry, for example, lists OPCK, PCK1 and
    /// PCK2.
    /// </summary>
    protected override string[] CB_LABEL_UDS_DBDS_OBJECT_TABLE_DESC
    {
        get
        {
            return new string[]{
                "cb_opup:btn_opup:OPUP_UID:U_IsPickup:PELVIVIO_SE_Pickup:@PELVIVIO_SE_OPUP:提货",
                "cb_oisu:btn_oisu:OISU_UID:U_IsInsure:PELVIVIO_SE_Insure:@PELVIVIO_SE_OISU:投保",
                "cb_oatc:btn_oact:OATC_UID:U_IsCustoms:PELVIVIO_SE_ApplyCustoms:@PELVIVIO_SE_OATC/@PELVIVIO_SE_ATC1:出口报关/报检",
                "cb_ostg:btn_ostg:OSTG_UID:U_IsWarehouse:PELVIVIO_SE_Storage:@PELVIVIO_SE_OSTG/@PELVIVIO_SE_STG1:仓储",
                "cb_odlv:btn_odlv:ODLV_UID:U_IsDelivery:PELVIVIO_SE_Deliver:@PELVIVIO_SE_ODLV:送货",
                "cb_octc:btn_octc:OCTC_UID:U_IsClearance:PELVIVIO_SE_Clearance:@PELVIVIO_SE_OCTC/@PELVIVIO_SE_CTC1:进口报关/报检",
                "cb_oarp:btn_oarp:OARP_UID:U_IsArrivePort:PELVIVIO_SE_ArrivePort:@PELVIVIO_SE_OARP:到港",
                "cb_opck:btn_opck:OPCK_UID:U_IsBox:PELVIVIO_SE_Packing:@PELVIVIO_SE_OPCK/@PELVIVIO_SE_PCK1/@PELVIVIO_SE_PCK2:装箱"
            };
        }
    }

    #endregion

    #region Init FormInfoSetting and set control for control event and menu
    /// <summary>
    /// Hooks this instance's handlers to the base class's item, form-data, menu and
    /// choose-from-list events, so they fire for this form only.
    /// </summary>
    public B1Form_BusinessOpera_Sea()
        {
            this.frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_BusinessOpera_Sea_frm_ItemEvent);
            this.frm_FormDataEvent += new IB1FormEvents.B1FormDataEventEventHandler(B1Form_BusinessOpera_Sea_frm_FormDataEvent);
            this.frm_MenuEvent += new IB1FormEvents.B1MenuEventEventHandler(B1Form_BusinessOpera_Sea_frm_MenuEvent);
            this.frm_ChooseFormListEvent += new IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_BusinessOpera_Sea_frm_ChooseFormListEvent);
        }

        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_SE_BusinessOpera";
            // The form layout is loaded from "PELVIVIO_SE_BusinessOperaForm.srf", which is built
            // from the form type.
            FormSetting.FormFileName = FormSetting.FormType.ToString() + "Form.srf";

            // Item "7" is the item the mode settings treat as the status item; the browse-mode
            // entry below is keyed by its value "R".
            FormSetting.FormModeSetting.StatusItemUID = "7";

            BrowseModeSetting bMode;
            // These sixteen items stay enabled in browse mode even though the form is otherwise
            // read-only there.
            string[] itmBrowseModeEnable = new string[] {
                "334",
                "340",
                "342",
                "344",
                "350",
                "336",
                "346",
                "352",
                "338",
                "348",
                "354",
                "356",
                "Upload",
                "FileAdd",
                "FileDel",
                "105"
            };
            // These eleven items are neither force-enabled nor force-disabled: they are only
            // excluded from the disable list built below.
            string[] fixExpItems = new string[] {
                "btn_Send",
                "btn_Fee",
                "CaPrevious",
                "CargoNext",
                "CarSurvey",
                "PtPrevious",
                "PortNext",
                "PrtSurvey",
                "FlPrevious",
                "FileNext",
                "FleSurvey"
            };
            // Merges the two lists into one 27-element exclusion array, with the enabled items
            // first and the fixed items from index 16.
            string[] expItems = new string[itmBrowseModeEnable.Length + fixExpItems.Length];
            itmBrowseModeEnable.CopyTo(expItems, 0);
            fixExpItems.CopyTo(expItems, itmBrowseModeEnable.Length);

            bMode = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            bMode.Status = "R";
            bMode.itmBrowseModeEnable = itmBrowseModeEnable;
            // Utils.GetFormItems is given the form XML and the 27 names in expItems; the items it
            // returns are disabled while the status is R.
            bMode.itmBrowseModeDisable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, expItems, null);

            // The browse-mode entry is added before the base setup runs, and the service matrix is
            // registered after it.
            base.FormInfoSetting(FormSetting);

            FormSetting.MatrixSetting.MtxUID = "mtxService";
            FormSetting.MatrixSetting.NotAllowNoLineSave = false;
            FormSetting.MatrixSetting.AutoAddNewLine = true;
            FormSetting.MatrixSetting.MenuAddNewLine = false;
            // col_1 is the auto line key column and col_f the primary line column. Both column
            // names are used again by the menu handler's add and delete calls.
            FormSetting.MatrixSetting.AutoLineKeyCol = "col_1";
            FormSetting.MatrixSetting.BeforeSaveDeleteNoValueLine = false;
            FormSetting.MatrixSetting.BeforeSaveFixDbDataSourceData = false;
            FormSetting.MatrixSetting.TableKeyField = "LineId";
            FormSetting.MatrixSetting.TableVisOrder = "VisOrder";
            FormSetting.MatrixSetting.PrimaryLineCol = "col_f";
            // The matrix rows are stored in the BNO6 table, keyed by LineId and ordered by
            // VisOrder.
            FormSetting.MatrixSetting.TableName = PELVIVIO_BNO6;
            // Add registers the matrix settings assigned above, so every property must be set
            // before this call.
            FormSetting.MatrixSetting.Add();
        }

        /// <summary>
        /// The base handler runs first. Afterwards, entering browse mode clicks the "FCL" item,
        /// while find, add and any other mode do nothing extra.
        /// </summary>
        protected override void FormEditModeChange(frmItemEditMode frmEditMode)
        {
            base.FormEditModeChange(frmEditMode);

            switch (frmEditMode)
            {
                case frmItemEditMode.fe_BrowseMode:

                    CurrentForm.Items.Item("FCL").Click(BoCellClickType.ct_Regular);
                    break;
                case frmItemEditMode.fe_FindMode:
                    break;
                case frmItemEditMode.fe_AddMode:
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Runs the base initialization first so the data sources are loaded, then fills the matrix
        /// and item combo boxes, reloads the matrix and derives U_ServiceType.
        /// </summary>
        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            Recordset oitmRecordSet = (Recordset)SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);

            base.InitializeForm(InitPar);
            //初始化Matrix的ComboBox控件
            Utils.InitialMatrixComboBox(SBOCompany, CurrentForm.Items.Item("mtxService").Specific, "col_1", "Code", "Name", "@PELVIVIO_FF_OBOX", "Code", null, null, true, true);

            //装卸方式
            Utils.InitialItemComboBox(SBOCompany,
                      CurrentForm.Items.Item("cargo_46"), "Code", "Name", "@PELVIVIO_FF_OPRI",
                        "Code", null,
                    "U_Type = N'Number' OR U_Type = N'Pack'", true, false, true
                        );
            if (Marshal.IsComObject(oitmRecordSet)) Marshal.FinalReleaseComObject(oitmRecordSet);
            ((Matrix)CurrentForm.Items.Item("mtxService").Specific).LoadFromDataSource();
            // Accepts both text and numeric container codes. For "FCL" or "1", a BNO4 U_BoxQty of
            // "2x40GP" would be copied as-is into U_ServiceType. "LCL"/"2" writes "LCL", and
            // "BREAKBULK"/"3" writes "BULK". Any other value, including empty, leaves
            // U_ServiceType unchanged.
            switch (CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).GetValue("U_ContainerType", 0).Trim())
            {
                case "FCL":
                case "1":
                    CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).SetValue("U_ServiceType", 0, CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_BNO4).GetValue("U_BoxQty", 0));
                    break;
                case "LCL":
                case "2":
                    CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).SetValue("U_ServiceType", 0, "LCL");
                    break;
                case "BREAKBULK":
                case "3":
                    CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).SetValue("U_ServiceType", 0, "BULK");
                    break;
            }


        }

        /// <summary>
        /// 初始化控件销售类型，出口类型-箱量
        /// </summary>
        protected override void Combobox_Initialize()
        {
            // One recordset is shared by the three Utils calls that take a recordset; the last
            // call receives SBOCompany instead.
            Recordset oitmRecordSet = (Recordset)SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);

            // The cargo and main combo boxes are filled from the UID-to-field maps declared in the
            // base class.
            Utils.ComboBox_Cargo_Initial(oitmRecordSet, CurrentForm, Cargo_ComboBoxUID_Field);

            Utils.ComboBox_Main_Initial(oitmRecordSet, CurrentForm, BnsOperation_ComboBoxUID_Field);

            Utils.ComboBox_InitialItem(oitmRecordSet, CurrentForm.Items.Item("1000051"), "Code", "Name", "@PELVIVIO_SE_TSCL", "Code", null, true, true);

            // Item "336" is one of the items kept enabled in browse mode. Its list comes from
            // @PELVIVIO_FF_DTYP, passing "CAST(Code AS INT)" where the other calls pass "Code".
            Utils.InitialItemComboBox(SBOCompany,
                      CurrentForm.Items.Item("336"), "Code", "Name", "@PELVIVIO_FF_DTYP",
                        "CAST(Code AS INT)", null, null, true, true, true);
        }

        #endregion


        /// <summary>
        /// Before the list opens, the handler replaces the list's filter for the matching UID.
        /// After a choice, it copies the first selected row into header fields at the header data
        /// source's current offset. UIDs not named in a branch pass through untouched.
        /// </summary>
        void B1Form_BusinessOpera_Sea_frm_ChooseFormListEvent(B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            DBDataSource mySHeaderDbds = null;
            Recordset oitmRecordSetLine;

                oitmRecordSetLine = (Recordset)SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);

            if (pVal.Before_Action)
            {
                // SetConditions replaces any earlier filter, so the conditions are rebuilt every
                // time the list opens.
                SAPbouiCOM.ChooseFromList oChooseFromList = CurrentForm.ChooseFromLists.Item(pVal.ChooseFromListUID);
                switch (pVal.ChooseFromListUID)
                {
                    case "CFL_BookingAgentCardCode":
                        // QryGroupN and validFor are business partner fields: numbered property
                        // flags and the active flag.
                        Conditions oCond_BookingAgent = new Conditions();
                        // SetConditions applies each condition's Relationship to the next one in
                        // order, and the brackets group the flags. Here that reads (QryGroup4 OR
                        // QryGroup5 OR QryGroup7 OR QryGroup13) AND validFor = Y.
                        Condition oCond_BookingAgent_item = oCond_BookingAgent.Add();
                        oCond_BookingAgent_item.BracketOpenNum = 1;
                        oCond_BookingAgent_item.Alias = "QryGroup4";
                        oCond_BookingAgent_item.CondVal = "Y";
                        oCond_BookingAgent_item.Operation = BoConditionOperation.co_EQUAL;
                        oCond_BookingAgent_item.Relationship = BoConditionRelationship.cr_OR;

                        oCond_BookingAgent_item = oCond_BookingAgent.Add();
                        oCond_BookingAgent_item.Alias = "QryGroup5";
                        oCond_BookingAgent_item.CondVal = "Y";
                        oCond_BookingAgent_item.Operation = BoConditionOperation.co_EQUAL;
                        oCond_BookingAgent_item.Relationship = BoConditionRelationship.cr_OR;

                        oCond_BookingAgent_item = oCond_BookingAgent.Add();
                        oCond_BookingAgent_item.Alias = "QryGroup7";
                        oCond_BookingAgent_item.CondVal = "Y";
                        oCond_BookingAgent_item.Operation = BoConditionOperation.co_EQUAL;
                        oCond_BookingAgent_item.Relationship = BoConditionRelationship.cr_OR;

                        oCond_BookingAgent_item = oCond_BookingAgent.Add();
                        oCond_BookingAgent_item.Alias = "QryGroup13";
                        oCond_BookingAgent_item.CondVal = "Y";
                        oCond_BookingAgent_item.Operation = BoConditionOperation.co_EQUAL;
                        oCond_BookingAgent_item.BracketCloseNum = 1;
                        oCond_BookingAgent_item.Relationship = BoConditionRelationship.cr_AND;

                        oCond_BookingAgent_item = oCond_BookingAgent.Add();
                        oCond_BookingAgent_item.Alias = "validFor";
                        oCond_BookingAgent_item.CondVal =  "Y" ;
                        oCond_BookingAgent_item.Operation = BoConditionOperation.co_EQUAL;

                        oChooseFromList.SetConditions(oCond_BookingAgent);
                        break;
                    // No brackets are needed here because there is only one property: QryGroup4
                    // AND validFor = Y.
                    case "CFL_OCRD_F":
                        Conditions oCond_OCRD_F = new Conditions();
                        Condition oCond_OCRD_F_item = oCond_OCRD_F.Add();
                        oCond_OCRD_F_item.Alias = "QryGroup4";
                        oCond_OCRD_F_item.CondVal = "Y";
                        oCond_OCRD_F_item.Operation = BoConditionOperation.co_EQUAL;
                        oCond_OCRD_F_item.Relationship = BoConditionRelationship.cr_AND;

                        oCond_OCRD_F_item = oCond_OCRD_F.Add();
                        oCond_OCRD_F_item.Alias = "validFor";
                        oCond_OCRD_F_item.CondVal =  "Y" ;
                        oCond_OCRD_F_item.Operation = BoConditionOperation.co_EQUAL;

                        oChooseFromList.SetConditions(oCond_OCRD_F);

                        break;

                    // Filters to partners with property 7 or 13 that are active. CFL_OCRD_T below
                    // builds the same filter.
                    case "CFL_OCRD_TP":
                        Conditions oCond_OCRD_TP = new Conditions();
                        Condition oCond_OCRD_TP_item = oCond_OCRD_TP.Add();
                        oCond_OCRD_TP_item.BracketOpenNum = 1;
                        oCond_OCRD_TP_item.Alias = "QryGroup7";
                        oCond_OCRD_TP_item.CondVal ="Y";
                        oCond_OCRD_TP_item.Operation = BoConditionOperation.co_EQUAL;
                        oCond_OCRD_TP_item.Relationship = BoConditionRelationship.cr_OR;

                        oCond_OCRD_TP_item = oCond_OCRD_TP.Add();
                        oCond_OCRD_TP_item.Alias = "QryGroup13";
                        oCond_OCRD_TP_item.CondVal = "Y";
                        oCond_OCRD_TP_item.Operation = BoConditionOperation.co_EQUAL;
                        oCond_OCRD_TP_item.BracketCloseNum = 1;
                        oCond_OCRD_TP_item.Relationship = BoConditionRelationship.cr_AND;

                        oCond_OCRD_TP_item = oCond_OCRD_TP.Add();
                        oCond_OCRD_TP_item.Alias = "validFor";
                        oCond_OCRD_TP_item.CondVal = "Y";
                        oCond_OCRD_TP_item.Operation = BoConditionOperation.co_EQUAL;

                        oChooseFromList.SetConditions(oCond_OCRD_TP);

                        break;

                    case "CFL_OCRD_T":
                        Conditions oCond_OCRD_T = new Conditions();
                        Condition oCond_OCRD_T_item = oCond_OCRD_T.Add();
                        oCond_OCRD_T_item.BracketOpenNum = 1;
                        oCond_OCRD_T_item.Alias = "QryGroup7";
                        oCond_OCRD_T_item.CondVal = "Y";
                        oCond_OCRD_T_item.Operation = BoConditionOperation.co_EQUAL;
                        oCond_OCRD_T_item.Relationship = BoConditionRelationship.cr_OR;

                        oCond_OCRD_T_item = oCond_OCRD_T.Add();
                        oCond_OCRD_T_item.Alias = "QryGroup13";
                        oCond_OCRD_T_item.CondVal =  "Y" ;
                        oCond_OCRD_T_item.Operation = BoConditionOperation.co_EQUAL;
                        oCond_OCRD_T_item.BracketCloseNum = 1;
                        oCond_OCRD_T_item.Relationship = BoConditionRelationship.cr_AND;

                        oCond_OCRD_T_item = oCond_OCRD_T.Add();
                        oCond_OCRD_T_item.Alias = "validFor";
                        oCond_OCRD_T_item.CondVal =  "Y" ;
                        oCond_OCRD_T_item.Operation = BoConditionOperation.co_EQUAL;

                        oChooseFromList.SetConditions(oCond_OCRD_T);
                        break;
                    // Filters to partners with property 7, 11, 12 or 13 that are active.
                    // CFL_OCRD_SD below builds the same filter.
                    case "CFL_OCRD_ED":
                        Conditions oCond_OCRD_ED = new Conditions();
                        Condition oCond_OCRD_ED_item = oCond_OCRD_ED.Add();
                        oCond_OCRD_ED_item.BracketOpenNum = 1;
                        oCond_OCRD_ED_item.Alias = "QryGroup7";
                        oCond_OCRD_ED_item.CondVal =  "Y" ;
                        oCond_OCRD_ED_item.Operation = BoConditionOperation.co_EQUAL;
                        oCond_OCRD_ED_item.Relationship = BoConditionRelationship.cr_OR;

                        oCond_OCRD_ED_item = oCond_OCRD_ED.Add();
                        oCond_OCRD_ED_item.Alias = "QryGroup11";
                        oCond_OCRD_ED_item.CondVal =  "Y" ;
                        oCond_OCRD_ED_item.Operation = BoConditionOperation.co_EQUAL;
                        oCond_OCRD_ED_item.Relationship = BoConditionRelationship.cr_OR;

                        oCond_OCRD_ED_item = oCond_OCRD_ED.Add();
                        oCond_OCRD_ED_item.Alias = "QryGroup12";
                        oCond_OCRD_ED_item.CondVal =  "Y" ;
                        oCond_OCRD_ED_item.Operation = BoConditionOperation.co_EQUAL;
                        oCond_OCRD_ED_item.Relationship = BoConditionRelationship.cr_OR;

                        oCond_OCRD_ED_item = oCond_OCRD_ED.Add();
                        oCond_OCRD_ED_item.Alias = "QryGroup13";
                        oCond_OCRD_ED_item.CondVal ="Y" ;
                        oCond_OCRD_ED_item.Operation = BoConditionOperation.co_EQUAL;
                        oCond_OCRD_ED_item.BracketCloseNum = 1;
                        oCond_OCRD_ED_item.Relationship = BoConditionRelationship.cr_AND;

                        oCond_OCRD_ED_item = oCond_OCRD_ED.Add();
                        oCond_OCRD_ED_item.Alias = "validFor";
                        oCond_OCRD_ED_item.CondVal =  "Y" ;
                        oCond_OCRD_ED_item.Operation = BoConditionOperation.co_EQUAL;

                        oChooseFromList.SetConditions(oCond_OCRD_ED);

                        break;
                    case "CFL_OCRD_SD":
                        Conditions oCond_OCRD_SD = new Conditions();
                        Condition oCond_OCRD_SD_item = oCond_OCRD_SD.Add();
                        oCond_OCRD_SD_item.BracketOpenNum = 1;
                        oCond_OCRD_SD_item.Alias = "QryGroup7";
                        oCond_OCRD_SD_item.CondVal =  "Y" ;
                        oCond_OCRD_SD_item.Operation = BoConditionOperation.co_EQUAL;
                        oCond_OCRD_SD_item.Relationship = BoConditionRelationship.cr_OR;

                        oCond_OCRD_SD_item = oCond_OCRD_SD.Add();
                        oCond_OCRD_SD_item.Alias = "QryGroup11";
                        oCond_OCRD_SD_item.CondVal = "Y";
                        oCond_OCRD_SD_item.Operation = BoConditionOperation.co_EQUAL;
                        oCond_OCRD_SD_item.Relationship = BoConditionRelationship.cr_OR;

                        oCond_OCRD_SD_item = oCond_OCRD_SD.Add();
                        oCond_OCRD_SD_item.Alias = "QryGroup12";
                        oCond_OCRD_SD_item.CondVal =  "Y" ;
                        oCond_OCRD_SD_item.Operation = BoConditionOperation.co_EQUAL;
                        oCond_OCRD_SD_item.Relationship = BoConditionRelationship.cr_OR;

                        oCond_OCRD_SD_item = oCond_OCRD_SD.Add();
                        oCond_OCRD_SD_item.Alias = "QryGroup13";
                        oCond_OCRD_SD_item.CondVal =  "Y" ;
                        oCond_OCRD_SD_item.Operation = BoConditionOperation.co_EQUAL;
                        oCond_OCRD_SD_item.BracketCloseNum = 1;
                        oCond_OCRD_SD_item.Relationship = BoConditionRelationship.cr_AND;

                        oCond_OCRD_SD_item = oCond_OCRD_SD.Add();
                        oCond_OCRD_SD_item.Alias = "validFor";
                        oCond_OCRD_SD_item.CondVal =  "Y" ;
                        oCond_OCRD_SD_item.Operation = BoConditionOperation.co_EQUAL;

                        oChooseFromList.SetConditions(oCond_OCRD_SD);

                        break;
                    // Filters to partners with property 11 or 12 that are active. CFL_OCRD_R below
                    // builds the same filter.
                    case "CFL_OCRD_S":
                        Conditions oCond_OCRD_S = new Conditions();
                        Condition oCond_OCRD_S_item = oCond_OCRD_S.Add();
                        oCond_OCRD_S_item.BracketOpenNum = 1;
                        oCond_OCRD_S_item.Alias = "QryGroup11";
                        oCond_OCRD_S_item.CondVal = "Y";
                        oCond_OCRD_S_item.Operation = BoConditionOperation.co_EQUAL;
                        oCond_OCRD_S_item.Relationship = BoConditionRelationship.cr_OR;

                        oCond_OCRD_S_item = oCond_OCRD_S.Add();
                        oCond_OCRD_S_item.Alias = "QryGroup12";
                        oCond_OCRD_S_item.CondVal =  "Y" ;
                        oCond_OCRD_S_item.Operation = BoConditionOperation.co_EQUAL;
                        oCond_OCRD_S_item.BracketCloseNum = 1;
                        oCond_OCRD_S_item.Relationship = BoConditionRelationship.cr_AND;

                        oCond_OCRD_S_item = oCond_OCRD_S.Add();
                        oCond_OCRD_S_item.Alias = "validFor";
                        oCond_OCRD_S_item.CondVal =  "Y" ;
                        oCond_OCRD_S_item.Operation = BoConditionOperation.co_EQUAL;

                        oChooseFromList.SetConditions(oCond_OCRD_S);
                        break;
                    case "CFL_OCRD_R":

                        Conditions oCond_OCRD_R = new Conditions();
                        Condition oCond_OCRD_R_item = oCond_OCRD_R.Add();
                        oCond_OCRD_R_item.BracketOpenNum = 1;
                        oCond_OCRD_R_item.Alias = "QryGroup11";
                        oCond_OCRD_R_item.CondVal =  "Y" ;
                        oCond_OCRD_R_item.Operation = BoConditionOperation.co_EQUAL;
                        oCond_OCRD_R_item.Relationship = BoConditionRelationship.cr_OR;

                        oCond_OCRD_R_item = oCond_OCRD_R.Add();
                        oCond_OCRD_R_item.Alias = "QryGroup12";
                        oCond_OCRD_R_item.CondVal =  "Y" ;
                        oCond_OCRD_R_item.Operation = BoConditionOperation.co_EQUAL;
                        oCond_OCRD_R_item.BracketCloseNum = 1;
                        oCond_OCRD_R_item.Relationship = BoConditionRelationship.cr_AND;

                        oCond_OCRD_R_item = oCond_OCRD_R.Add();
                        oCond_OCRD_R_item.Alias = "validFor";
                        oCond_OCRD_R_item.CondVal =  "Y" ;
                        oCond_OCRD_R_item.Operation = BoConditionOperation.co_EQUAL;

                        oChooseFromList.SetConditions(oCond_OCRD_R);
                        break;
                }
            }
            else
            {
                #region   Handled selected Objects
                // Only row 0 of the selection is read, so if several rows are chosen, only the
                // first is used.
                SAPbouiCOM.DataTable FlChooseValues = pVal.SelectedObjects;
                switch (pVal.ChooseFromListUID)
                {
                    case "CFL_BookingAgentCardCode":
                        
                            mySHeaderDbds = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO);
                            mySHeaderDbds.SetValue("U_BookingAgentCode", mySHeaderDbds.Offset, FlChooseValues.GetValue("CardCode", 0).ToString());
                            // Falls back to the foreign name when the name is empty. CardName ""
                            // with CardFName "ACME Ltd" stores "ACME Ltd"; a non-empty CardName
                            // always wins.
                            mySHeaderDbds.SetValue("U_BookingAgentName", mySHeaderDbds.Offset, string.IsNullOrEmpty(FlChooseValues.GetValue("CardName", 0).ToString()) ? FlChooseValues.GetValue("CardFName", 0).ToString() : FlChooseValues.GetValue("CardName", 0).ToString());
                        break;

                    // This UID gets no filter in the before-action branch. The chosen port's
                    // DocEntry goes into the code field, alongside its U_PortCode and English
                    // name.
                    case "CFL_PORT_R":
                        mySHeaderDbds = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO);
                        mySHeaderDbds.SetValue("U_ReceiptPortCode", mySHeaderDbds.Offset, FlChooseValues.GetValue("DocEntry", 0).ToString());
                        mySHeaderDbds.SetValue("U_ReceiptPortThCode", mySHeaderDbds.Offset, FlChooseValues.GetValue("U_PortCode", 0).ToString());
                        mySHeaderDbds.SetValue("U_ReceiptPort", mySHeaderDbds.Offset, FlChooseValues.GetValue("U_PortNameE", 0).ToString());

                        break;
                    case "CFL_OCRD_R":
                        mySHeaderDbds = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO);
                        mySHeaderDbds.SetValue("U_ReceiverCode", mySHeaderDbds.Offset, FlChooseValues.GetValue("CardCode", 0).ToString());
                        mySHeaderDbds.SetValue("U_Receiver", mySHeaderDbds.Offset, string.IsNullOrEmpty(FlChooseValues.GetValue("CardName", 0).ToString()) ? FlChooseValues.GetValue("CardFName", 0).ToString() : FlChooseValues.GetValue("CardName", 0).ToString());
                        break;
                    case "CFL_OCRD_S":
                        mySHeaderDbds = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO);
                        mySHeaderDbds.SetValue("U_SenderCode", mySHeaderDbds.Offset, FlChooseValues.GetValue("CardCode", 0).ToString());
                        mySHeaderDbds.SetValue("U_Sender", mySHeaderDbds.Offset, string.IsNullOrEmpty(FlChooseValues.GetValue("CardName", 0).ToString()) ? FlChooseValues.GetValue("CardFName", 0).ToString() : FlChooseValues.GetValue("CardName", 0).ToString());
                        break;

                }
                #endregion

            }
        }

        /// <summary>
        /// Acts only for menus 1292 and 1293 before the action, and 1287 after it. These are the
        /// standard add row, delete row and duplicate commands.
        /// </summary>
        void B1Form_BusinessOpera_Sea_frm_MenuEvent(B1MenuEvent pVal, ref bool BubbleEvent)
        {
            if (pVal.BeforeAction)
            {
                switch (pVal.MenuUID)
                {
                    case "1292":
                        // Acts only when the form's current matrix is the service matrix, so other
                        // matrices keep the default behaviour.
                        if (CurrentForm.Settings.MatrixUID == "mtxService")
                        {
                            Matrix oMatrix = ((Matrix)CurrentForm.Items.Item(CurrentForm.Settings.MatrixUID).Specific);
                            // Appends a line through the assistant using the table bound to col_f.
                            // This branch leaves BubbleEvent true, unlike the delete branch.
                            B1Assistant.Matrix.AutoAddNewLine(
                                CurrentForm, CurrentForm.Settings.MatrixUID, "col_f"
                                , oMatrix.Columns.Item("col_f").DataBind.TableName, -1, "LineId", "VisOrder"
                                , true, null);
                        }
                        break;
                    case "1293":
                        if (CurrentForm.Settings.MatrixUID == "mtxService")
                        {
                            Matrix oMatrix = ((Matrix)CurrentForm.Items.Item(CurrentForm.Settings.MatrixUID).Specific);
                            // Without a focused cell there is no row index, so nothing is deleted.
                            if (oMatrix.GetCellFocus() != null)
                            {
                                B1Assistant.Matrix.DeleteRowAndDbdsLine(
                                    CurrentForm, oMatrix.Columns.Item("col_f").DataBind.TableName,
                                    "LineId", CurrentForm.Settings.MatrixUID, "col_f"
                                    , oMatrix.GetCellFocus().rowIndex, true);
                                // The form is frozen while the matrix is flushed to the data
                                // source, so the box and cargo description and U_ServiceType are
                                // computed from the rows that remain after the delete.
                                CurrentForm.Freeze(true);
                                (CurrentForm.Items.Item("mtxService").Specific as Matrix).FlushToDataSource();
                                Utils.SetBoxAndCargoQuantityDescription(SBOApp, CurrentForm.UniqueID, new Arabic2Engish().NumberToString, null);
                                // Copies BNO4 U_BoxQty into U_ServiceType with no container-type
                                // check, unlike InitializeForm.
                                CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).SetValue("U_ServiceType", 0, CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_BNO4).GetValue("U_BoxQty", 0));
                                CurrentForm.Freeze(false);
                            }
                            // Cancels the standard delete whether or not a row was removed, so the
                            // system never deletes a row on its own here.
                            BubbleEvent = false;
                        }
                        break;
                }
            }
            else
            {
                switch (pVal.MenuUID)
                {

                    case "1287":
                        // After a record is duplicated, the copy's U_IsBox flag on the header is
                        // set back to "N".
                        CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).SetValue("U_IsBox", 0, "N");
                        break;
                }
            }

        }

        /// <summary>
        /// FCL ("FCL"/"1") shows pane 21. LCL and break bulk ("LCL"/"2", "BREAKBULK"/"3") both show
        /// pane 22. Any other value, including empty, falls back to pane 21.
        /// </summary>
        void SwitchServiceTab()
        {
            switch (CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).GetValue("U_ContainerType", 0).Trim())
            {
                case "FCL":
                case "1":
                    CurrentForm.PaneLevel = 21;
                    break;
                case "LCL":
                case "2":
                    CurrentForm.PaneLevel = 22;
                    break;
                case "BREAKBULK":
                case "3":
                    CurrentForm.PaneLevel = 22;
                    break;
                default:
                    CurrentForm.PaneLevel = 21;
                    break;
            }
        }


        //添加箱子
        void GetOrSetBoxAndSealNumber()
        {
            // Builds one "box\seal" text from the matrix and writes it to the U_BoxCode field of
            // both the BNO3 and BNO4 tables.
            var BoxCode = string.Empty;
            var BoxSealNumber = string.Empty;
            var freightform_list = new List<string>();
            var oMatrix = ((Matrix)CurrentForm.Items.Item("mtxService").Specific);
            // Rows run from 1 to VisualRowCount - 1, so the last visible row is not read. With 4
            // visible rows, rows 1 to 3 give three entries such as "BOX1\SEAL1".
            for (int i = 1; i < oMatrix.VisualRowCount; i++)
            {
                BoxCode = oMatrix.GetCellSpecific("col_12", i).String;
                BoxSealNumber = oMatrix.GetCellSpecific("col_13", i).String;
                freightform_list.Add(BoxCode + "\\" + BoxSealNumber);
            }

            // The literal names equal the values of the BNO3 and BNO4 properties. Entries are
            // joined with CRLF, so three rows produce three lines in one field.
            CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_BNO3").SetValue("U_BoxCode", 0, string.Join("\r\n", freightform_list));
            CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_BNO4").SetValue("U_BoxCode", 0, string.Join("\r\n", freightform_list));

        }


        /// <summary>
        /// Empties the BNO6 data source and leaves one blank record with LineId "1". Reloading the
        /// matrix then shows a single empty row.
        /// </summary>
        void ClearDBDS()
        {
            var eTable = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_BNO6);
            var myDataGri = (CurrentForm.Items.Item("mtxService").Specific as Matrix);
            eTable.Clear();
            // InsertRecord(0) comes after Clear so that the record written next is the only one in
            // the data source.
            eTable.InsertRecord(0);
            eTable.SetValue("LineId", eTable.Offset, "1");
            (myDataGri as Matrix).LoadFromDataSourceEx(false);
        }
    }



}
