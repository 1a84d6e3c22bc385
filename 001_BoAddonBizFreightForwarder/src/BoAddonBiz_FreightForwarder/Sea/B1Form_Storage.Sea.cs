/*
 * Provides the sea-freight storage sub-form, which is tied to its parent operation through the
 * fixed field, data-source, table and object names that the base class reads from the overridden
 * properties. The constructor registers item, choose-from-list and form-data handlers. The
 * choose-from-list handler limits the partner picker to suppliers, then writes the chosen code and
 * name into the current STG1 line. When the form opens in add mode, the lines of the BNO form's
 * BNO1 source are copied into STG1.
 */
using System;

using BoAddonBiz_FreightForwarder.BusinessBase;
using SAPbouiCOM;
using System.Windows.Forms;
using SAPbobsCOM;
using SAPBoAddon;
using SAPBoAddon.B1AddonBase;
using B1AddonBase = SAPBoAddon.B1AddonBase;
namespace BoAddonBiz_FreightForwarder.Sea
{[ControlB1Form(IsNew = true, FormType = "PELVIVIO_SE_Storage")]
  public partial class B1Form_Storage_Sea : B1Form_BaseOperationSon
  {
    public override string FatherField
    {
      get
      {
        return "U_IsWarehouse";
      }
    }
    public override string FatherUDS
    {
      get
      {
        return "OSTG_UID";
      }
    }
    public override string ThisTableName
    {
      get
      {
        return "@PELVIVIO_SE_OSTG";
      }
    }
    public override string ThisObjectCode
    {
      get
      {
        return "PELVIVIO_SE_Storage";
      }
    }
    public override string ThisSubTableName
    {
      get
      {
        return "@PELVIVIO_SE_STG1";
      }
    }
    public override string ThisSubTableName2
    {
      get
      {
        return null;
      }
    }
    private int CargoCurrentOffset = 0;

    public B1Form_Storage_Sea()
      : base()
    {
      frm_ItemEvent += new SAPBoAddon.IB1FormEvents.B1ItemEventEventHandler(B1Form_Storage_frm_ItemEvent);
      frm_ChooseFormListEvent += new SAPBoAddon.IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_Storage_frm_ChooseFormListEvent);
      frm_FormDataEvent += new IB1FormEvents.B1FormDataEventEventHandler(B1Form_Storage_frm_FormDataEvent);
    }



    private void B1Form_Storage_frm_ChooseFormListEvent(B1AddonBase.B1ChooseFormList pVal, ref bool BubbleEvent)
    {
      // A new Conditions object is built on every open, so the filter replaces the previous one
      // instead of adding to it; CardType S limits the list to supplier business partners.
      if (pVal.Before_Action)
      {
        SAPbouiCOM.ChooseFromList oCFL = CurrentForm.ChooseFromLists.Item(pVal.ChooseFromListUID);
        switch (pVal.ChooseFromListUID)
        {
          case "CFL_Card":
            
            var k = new SAPbouiCOM.Conditions();
            var k1 = k.Add();
            k1.Alias = "CardType";
            k1.CondVal = "S";
            k1.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL;
            oCFL.SetConditions(k);
            break;
        }
      }
      else if (pVal.Action_Success)
      {
        switch(pVal.ChooseFromListUID){
          case "CFL_Card":
            SAPbouiCOM.DBDataSource dbDataSource = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_STG1");
            // The value goes into the row at the data source's current Offset, which is the line
            // being edited, not always the first.
            dbDataSource.SetValue("U_DelCode", dbDataSource.Offset, pVal.SelectedObjects.GetValue("CardCode", 0).ToString());

            // If the partner's CardName is empty, the foreign name is used instead; for example,
            // CardName empty and CardFName X stores X.
            dbDataSource.SetValue("U_delName", dbDataSource.Offset,
              string.IsNullOrEmpty(pVal.SelectedObjects.GetValue("CardName", 0).ToString()) ?
              pVal.SelectedObjects.GetValue("CardFName", 0).ToString() : pVal.SelectedObjects.GetValue("CardName", 0).ToString());
            break;
        }
      }
    }
    protected override void FormEditModeChange(SAPBoAddon.frmItemEditMode frmEditMode)
    {
      Utils.ShowDBDSNum(CurrentForm, "@PELVIVIO_SE_STG1", 0,"CargoLine","CargoTal");
    }

    protected override void FormInfoSetting(SAPBoAddon.B1FormSetting FormSetting)
    {
      FormSetting.FormType = "PELVIVIO_SE_Storage";

      FormSetting.FormFileName = "PELVIVIO_SE_StorageForm.srf";
      FormSetting.AutoGetObjectNextNumber = false;
      // The type and file name are set before the base call so that the base sees them.
      base.FormInfoSetting(FormSetting);
    }


    protected override void InitializeForm(SAPBoAddon.B1FormInitializePar InitPar)
    {
      base.InitializeForm(InitPar);
      Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("19"),
      "Code", "Name", "@PELVIVIO_FF_CATY");

      //业务类型
      Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("77"),
  "Code", "Name", "@PELVIVIO_FF_OPRI", "Code", null,"U_Type = N'Number' OR U_Type = N'Pack'");
      Utils.LoadUser(CurrentForm, SBOCompany, "7");
      // Lines are copied only for a new record, so a saved storage record keeps its own lines when
      // it is reopened.
      if (CurrentForm.Mode == SAPbouiCOM.BoFormMode.fm_ADD_MODE)
      {
        // After the copy, the offset is reset to 0 so that later edits and the picker write into
        // the first line.
        Utils.CopyDBDS(BNOForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_BNO1"), CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_STG1"));

        //使其定位在第一行
        CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_STG1").Offset = 0;
      }
    }

   
  }
}
