/*
 * Base form for one operation record in a chain of SAP Business One forms, where each form stores
 * the unique ID of the form that opened it in a "ParentUID" user data source. ListForm follows one
 * ParentUID hop, and BNOForm follows two, so both need this form's ParentUID to be set first. When
 * opened with a parameter, the form either loads the existing record of ThisTableName by entry or
 * starts a new one that copies the header row of the OBNO data source two levels up. AddNew does
 * the reverse: it reserves the next entry in the parent grid and opens a child form.
 */
using System;
using System.Collections.Generic;
using SAPBoAddon;
using SAPbouiCOM;
using System.Xml.Schema;
using System.Xml.Serialization;
using SAPbobsCOM;
using System.Text.RegularExpressions;

namespace BoAddonBiz_FreightForwarder
{
    /// <summary>
    /// 操作节点基类
    /// </summary>
    public abstract partial class B1Form_BaseOperationSon : B1Form
    {
        /// <summary>
        /// 上层字段
        /// </summary>
        public abstract string FatherField { get; }

        /// <summary>
        /// 上层表
        /// </summary>
        public abstract string FatherUDS { get; }

        /// <summary>
        /// 本层主表
        /// </summary>
        public abstract string ThisTableName { get; }

        /// <summary>
        /// 本层子行表
        /// </summary>
        public abstract string ThisSubTableName { get; }

        /// <summary>
        /// 本层子行表
        /// </summary>
        public abstract string ThisSubTableName2 { get; }

        /// <summary>
        /// 单据号
        /// </summary>
        public abstract string ThisObjectCode { get; }

        private string AVA_BNO5
        {
            get
            {
                // The first hop goes to the form that opened this one, and the second hop goes to
                // that form's own parent.
                Form fatherControlForm = SBOApp.Forms.Item(base.CurrentForm.DataSources.UserDataSources.Item("ParentUID").Value);
                Form BNOForm = SBOApp.Forms.Item(fatherControlForm.DataSources.UserDataSources.Item("ParentUID").Value);

                // The name is matched after upper-casing, so the BNO5 suffix is case-insensitive.
                // The first match is returned, and an empty string means no such data source
                // exists.
                foreach (DBDataSource ds in BNOForm.DataSources.DBDataSources)
                {
                    if (ds.TableName.ToUpper().EndsWith("BNO5"))
                    {
                        return ds.TableName;
                    }
                }

                return "";
            }
        }

        /// <summary>
        /// 业务委托
        /// </summary>
        protected Form BNOForm
        {
            get
            {
                // This is valid only after InitializeForm(string) has written ParentUID on this
                // form.
                string fatherControlFormUid = base.CurrentForm.DataSources.UserDataSources.Item("ParentUID").Value;
                Form fatherControlForm = SBOApp.Forms.Item(fatherControlFormUid);

                string topFormUid = fatherControlForm.DataSources.UserDataSources.Item("ParentUID").Value;
                Form topForm = SBOApp.Forms.Item(topFormUid);

                return topForm;
            }
        }

        /// <summary>
        /// 活动列表窗口
        /// </summary>
        protected Form ListForm
        {
            get
            {
                string fatherControlFormUid = base.CurrentForm.DataSources.UserDataSources.Item("ParentUID").Value;

                Form oForm = SBOApp.Forms.Item(fatherControlFormUid);

                return oForm;
            }
        }

        /// <summary>
        /// 构造器
        /// </summary>
        public B1Form_BaseOperationSon()
            : base()
        {
            // Item events and addon events are both wired once per instance here, so derived forms
            // get this handling without subscribing themselves.
            this.frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_BaseOperationSon_frm_ItemEvent);
            this.frm_AddonEvent += new B1Form.frm_AddonEventEventHandler(B1Form_BaseOperationSon_frm_AddonEvent);
        }

        private void B1Form_BaseOperationSon_frm_AddonEvent(SAPBoAddon.B1AddonBase.AddonEvent pVal, ref bool BubbleEvent)
        {
            if (pVal.BeforeEvent == false)
            {
                switch (pVal.BaseEventType)
                {

                }
            }
        }

        /// <summary>
        /// 窗口保存前的数据检查
        /// </summary>
        /// <returns></returns>
        protected override bool BeforeSaveCheckFormData()
        {
            // Returns true, so checks in this class never block a save.
            return true;
        }

        /// <summary>
        /// 窗口模式变化
        /// </summary>
        /// <param name="frmEditMode"></param>
        protected override void FormEditModeChange(frmItemEditMode frmEditMode)
        {

        }

        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            FormSetting.OpenVisiable = true;
            // New records get their next object number automatically.
            FormSetting.AutoGetObjectNextNumber = true;
        }

        //窗口初始化
        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            // Freezing the form stops it redrawing while several items and data sources change.
            // The form must be unfrozen at the end.
            CurrentForm.Freeze(true);
            // Setup from the parent runs only when an opening parameter was passed. Without one,
            // the form opens empty with item "2" hidden.
            if (string.IsNullOrEmpty(InitPar.FatherFormUID) == false)
            {
                InitializeForm(InitPar.FatherFormUID);

                CheckExistsAffix();
                
            }

            CurrentForm.Items.Item("2").Visible = false;

            CurrentForm.Freeze(false);


        }

        private Form ActiveParentForm(Form oForm)
        {
            string parentUid = oForm.DataSources.UserDataSources.Item("ParentUID").Value;
            Form parentForm = SBOApp.Forms.Item(parentUid);

            string topParentUid = parentForm.DataSources.UserDataSources.Item("ParentUID").Value;
            Form topParentForm = SBOApp.Forms.Item(topParentUid);

            return topParentForm;
        }

        //下载选中的附件
        private void B1FormList_B1ListFormEvent(SAPBoAddon.B1FormList.B1FormListEvents pVal, ref bool BubbleEvent)
        {
            if (pVal.BeforeEvent == false)
            {
                // Setting CloseForm to false keeps the list open, so more than one attachment can
                // be downloaded.
                pVal.CloseForm = false;
                // Only row 0 of the selection is read, which is the first selected attachment.
                string FileName = pVal.SelectedDataTable.GetValue("U_FileName", 0);
                string FileUInt = pVal.SelectedDataTable.GetValue("U_FilePath", 0);
                UpLoad.Common_UpLoad objUp = new UpLoad.Common_UpLoad();
                objUp.DownFile(FileName, FileUInt);
            }
        }

        private void Cancel()
        {
            Grid grd = ListForm.Items.Item("Grid").Specific as Grid;
            for (int i = 0; i < grd.Rows.Count; i++)
            {
                // A grid row is removed when its DocEntry equals the DocEntry of this form's
                // header, both compared as trimmed text.
                if (grd.DataTable.GetValue("DocEntry", i).ToString().Trim() == CurrentForm.DataSources.DBDataSources.Item(ThisTableName).GetValue("DocEntry", 0).Trim())
                {
                    grd.DataTable.Rows.Remove(i);
                }

            }
        }

        #region 初始化

        private void InitializeForm(string parms)
        {
            // The parameter is "listFormUID;serial;entry", the same layout AddNew builds. Index 0
            // is the list form, and index 2 is this record's entry.
            Form topForm = SBOApp.Forms.Item(parms.Split(new char[] { ';' })[0]);
            Form BNOForm = SBOApp.Forms.Item(topForm.DataSources.UserDataSources.Item("ParentUID").Value);
            String BnoEntry = topForm.DataSources.UserDataSources.Item("BNOEntry").Value;

            // ParentUID has to be written before CopyFrom runs, because CopyFrom reaches the
            // source form through BNOForm, which starts from this value.
            base.CurrentForm.DataSources.UserDataSources.Item("ParentUID").Value = parms.Split(new char[] { ';' })[0];

            string thisEntry = parms.Split(new char[] { ';' })[2];
            base.CurrentForm.DataSources.UserDataSources.Item("thisEntry").Value = thisEntry;



            //父窗体
            Grid grd = topForm.Items.Item("Grid").Specific;
            Recordset rs = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);

            //判断业务协议中本层的记录是否存在
            int bnoEntryValue;
            int thisEntryValue;
            // Any value that is not an integer becomes -1, so the SQL stays numeric and simply
            // finds no row. For example, an empty BnoEntry gives "U_BaseEntry = -1".
            String s = string.Format("select DocEntry from [{0}] where U_BaseEntry = {1} and DocEntry = {2}", ThisTableName,
                int.TryParse(BnoEntry, out bnoEntryValue) ? bnoEntryValue.ToString() : "-1",
                int.TryParse(thisEntry, out thisEntryValue) ? thisEntryValue.ToString() : "-1");

            rs.DoQuery(s);
            // A row that matches both the base entry and the entry means the record is already
            // saved, so it is loaded. Otherwise a new record is built from the parent data.
            if (rs.RecordCount > 0)
            {
                //存在
                Find(thisEntry);
            }
            else //不存在
            {
                CopyFrom();
            }

            // This runs after Find or CopyFrom, so the DocEntry sent to the list grid is the one
            // now in this form's header.
            Utils.UpdateListFormGrid(SBOApp, topForm.UniqueID, base.CurrentForm.UniqueID, base.CurrentForm.DataSources.DBDataSources.Item(ThisTableName).GetValue("DocEntry", 0).Trim());




        }

        private void Find(string thisEntry)
        {
            // Find mode lets clicking item "1" search by the value typed into item "3".
            CurrentForm.Mode = BoFormMode.fm_FIND_MODE;

            CurrentForm.Items.Item("3").Enabled = true;
            (CurrentForm.Items.Item("3").Specific as EditText).Value = thisEntry;

            CurrentForm.Items.Item("1").Click(BoCellClickType.ct_Collapsed);
        }

        //直接利用BNO复制
        private void CopyFrom()
        {

            CurrentForm.Mode = BoFormMode.fm_ADD_MODE;

            //得到本层的数据
            DBDataSource dTarget = CurrentForm.DataSources.DBDataSources.Item(ThisTableName);
            // In this path the DocEntry comes from Utils.GetNextEntry for ThisObjectCode, not from
            // the entry passed in the parameter.
            dTarget.SetValue("DocEntry", 0, Utils.GetNextEntry(ThisObjectCode));

            //得到父层数据
            DBDataSource dFather = null;
            foreach (DBDataSource ds in BNOForm.DataSources.DBDataSources)
            {
                // The source is a table whose name ends with OBNO in any letter case and contains
                // no run of digits ending at a word boundary. If several match, the last one wins,
                // and if none matches dFather stays null.
                if (new Regex(@"\d+\b").Match(ds.TableName).Success == false&& ds.TableName.ToUpper().EndsWith("OBNO"))
                {
                    dFather = ds;
                }
            }

            //复制数据
            Utils.CopyDBDS(dFather, dTarget, new Dictionary<string, object> { { "DocEntry", dTarget.GetValue("DocEntry", 0) } }, null, null, true);

            // These links tie the new record to its parent: U_BaseEntry gets the parent's
            // DocEntry, U_BaseSerial gets its U_SerialNum, and the remarks copied from the parent
            // are cleared.
            CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_BaseEntry", 0, dFather.GetValue("DocEntry", 0).Trim());
            CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_BaseSerial", 0, dFather.GetValue("U_SerialNum", 0).Trim());
            CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_Remarks", 0, "");
        }

        private void CopyFrom(string fatherFormUid, string thisEntry)
        {
            CurrentForm.Mode = BoFormMode.fm_ADD_MODE;

            CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("DocEntry", 0, thisEntry);

            Form parentForm = SBOApp.Forms.Item(fatherFormUid);

            //得到本层的数据
            DBDataSource dTarget = CurrentForm.DataSources.DBDataSources.Item(ThisTableName);

            //得到父层数据
            DBDataSource dFather = null;
            // This uses the same OBNO selection as CopyFrom(), but on the form given by the caller
            // instead of BNOForm.
            foreach (DBDataSource ds in parentForm.DataSources.DBDataSources)
            {
                if (new Regex(@"\d+\b").Match(ds.TableName).Success == false && ds.TableName.ToUpper().EndsWith("OBNO"))
                {
                    dFather = ds;
                }
            }

            //复制数据
            Utils.CopyDBDS(dFather, dTarget, null, null, null, true);

            // This copy passes no fixed DocEntry value. So thisEntry is written again after the
            // copy, along with the parent's entry and serial number.
            string fatherDocEntry = dFather.GetValue("DocEntry", 0).Trim();
            string fatherSerialNum = dFather.GetValue("U_SerialNum", 0).Trim();

            CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("DocEntry", 0, thisEntry);
            CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_BaseEntry", 0, fatherDocEntry);
            CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_BaseSerial", 0, fatherSerialNum);
        }

        #endregion

        private void AddNew()
        {
            //获取业务协议Form
            Form BNOForm = SBOApp.Forms.Item(base.CurrentForm.DataSources.UserDataSources.Item("ParentUID").Value);
            Grid grd = BNOForm.Items.Item("Grid").Specific as Grid;

            // SonType names the child form to open, and BNOEntry is passed on as the middle part
            // of the parameter.
            string sonType = BNOForm.DataSources.UserDataSources.Item("SonType").Value.Trim();
            string BNO_SerialNum = BNOForm.DataSources.UserDataSources.Item("BNOEntry").Value.Trim();
            string sonTable = BNOForm.DataSources.UserDataSources.Item("SonTable").Value.Trim().Split(new char[] { '/' })[0];


            Recordset rs = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);


            // The new entry is the largest DocEntry in the grid plus one. For example, rows 1, 3
            // and 2 give 4, and an empty grid gives 1.
            int maxValue = 0;
            for (int i = 0; i < grd.DataTable.Rows.Count; i++)
            {
                maxValue = grd.DataTable.GetValue("DocEntry", i) > maxValue ? grd.DataTable.GetValue("DocEntry", i) : maxValue;
            }

            String thisEntry = Convert.ToString((maxValue + 1));

            // This is the "uid;serial;entry" string that InitializeForm(string) splits on ';'.
            String param = string.Format("{0};{1};{2}", BNOForm.UniqueID, BNO_SerialNum, thisEntry);

            //清空行号为零的行
            if (grd.DataTable.Rows.Count > 0 && grd.DataTable.GetValue("DocEntry", 0).ToString() == "0")
            {
                grd.DataTable.Rows.Remove(0);
            }

            // The row is added and given its entry before the child form opens, so the grid
            // already shows the reserved entry.
            grd.DataTable.Rows.Add(1);
            grd.DataTable.SetValue("DocEntry", grd.DataTable.Rows.Count - 1, thisEntry);

            base.ShowForm(sonType, param);
        }
    }
}
