/*
 * Specializes the shared business-operation form for air freight. It supplies the table names,
 * object codes, sum mapping and service-checkbox descriptors that the base class works with, and
 * hooks item, data, menu and chooser events. Business-partner choosers are filtered by property
 * flags before they open, and a duplicated document has its onward-transit links cleared. In add
 * mode it fills default declaration texts, and on initialization it loads two combo boxes before
 * calling SetTransit. UpdateWarehouseData keeps linked storage documents in step with the header's
 * warehouse flag, using direct SQL inside one company transaction.
 */
using System;
using BoAddonBiz_FreightForwarder.BusinessBase;
using SAPbouiCOM;
using SAPbobsCOM;
using System.Data;
using System.Windows.Forms;
using SAPBoAddon;
namespace BoAddonBiz_FreightForwarder.Air
{
    [ControlB1Form(IsNew = true, FormType = "PELVIVIO_FF_BusinessOpera")]
    partial class B1Form_BusinessOperation_Air : B1Form_BusinessOperation_Base
    {
        #region Variable

        /// <summary>
        /// Each override hands the base class an FF-prefixed name. Values starting with '@' follow
        /// the SAP Business One convention for user-defined tables, while the others, such as
        /// SourceObject, are plain codes. UpdateWarehouseData spells some of these tables literally
        /// in its SQL, so renaming one here does not change that SQL.
        /// </summary>
        protected override string PELVIVIO_OBNO { get { return "@PELVIVIO_FF_OBNO"; } }

        protected override string PELVIVIO_BNO1 { get { return "@PELVIVIO_FF_BNO1"; } }

        protected override string PELVIVIO_BNO2 { get { return "@PELVIVIO_FF_BNO2"; } }

        protected override string PELVIVIO_BNO3 { get { return "@PELVIVIO_FF_BNO3"; } }

        protected override string PELVIVIO_BNO4 { get { return "@PELVIVIO_FF_BNO4"; } }

        protected override string PELVIVIO_BNO5 { get { return "@PELVIVIO_FF_BNO5"; } }

        protected override string PELVIVIO_ODLG { get { return "@PELVIVIO_FF_ODLG"; } }

        protected override string PELVIVIO_DLG1 { get { return "@PELVIVIO_FF_DLG1"; } }

        protected override string PELVIVIO_DLG2 { get { return "@PELVIVIO_FF_DLG2"; } }

        protected override string PELVIVIO_DLG3 { get { return "@PELVIVIO_FF_DLG3"; } }

        protected override string PELVIVIO_DLG6 { get { return "@PELVIVIO_FF_DLG6"; } }

        protected override string PELVIVIO_AirOrder { get { return "PELVIVIO_FF_AirOrder"; } }

        protected override string PELVIVIO_AirOrderUsed { get { return "PELVIVIO_FF_AirOrderUsed"; } }

        protected override string PELVIVIO_OAOU { get { return "@PELVIVIO_FF_OAOU"; } }

        protected override string PELVIVIO_OAOD { get { return "@PELVIVIO_FF_OAOD"; } }

        protected override string SourceObject { get { return "PELVIVIO_FF_Delegate"; } }

        protected override string BusinessType { get { return "FF"; } }

        /// <summary>
        /// Each entry is a source:target pair of field names split on the colon. Here every pair
        /// maps a field onto the field of the same name, e.g. U_Volume onto U_Volume.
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

        protected override string[] CB_LABEL_UDS_DBDS_OBJECT_TABLE_DESC
        {
            get
            {
                return new string[]
                {
                    "cb_opup:btn_opup:OPUP_UID:U_IsPickup:PELVIVIO_FF_Pickup:@PELVIVIO_FF_OPUP:提货",
                    "cb_oisu:btn_oisu:OISU_UID:U_IsInsure:PELVIVIO_FF_Insure:@PELVIVIO_FF_OISU:投保",
                    "cb_oatc:btn_oact:OATC_UID:U_IsCustoms:PELVIVIO_FF_ApplyCustoms:@PELVIVIO_FF_OATC/@PELVIVIO_FF_ATC1:出口报关/报检",
                    "cb_ostg:btn_ostg:OSTG_UID:U_IsWarehouse:PELVIVIO_FF_Storage:@PELVIVIO_FF_OSTG/@PELVIVIO_FF_STG1:仓储",
                    "cb_odlv:btn_odlv:ODLV_UID:U_IsDelivery:PELVIVIO_FF_Deliver:@PELVIVIO_FF_ODLV:送货",
                    "cb_octc:btn_octc:OCTC_UID:U_IsClearance:PELVIVIO_FF_Clearance:@PELVIVIO_FF_OCTC/@PELVIVIO_FF_CTC1:进口报关/报检",
                    "cb_oarp:btn_oarp:OARP_UID:U_IsArrivePort:PELVIVIO_FF_ArrivePort:@PELVIVIO_FF_OARP:到港"
                };
            }
        }

        #endregion

        /// <summary>
        /// The base constructor runs first, then four handlers are attached, so every instance
        /// reacts to item, form-data, menu and chooser events.
        /// </summary>
        public B1Form_BusinessOperation_Air()
            : base()
        {
            this.frm_ItemEvent += new SAPBoAddon.IB1FormEvents.B1ItemEventEventHandler(B1Form_BusinessOperation_Air_frm_ItemEvent);
            this.frm_FormDataEvent += new SAPBoAddon.IB1FormEvents.B1FormDataEventEventHandler(B1Form_BusinessOperation_Air_frm_FormDataEvent);
            this.frm_MenuEvent += new SAPBoAddon.IB1FormEvents.B1MenuEventEventHandler(B1Form_BusinessOperation_Air_frm_MenuEvent);
            this.frm_ChooseFormListEvent += new SAPBoAddon.IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_BusinessOperation_Air_frm_ChooseFormListEvent);
        }

        /// <summary>
        /// Acts only in the before phase, while the chooser is about to open. It replaces the
        /// chooser's conditions each time, so the filter is rebuilt on every open rather than
        /// accumulating. Choosers whose UID is not listed keep whatever conditions they already
        /// had.
        /// </summary>
        void B1Form_BusinessOperation_Air_frm_ChooseFormListEvent(SAPBoAddon.B1AddonBase.B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            if (pVal.Before_Action)
            {
                SAPbouiCOM.ChooseFromList oCFL = CurrentForm.ChooseFromLists.Item(pVal.ChooseFromListUID);

                SAPbouiCOM.Conditions oConditions;
                SAPbouiCOM.Condition oCondition;

                switch (pVal.ChooseFromListUID)
                {
                    // Lists partners with QryGroup5, QryGroup6 or QryGroup7 set to Y that are also
                    // valid; the bracket opened on the first condition closes on the third. For
                    // example, a partner with only QryGroup6 = Y and validFor = Y is listed, while
                    // the same partner with validFor = N is not.
                    case "CFL_OCRD_D":
                        oConditions = new SAPbouiCOM.Conditions();
                        oCondition = oConditions.Add();
                        oCondition.BracketOpenNum = 1;
                        oCondition.Alias = "QryGroup5";
                        oCondition.CondVal = "Y";
                        oCondition.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL;
                        // In this API, Relationship joins a condition to the one added after it.
                        // The chain reads as (QryGroup5 OR QryGroup6 OR QryGroup7) AND validFor.
                        oCondition.Relationship = SAPbouiCOM.BoConditionRelationship.cr_OR;
                        oCondition = oConditions.Add();
                        oCondition.Alias = "QryGroup6";
                        oCondition.CondVal = "Y";
                        oCondition.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL;
                        oCondition.Relationship = SAPbouiCOM.BoConditionRelationship.cr_OR;
                        oCondition = oConditions.Add();
                        oCondition.Alias = "QryGroup7";
                        oCondition.CondVal = "Y";
                        oCondition.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL;
                        oCondition.BracketCloseNum = 1;
                        oCondition.Relationship = SAPbouiCOM.BoConditionRelationship.cr_AND;
                        oCondition = oConditions.Add();
                        oCondition.Alias = "validFor";
                        oCondition.CondVal = "Y";
                        oCondition.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL;
                        oCFL.SetConditions(oConditions);
                        break;
                    // ED and TP share one body: only valid partners with QryGroup7 = Y are listed.
                    case "CFL_OCRD_ED":
                    case "CFL_OCRD_TP":
                        oConditions = new SAPbouiCOM.Conditions();
                        oCondition = oConditions.Add();
                        oCondition.Alias = "QryGroup7";
                        oCondition.CondVal = "Y";
                        oCondition.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL;
                        oCondition.Relationship = SAPbouiCOM.BoConditionRelationship.cr_AND;
                        oCondition = oConditions.Add();
                        oCondition.Alias = "validFor";
                        oCondition.CondVal = "Y";
                        oCondition.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL;
                        oCFL.SetConditions(oConditions);
                        break;
                    // Builds the same filter as the ED/TP case under its own label.
                    case "CFL_OCRD_T":
                        oConditions = new SAPbouiCOM.Conditions();
                        oCondition = oConditions.Add();
                        oCondition.Alias = "QryGroup7";
                        oCondition.CondVal = "Y";
                        oCondition.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL;
                        oCondition.Relationship = SAPbouiCOM.BoConditionRelationship.cr_AND;
                        oCondition = oConditions.Add();
                        oCondition.Alias = "validFor";
                        oCondition.CondVal = "Y";
                        oCondition.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL;
                        oCFL.SetConditions(oConditions);
                        break;
                    // Same bracketed three-flag filter as CFL_OCRD_D.
                    case "CFL_OCRD_F":  //承运商
                        oConditions = new SAPbouiCOM.Conditions();
                        oCondition = oConditions.Add();
                        oCondition.BracketOpenNum = 1;
                        oCondition.Alias = "QryGroup5";
                        oCondition.CondVal = "Y";
                        oCondition.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL;
                        oCondition.Relationship = SAPbouiCOM.BoConditionRelationship.cr_OR;
                        oCondition = oConditions.Add();
                        oCondition.Alias = "QryGroup6";
                        oCondition.CondVal = "Y";
                        oCondition.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL;
                        oCondition.Relationship = SAPbouiCOM.BoConditionRelationship.cr_OR;
                        oCondition = oConditions.Add();
                        oCondition.Alias = "QryGroup7";
                        oCondition.CondVal = "Y";
                        oCondition.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL;
                        oCondition.BracketCloseNum = 1;
                        oCondition.Relationship = SAPbouiCOM.BoConditionRelationship.cr_AND;
                        oCondition = oConditions.Add();
                        oCondition.Alias = "validFor";
                        oCondition.CondVal = "Y";
                        oCondition.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL;
                        oCFL.SetConditions(oConditions);
                        break;
                    default:
                        break;
                }
            }
        }

        /// <summary>
        /// Works only after the menu action has completed, on the form as the menu left it.
        /// </summary>
        void B1Form_BusinessOperation_Air_frm_MenuEvent(SAPBoAddon.B1AddonBase.B1MenuEvent pVal, ref bool BubbleEvent)
        {
            if (pVal.BeforeAction)
            {
                return;
            }

            // After a duplicate, SBLOtherPayChange is re-run with the BNO4 row's U_OtherPayMethod,
            // read at that source's current Offset, so it is re-applied to the copied value.
            if (pVal.MenuUID == "1287")      //复制
            {
                SBLOtherPayChange(CurrentForm, CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_BNO4).GetValue("U_OtherPayMethod", CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_BNO4).Offset).Trim());
                // Blanks the onward-transit flag, mode, target MBL/SBL numbers, serial and entry
                // on header row 0, so the copy does not point at the source document's transit
                // target. SetTransit then runs on these cleared values.
                CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).SetValue("U_IsOnwardTransit", 0, "");
                CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).SetValue("U_OnwardTransMode", 0, "");
                CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).SetValue("U_TargetMBLNum", 0, "");
                CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).SetValue("U_TargetSBLNum", 0, "");
                CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).SetValue("U_TargetSerial", 0, "");
                CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).SetValue("U_TargetEntry", 0, "");
                SetTransit();
            }
        }

        /// <summary>
        /// Sets the form type and .srf file before the base call, so the base receives a filled-in
        /// setting. The same twelve item UIDs are used twice: Utils.GetFormItems takes them with
        /// the form XML to build the new-mode enable list, and they are assigned unchanged as the
        /// new-mode disable list.
        /// </summary>
        protected override void FormInfoSetting(SAPBoAddon.B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_FF_BusinessOpera";
            FormSetting.FormFileName = "PELVIVIO_FF_BusinessOperaForm.srf";
            string[] str = new string[] { "274", "275", "277", "278", "279", "276", "268", "269", "270", "271", "272", "273" };
            FormSetting.FormModeSetting.itmNewModeEnable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, str, null);
            FormSetting.FormModeSetting.itmNewModeDisable = str;
            base.FormInfoSetting(FormSetting);
        }

        /// <summary>
        /// Calls the base first, so the add-mode defaults for row 0 of BNO3 and BNO4 are written
        /// after anything the base sets. Other modes leave these fields untouched.
        /// </summary>
        protected override void FormEditModeChange(SAPBoAddon.frmItemEditMode frmEditMode)
        {
            base.FormEditModeChange(frmEditMode);
            switch (frmEditMode)
            {
                case SAPBoAddon.frmItemEditMode.fe_AddMode:
                    CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_BNO3).SetValue("U_NCV", 0, "N.C.V");
                    CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_BNO3).SetValue("U_NVD", 0, "N.V.D");
                    CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_BNO4).SetValue("U_NCV", 0, "N.C.V");
                    CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_BNO4).SetValue("U_NVD", 0, "N.V.D");
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// The base runs before the combo fills and SetTransit, so those steps see the form the
        /// base has set up.
        /// </summary>
        protected override void InitializeForm(SAPBoAddon.B1FormInitializePar InitPar)
        {
            base.InitializeForm(InitPar);
            // Fills cargo_72 from @PELVIVIO_FF_BAMD with Code values and Name descriptions. The
            // filter slot that x-57 uses is null here, so no where clause applies.
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("cargo_72"), "Code", "Name", "@PELVIVIO_FF_BAMD", "Code"
                , null, null, true, true, true);
            // The where clause keeps modes whose U_Type is Air and also those with no type at all,
            // so untyped transport modes appear on air forms too.
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("x-57"), "Code", "Name", "@PELVIVIO_FF_OMOT", "Code",null, "U_Type='Air' or U_Type IS NULL", true, true, true);
            SetTransit();
        }

        /// <summary>
        /// Shows or hides the three item groups listed below in one call, and rethrows any
        /// exception to the caller.
        /// </summary>
        private void SetItemVisible(bool Value)
        {
            try
            {
                string[] itmNames = new string[] 
                { 
                    //预计承运
                    "x-rect", "x-57", "x-58",
                    //分单号
                    "x-10", "x-11", "x-12", "x-13",
                    //转运对象
                    "x-15", "x-16", "x-17", "x-GoOn"
                };
                SAPBoAddon.B1Assistant.Item.SetVisible(CurrentForm, itmNames, Value);
            }
            catch (Exception ex)
            {
                
                throw ex;
            }
        }

        /// <summary>
        /// Doubles every single quote so a value can sit inside a quoted SQL literal, e.g. O'Hara
        /// becomes O''Hara. Null is returned as null, which string.Format then writes as empty
        /// text.
        /// </summary>
        private static string SqlValue(string value)
        {
            return value == null ? value : value.Replace("'", "''");
        }

        /// <summary>
        /// Mirrors the header's U_IsWarehouse flag onto the storage documents whose U_BaseEntry
        /// points at this header. With flag Y, an existing link is updated and a missing one is
        /// inserted. With any other flag value, existing links are deleted and otherwise nothing
        /// runs. All SQL goes through one Recordset inside a company transaction that commits at
        /// the end or rolls back on an exception.
        /// </summary>
        private void UpdateWarehouseData(ref bool BubbleEvent)
        {
            string OBNODocEntry = string.Empty;
            string OBNOSerialNum = string.Empty;
            string IsWarehouse = string.Empty;
            string sqlstr = string.Empty;
            bool IsModify = false;
            try
            {
                // All three values come from header row 0 and are trimmed before use in SQL text.
                OBNODocEntry = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).GetValue("DocEntry", 0).Trim();
                OBNOSerialNum = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).GetValue("U_SerialNum", 0).Trim();
                IsWarehouse = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).GetValue("U_IsWarehouse", 0).Trim();

                SAPbobsCOM.Recordset rs = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset) as Recordset;
                // The transaction starts before the existence check, so the count and the write
                // that depends on it run in the same transaction.
                SBOCompany.StartTransaction();
                sqlstr = "SELECT COUNT('A') FROM [@PELVIVIO_FF_OSTG] Where U_BaseEntry = '{0}'";
                rs.DoQuery(string.Format(sqlstr, SqlValue(OBNODocEntry)));
                // Any count above zero means a storage document is already linked, which selects
                // the update or delete path over insert.
                if (rs.Fields.Item(0).Value > 0)
                {
                    IsModify = true;
                }
                if (IsWarehouse == "Y")
                {
                    
                    if (IsModify)
                    {
                        // Two statements run in one batch. The first copies operator, date,
                        // partner, bill numbers and customs fields from the header onto each
                        // linked storage header, stamping UpdateDate as yyyy-mm-dd (style 120 cut
                        // to 10 characters) and UpdateTime as hours*100+minutes, so 14:35 gives
                        // 1435. The second copies cargo fields from BNO1 lines onto the linked
                        // storage lines, mapping U_ShoppingMark to U_ShipMark and U_BillingWeight
                        // to U_Weight.
                        sqlstr = @"
                            UPDATE T1
	                            SET
	                            T1.U_Operator = T0.U_Operator
	                            ,T1.U_DocDate = T0.U_DocDate
	                            ,T1.U_BaseEntry = T0.DocEntry
	                            ,T1.U_BaseSerial = T0.U_SerialNum
	                            ,T1.U_CardCode = T0.U_CardCode
	                            ,T1.U_CardName = T0.U_CardName
	                            ,T1.U_CntctCode = T0.U_CntctCode
	                            ,T1.U_MBLNumber = T0.U_MBLNumber
	                            ,T1.U_SBLNumber = T0.U_SBLNumber
	                            ,T1.U_TransportType = T0.U_TransportType
	                            ,T1.U_ReleaseAfterPay = T0.U_ReleaseAfterPay
	                            ,T1.U_Customs = T0.U_Customs
	                            ,T1.U_ClearingForm = T0.U_ClearingForm
	                            ,T1.UpdateDate = CONVERT(char(10),getdate(),120)
	                            ,T1.UpdateTime = cast(datepart(hh,getdate()) as int)*100 + cast(datepart(mi,getdate()) as int)
                            FROM [@PELVIVIO_FF_OBNO] T0
	                            INNER JOIN [@PELVIVIO_FF_OSTG] T1 ON T0.DocEntry = T1.U_BaseEntry
                            Where T0.DocEntry = '{0}'
                            UPDATE T3 SET
	                            T3.U_CargoType = T1.U_CargoType
	                            ,T3.U_CargoName = T1.U_CargoName
	                            ,T3.U_ShipMark = T1.U_ShoppingMark
	                            ,T3.U_CargoSize = T1.U_CargoSize
	                            ,T3.U_Quantity = T1.U_Quantity
	                            ,T3.U_Weight = T1.U_BillingWeight
	                            ,T3.U_Volume = T1.U_Volume
                            FROM [@PELVIVIO_FF_OBNO] T0
	                            INNER JOIN [@PELVIVIO_FF_BNO1] T1 ON T0.DocEntry = T1.DocEntry
	                            INNER JOIN [@PELVIVIO_FF_OSTG] T2 ON T0.DocEntry = T2.U_BaseEntry
	                            INNER JOIN [@PELVIVIO_FF_STG1] T3 ON T2.DocEntry = T3.DocEntry
                            Where T0.DocEntry = '{0}'
                           ";
                        rs.DoQuery(string.Format(sqlstr, SqlValue(OBNODocEntry)));
                    }
                    else
                    {
                        // Reads the storage object's AutoKey from ONNM and uses it as both
                        // DocEntry and DocNum. It then inserts the header and lines copied from
                        // this document's BNO1 rows, and raises AutoKey by one so the next storage
                        // document gets a new key. The new header has an empty U_SerialNum,
                        // U_Status 'P', and the same date and hhmm time encoding as the update
                        // branch.
                        sqlstr = @"
                            Declare @Autokey int
                            SELECT @Autokey = AutoKey FROM ONNM Where ObjectCode = 'PELVIVIO_FF_Storage'
                            INSERT INTO [@PELVIVIO_FF_OSTG] (DocEntry,DocNum,Period,Instance,Series,Canceled,Object,UserSign,Status,CreateDate,CreateTime,DataSource
	                            ,U_Operator,U_DocDate,U_SerialNum,U_BaseEntry,U_BaseSerial,U_Status,U_CardCode,U_CardName,U_CntctCode,U_MBLNumber,U_SBLNumber,U_TransportType
                                ,U_ReleaseAfterPay,U_Customs,U_ClearingForm) 
	                            Values (@Autokey,@Autokey,'29',0,54,'N','PELVIVIO_FF_Storage',{0},'O',CONVERT(char(10),getdate(),120),cast(datepart(hh,getdate()) as int)*100 + cast(datepart(mi,getdate()) as int),'I'
	                            ,'{1}',CONVERT(char(10),getdate(),120),'','{2}','{3}','P','{4}','{5}','{6}','{7}','{8}','{9}','{10}','{11}','{12}')
                            INSERT INTO [@PELVIVIO_FF_STG1] (DocEntry,LineId,VisOrder,Object,U_CargoType,U_CargoName,U_ShipMark,U_CargoSize,U_Quantity,U_Weight,U_Volume)
                                SELECT @AutoKey,1,1,'PELVIVIO_FF_Storage',T1.U_CargoType,T1.U_CargoName,T1.U_ShoppingMark,T1.U_CargoSize,T1.U_Quantity,T1.U_BillingWeight,T1.U_Volume
                                FROM [@PELVIVIO_FF_OBNO] T0
	                                INNER JOIN [@PELVIVIO_FF_BNO1] T1 ON T0.DocEntry = T1.DocEntry
                                Where T0.DocEntry = {2}
                            UPDATE ONNM SET AutoKey = @Autokey + 1 Where ObjectCode = 'PELVIVIO_FF_Storage' 
                            ";
                        // {0} is the numeric user signature, left unquoted. {1} is the user name
                        // stored as U_Operator. {2} is this DocEntry, quoted in VALUES but bare in
                        // the BNO1 WHERE. {3} is the serial number stored as U_BaseSerial, and {4}
                        // to {12} are header fields in column order. Every placeholder except {0}
                        // passes through SqlValue.
                        sqlstr = string.Format(sqlstr, SBOCompany.UserSignature, SqlValue(SBOCompany.UserName), SqlValue(OBNODocEntry), SqlValue(OBNOSerialNum)
                            , SqlValue(CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).GetValue("U_CardCode", 0).Trim())
                            , SqlValue(CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).GetValue("U_CardName", 0).Trim())
                            , SqlValue(CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).GetValue("U_CntctCode", 0).Trim())
                            , SqlValue(CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).GetValue("U_MBLNumber", 0).Trim())
                            , SqlValue(CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).GetValue("U_SBLNumber", 0).Trim())
                            , SqlValue(CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).GetValue("U_TransportType", 0).Trim())
                            , SqlValue(CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).GetValue("U_ReleaseAfterPay", 0).Trim())
                            , SqlValue(CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).GetValue("U_Customs", 0).Trim())
                            , SqlValue(CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).GetValue("U_ClearingForm", 0).Trim()));
                        rs.DoQuery(sqlstr);
                    }
                }
                else
                {
                    // With the flag not Y, linked storage headers are deleted through the join;
                    // when none are linked, no statement runs.
                    if (IsModify)
                    {
                        sqlstr = @"
                            DELETE T1
                            FROM [@PELVIVIO_FF_OBNO] T0
	                            INNER JOIN [@PELVIVIO_FF_OSTG] T1 ON T0.DocEntry = T1.U_BaseEntry
                            Where T0.DocEntry = '{0}'
                            ";
                        rs.DoQuery(string.Format(sqlstr, SqlValue(OBNODocEntry)));
                    }
                }
                // Commits only while the transaction is still open.
                if (SBOCompany.InTransaction)
                {
                    SBOCompany.EndTransaction(BoWfTransOpt.wf_Commit);
                }
            }
            catch (Exception ex)
            {
                // Setting BubbleEvent to false stops the triggering event from completing. The
                // open transaction is rolled back and the exception is rethrown to the caller.
                BubbleEvent = false;
                if (SBOCompany.InTransaction)
                {
                    SBOCompany.EndTransaction(BoWfTransOpt.wf_RollBack);
                }
                throw ex;
            }
        }
    }
}
