/*
 * Runs the pickup step form opened under a business operation form. The overrides below give the
 * base operation-son class its header table "@PELVIVIO_FF_OPUP", its object code, and the names of
 * the father-order flag field and user data source. InitializeForm fills combo "95", lets the base
 * initialise, and in add mode defaults U_Weight to 0. It then reaches the main operation form in
 * two hops and lists that form's "@PELVIVIO_FF_BNO1" cargo lines in combo "1000007". SelectCargo
 * copies the chosen cargo line's figures into row 0 of this form's header.
 */
using System;
using System.Linq;
using BoAddonBiz_FreightForwarder.BusinessBase;
using SAPbouiCOM;
using SAPbobsCOM;
using SAPBoAddon;

namespace BoAddonBiz_FreightForwarder
{
    /// <summary>
    /// 业务作业单--主营业务--提货
    /// </summary>
    [ControlB1Form(IsNew = true, FormType = B1FormTypes.ado_PELVIVIO_FF_Pickup)]
    public partial class B1Form_Pickup : B1Form_BaseOperationSon
    {
        /// <summary>
        /// 当前子对象对应的子表名
        /// </summary>
        public override string ThisSubTableName
        {
            get { return null; }
        }

        /// <summary>
        /// 当前子对象对应的第二个子表名
        /// </summary>
        public override string ThisSubTableName2
        {
            get { return null; }
        }
        //父订单管理显示与否字段，如“U_IsDelegate”、“U_IsSupply”
        public override string FatherField
        {
            get { return "U_IsPickup"; }
        }

        //父订单必填UDS字段，如“ODEL_UID”“OSUP_UID”
        public override string FatherUDS
        {
            get { return "OPUP_UID"; }
        }

        //主订单UDO对应的表名
        public override string ThisTableName
        {
            // Also used as the DBDataSource name for every header write in this class, always at
            // offset 0, so it must name a data source present on the loaded form.
            get { return "@PELVIVIO_FF_OPUP"; }
        }

        /// <summary>
        /// UDO的ObjectCode
        /// </summary>
        public override string ThisObjectCode
        {
            // Same constant as the class attribute and FormInfoSetting; all three must stay equal.
            get { return B1FormTypes.ado_PELVIVIO_FF_Pickup; }
        }

        /// <summary>
        /// 构造函数
        /// </summary>
        public B1Form_Pickup()
        {
            frm_ChooseFormListEvent += new IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_Pickup_frm_ChooseFormListEvent);
            frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_Pickup_frm_ItemEvent);
        }

        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            FormSetting.FormType = B1FormTypes.ado_PELVIVIO_FF_Pickup;
            FormSetting.FormFileName = "PELVIVIO_FF_PickupForm.srf";
            base.FormInfoSetting(FormSetting);
        }

        /// <summary>
        /// 初始化窗体
        /// </summary>
        /// <param name="InitPar">B1窗体初始化参数对象</param>
        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            // Fill combo "95" from the @PELVIVIO_FF_OPCT table, using Code as value and Name as
            // description. This must run before base.InitializeForm.
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("95"), "Code", "Name", "@PELVIVIO_FF_OPCT", "Code");
            base.InitializeForm(InitPar);
            //重量默认0
            if (CurrentForm.Mode == BoFormMode.fm_ADD_MODE) CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_Weight", 0, "0");
            //找到主UID
            string FatherUid = InitPar.FatherFormUID.Split(';')[0];
            SAPbouiCOM.Form SubFatherForm = SBOApp.Forms.Item(FatherUid);
            // Second hop: the sub-father's ParentUID user data source holds the UID of the main
            // operation form, whose cargo lines feed the combo below.
            SAPbouiCOM.Form MainFather = SBOApp.Forms.Item(SubFatherForm.DataSources.UserDataSources.Item("ParentUID").Value);//调用方
            if (!string.IsNullOrEmpty(InitPar.FatherFormUID))
            {
                if (CurrentForm.Mode==BoFormMode.fm_ADD_MODE)
                {
                    DBDataSource FatherBO = MainFather.DataSources.DBDataSources.Item("@PELVIVIO_FF_OBNO");//业务作业指令
                    DBDataSource CanAddLine = CurrentForm.DataSources.DBDataSources.Item(ThisTableName);
                }
            }
            SAPbouiCOM.ComboBox cmbBox = CurrentForm.Items.Item("1000007").Specific;
            for (int i = 0; i < MainFather.DataSources.DBDataSources.Item("@PELVIVIO_FF_BNO1").Size; i++)
            {
                // Each valid value is a cargo LineId, and its description is the cargo name up to
                // the first carriage return, so "Pipes\r\nGrade A" shows as "Pipes".
                cmbBox.ValidValues.Add(MainFather.DataSources.DBDataSources.Item("@PELVIVIO_FF_BNO1").GetValue("LineId", i).Trim(), System.Text.RegularExpressions.Regex.Split(MainFather.DataSources.DBDataSources.Item("@PELVIVIO_FF_BNO1").GetValue("U_CargoName", i).Trim(), "\r")[0]);
            }
            // Only new documents get a preselected cargo; an existing document keeps the values it
            // was saved with. With no cargo lines nothing is selected.
            if(cmbBox.ValidValues.Count>0 && CurrentForm.Mode == BoFormMode.fm_ADD_MODE)
            {
                cmbBox.Select(0, BoSearchKey.psk_Index);
                SelectCargo();
            }
          
        }

        private void SelectCargo()
        {
            SAPbouiCOM.ComboBox cmbBox = CurrentForm.Items.Item("1000007").Specific;
            string key = cmbBox.Value.Trim();
            CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_BaseLine", 0, key);
            //findForm
            SAPbouiCOM.Form SubFatherForm = SBOApp.Forms.Item(CurrentForm.DataSources.UserDataSources.Item("ParentUID").Value);//调用方 
            SAPbouiCOM.Form MainFather = SBOApp.Forms.Item(SubFatherForm.DataSources.UserDataSources.Item("ParentUID").Value);
            SAPbouiCOM.DBDataSource FatherBo1 = MainFather.DataSources.DBDataSources.Item("@PELVIVIO_FF_BNO1");
            for (int i = 0; i < FatherBo1.Size; i++)
            {
                if (FatherBo1.GetValue("LineId", i).Trim() == key)
                {
                    // Field names differ between the tables: U_Quantity goes to U_CargoQuantity,
                    // U_Volume to U_TotalVolumn, U_GrossWeight to U_EstimateGross, U_BillingWeight
                    // to U_Weight (replacing the add-mode default of 0) and U_PackForm to
                    // U_PackagedForm.
                    CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_CargoSize", 0, FatherBo1.GetValue("U_CargoSize", i));
                    CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_CargoQuantity", 0, FatherBo1.GetValue("U_Quantity", i));
                    CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_TotalVolumn", 0, FatherBo1.GetValue("U_Volume", i));
                    CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_EstimateGross", 0, FatherBo1.GetValue("U_GrossWeight", i));
                    CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_Weight", 0, FatherBo1.GetValue("U_BillingWeight", i));
                    CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_PackagedForm", 0, FatherBo1.GetValue("U_PackForm", i));
                    CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_CargoType", 0, FatherBo1.GetValue("U_CargoType", i));
                    // LineId is compared as trimmed text, and the first match wins.
                    break;
                }
            }
        }
    }
}
