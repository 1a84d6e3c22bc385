/*
 * Limits record browsing on a business-partner form to partners whose sales employee is in the
 * signed-in user's sales scope, and keeps an extra long-text address per address row in
 * CRD1.U_Address. On a navigation menu, non-superusers get a scope list from GetSalesPerson. The
 * current key is read from the form's business-object XML. GetNextSalesCode then checks whether
 * the unrestricted neighbour is in scope; if not, GotoNewObject finds a permitted partner with the
 * restricted TargetSQL and loads it through Find mode. For addresses, InitPB builds or toggles the
 * extra control, and AddressList caches values until UpdateAddressInfo writes them all in one
 * transaction.
 */
using SAPbobsCOM;

using SAPbouiCOM;

using System;
using System.Collections.Generic;
using System.Linq;
using SAPBoAddon;
using System.Xml;
using SAPBoAddon.B1AddonBase;
using B1Assistant = SAPBoAddon.B1Assistant;


namespace BoAddonBiz_FreightForwarder.SystemForm
{
    partial class B1Form_BusinessPartner : B1Form
    {
        private string Value = string.Empty;

        /// <summary>
        /// Key parts of the address row last handled by GetAddressInfo or SetAddressInfo; each call
        /// overwrites them, so they only hold the most recent row.
        /// </summary>
        private string CardCode = string.Empty;
        private string CardCodeLineNum = string.Empty;
        private string AdresType = string.Empty;
        private string Address = string.Empty;

        /// <summary>
        /// Cache of address texts keyed by CardCode, CardCodeLineNum and AdresType; InitPB empties
        /// it, so it lives only until the next switch to browse mode or a successful
        /// UpdateAddressInfo.
        /// </summary>
        private IList<AddressInfo> AddressList = new List<AddressInfo>();

        /// <summary>
        /// Item, data and menu handlers are attached once per instance, so each form instance
        /// routes its own events here.
        /// </summary>
        public B1Form_BusinessPartner()
        {
            frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_BusinessPartner_frm_ItemEvent);
            frm_FormDataEvent += new IB1FormEvents.B1FormDataEventEventHandler(B1Form_BusinessPartner_frm_FormDataEvent);
            frm_MenuEvent += new IB1FormEvents.B1MenuEventEventHandler(B1Form_BusinessPartner_frm_MenuEvent);
        }

        /// <summary>
        /// Acts only before SAP runs the menu action. BubbleEvent decides whether SAP's own
        /// navigation proceeds (true) or is replaced by GotoNewObject (false).
        /// </summary>
        void B1Form_BusinessPartner_frm_MenuEvent(B1MenuEvent pVal, ref bool BubbleEvent)
        {
            if (pVal.BeforeAction)
            {
                switch (pVal.MenuUID)
                {
                    case  "1289":        //上一个
                    case "1288":        //下一个
                    case "1290":        //最早单据
                    case "1291":        //最新单据
                        // Superusers skip all filtering and browse every partner.
                        if (!IsManager(SBOCompany.UserSignature))
                        {
                            IList<int> UserIDs = GetSalesPerson(SBOCompany.UserSignature);
                            // The local CardCode shadows the field of the same name; it is the key
                            // of the record shown now, or empty when the form has no loaded
                            // object.
                            var CardCode = GetCurrentObjectKey(UserIDs, CurrentFormEx.BusinessObject.Key);
                            var Next = GetNextSalesCode(UserIDs, CardCode, pVal.MenuUID);
                            // If the plain neighbour in DocEntry order belongs to a permitted
                            // sales code, SAP's default step lands on an allowed record, so it is
                            // let through unchanged.
                            if (Next)
                            {
                                BubbleEvent = true;
                                return;
                            }
                            else
                            {
                                // Cancelling first stops SAP from also moving, so only the record
                                // chosen by GotoNewObject is opened.
                                BubbleEvent = false;
                                GotoNewObject(UserIDs, CardCode, CurrentFormEx.UniqueID, CurrentFormEx.DataBrowser.BrowseBy, pVal.MenuUID);
                                return;
                            }
                        }
                        else
                        {
                            BubbleEvent = true;
                            return;
                        }
                }
            }
        }

        #region B1Form Event

        //保存前检查
        protected override bool BeforeSaveCheckFormData()
        {
            // Saving is never blocked by this check.
            return true;
        }

        protected override void FormEditModeChange(frmItemEditMode frmEditMode)
        {
            // Each entry into browse mode rebuilds or re-toggles the address control and clears
            // the address cache.
            if (frmEditMode == frmItemEditMode.fe_BrowseMode)
            {
                InitPB();
            }
        }

        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            // Binds this class to system form type "134"; the base class uses it to route that
            // form's events here.
            base.FormSetting.FormType = "134";
        }

        //表单初始化
        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
        }

        #endregion

        #region 方法

        /// <summary>
        /// 获取地址信息
        /// </summary>
        private void GetAddressInfo(int row)
        {
            // Matrix "69" columns "20" and "53" at the given row supply the line name and type
            // that, with the partner code from item "5", form the lookup key.
            Matrix AddMatrix = CurrentForm.Items.Item("69").Specific;
            CardCode = B1Assistant.Item.GetValue(CurrentForm, "5").ToString();
            CardCodeLineNum = AddMatrix.GetCellSpecific("20", row).Value.ToString();
            AdresType = AddMatrix.GetCellSpecific("53", row).Value.ToString();
            // Reset so that a key with no stored row ends with an empty text in the data source
            // instead of the previous row's value.
            Address = "";
            //查询当前选中值的ObjKey,AdressType 
            foreach (var AddrObj in this.AddressList)
            {
                // A cached entry wins over the database, so text entered but not yet saved is
                // shown again when the row is reselected.
                if (CardCode == AddrObj.CardCode && CardCodeLineNum == AddrObj.CardCodeLineNum && AdresType == AddrObj.AdresType)
                {
                    CurrentForm.DataSources.UserDataSources.Item("Address").Value = AddrObj.Address;
                    return;
                }
            }

            //查询
            Recordset IsExist = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            string sql = string.Empty;
            sql = @"SELECT U_Address FROM CRD1 Where CardCode = '{0}' And Address='{1}' And AdresType = '{2}'";
            // Parameters are quote-doubled by SqlEscape before being placed in the quoted
            // literals, e.g. "O'Neil" becomes 'O''Neil'.
            IsExist.DoQuery(string.Format(sql, SqlEscape(CardCode), SqlEscape(CardCodeLineNum), SqlEscape(AdresType)));
            // Only a found row is cached; a missing row is queried again on every call.
            if (IsExist.RecordCount > 0)
            {
                Address = IsExist.Fields.Item("U_Address").Value;
                CurrentForm.DataSources.UserDataSources.Item("Address").Value = Address;

                AddressInfo Add = new AddressInfo();
                Add.CardCode = CardCode;
                Add.CardCodeLineNum = CardCodeLineNum;
                Add.AdresType = AdresType;
                Add.Address = Address;
                AddressList.Add(Add);
                return;
            }
            // Reached only when no row matched, writing the empty Address set above.
            CurrentForm.DataSources.UserDataSources.Item("Address").Value = Address;
        }

        /// <summary>
        /// 扩展地址信息
        /// </summary>
        private void InitPB()
        {
            // Items.Item throws when the item does not exist, so the try/catch acts as "toggle if
            // present, create if missing".
            var oForm = CurrentForm;
            Item oItem = null;
            try
            {
                oItem = oForm.Items.Item("Address");
                // Existing control: only its visibility and the matrix columns are switched.
                InvoiceInfoControls(oForm, oItem);
            }
            catch
            {
                // First browse on this form: the extended edit is created and placed using the top
                // of item "144", the left of item "10001019" and the width of matrix "178".
                oItem = oForm.Items.Add("Address", BoFormItemTypes.it_EXTEDIT);

                var AddMatrix = oForm.Items.Item("144");
                oItem.Top = AddMatrix.Top;
                AddMatrix = oForm.Items.Item("10001019");
                oItem.Left = AddMatrix.Left;

                AddMatrix = oForm.Items.Item("178");
                //将地址信息控件添加到其他面版
                oItem.FromPane = 7;
                oItem.ToPane = 7;
                oItem.Width = AddMatrix.Width;
                oItem.Height = 130;

                EditText AddressText = oItem.Specific;
                // The user data source must exist before SetBound; the control and
                // GetAddressInfo/SetAddressInfo all read and write it by the name "Address".
                CurrentForm.DataSources.UserDataSources.Add("Address", BoDataType.dt_LONG_TEXT,254);
                AddressText.DataBind.SetBound(true, "", "Address");


                Matrix Add = oForm.Items.Item("178").Specific;
                //默认将编码隐藏
                foreach (Column Cl in Add.Columns)
                {
                    // Only column "1" of matrix "178" stays visible after creation.
                    if (Cl.UniqueID != "1")
                        Cl.Visible = false;
                }
            }
            // Runs on both paths, so cached unsaved texts are dropped whenever this method runs.
            AddressList.Clear();
        }

        /// <summary>
        /// 切换地址扩展控件与地址列的显示
        /// </summary>
        private void InvoiceInfoControls(Form oForm, Item oItem)
        {

            Matrix Add = null;
            // When item "480002075" is visible, the extended control is hidden and matrix "178"
            // goes back to showing columns 2–6 at height 120.
            if (oForm.Items.Item("480002075").Visible)         //如果地址内容可用,将控件隐藏
            {
                oItem.Visible = false;
                Add = oForm.Items.Item("178").Specific;
                Add.Columns.Item("2").Visible = true;
                Add.Columns.Item("3").Visible = true;
                Add.Columns.Item("4").Visible = true;
                Add.Columns.Item("5").Visible = true;
                Add.Columns.Item("6").Visible = true;
                oForm.Items.Item("178").Height = 120;

                return;
            }
            // The extended control is shown only on pane 7, so it does not overlap items on other
            // tabs.
            if (oForm.PaneLevel == 7)
            {
                oItem.Visible = true;
            }
            else
            {
                oItem.Visible = false;
            }

            // Columns 2–6 are hidden on every pane in this branch, not only on pane 7.
            Add = oForm.Items.Item("178").Specific;
            Add.Columns.Item("2").Visible = false;
            Add.Columns.Item("3").Visible = false;
            Add.Columns.Item("4").Visible = false;
            Add.Columns.Item("5").Visible = false;
            Add.Columns.Item("6").Visible = false;
        }

        /// <summary>
        /// 将地址信息保存到列表
        /// </summary>
        private void SetAddressInfo()
        {
            // The key always comes from row 1 of matrix "178" (columns "1" and "43"), while the
            // text comes from the "Address" data source.
            Matrix Add = CurrentForm.Items.Item("178").Specific;
            CardCode = B1Assistant.Item.GetValue(CurrentForm, "5").ToString(); ;
            CardCodeLineNum = Add.GetCellSpecific("1", 1).Value.ToString();
            AdresType = Add.GetCellSpecific("43", 1).Value.ToString();
            Address = CurrentForm.DataSources.UserDataSources.Item("Address").Value.ToString();

            AddressInfo Attach = new AddressInfo();
            Attach.CardCode = CardCode;
            Attach.CardCodeLineNum = CardCodeLineNum;
            Attach.AdresType = AdresType;
            Attach.Address = Address;
            foreach (AddressInfo AdInfo in AddressList)
            {
                // Upsert: an entry with the same three key parts gets its text replaced, so the
                // cache holds at most one entry per key added here.
                if (Attach.CardCode == AdInfo.CardCode && Attach.CardCodeLineNum == AdInfo.CardCodeLineNum && Attach.AdresType == AdInfo.AdresType)
                {
                    AdInfo.Address = Address;
                    return;
                }
            }
            // New keys are appended and written to the database only by UpdateAddressInfo.
            AddressList.Add(Attach);
        }


        /// <summary>
        /// 更新联系信息
        /// </summary>
        private void UpdateAddressInfo()
        {
            try
            {
                Recordset Obj = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
                string sql = string.Empty;
                // A transaction is opened only when none is active; the commit below ends
                // whichever transaction is active, including one opened by a caller.
                if (!SBOCompany.InTransaction) SBOCompany.StartTransaction(); ;
                foreach (var Add in AddressList)
                {
                    sql = "UPDATE CRD1 SET U_Address = N'{0}' Where CardCode = '{1}' And Address = '{2}' And AdresType = '{3}' ";
                    // The text is quote-doubled in place on the cached entry before being
                    // formatted into the N'' literal.
                    Add.Address = Add.Address.Replace("'", "''");
                    sql = string.Format(sql, Add.Address, SqlEscape(Add.CardCode), SqlEscape(Add.CardCodeLineNum), SqlEscape(Add.AdresType));
                    Obj.DoQuery(sql);
                }
                // All cached rows are committed together, or, through the catch, none are.
                if (SBOCompany.InTransaction) SBOCompany.EndTransaction(BoWfTransOpt.wf_Commit);

                // After a commit the control is re-toggled and the cache emptied, so saved entries
                // are not written again.
                InitPB();

            }
            catch (Exception ex)
            {
                // Any failing UPDATE rolls back the earlier ones in the same loop before the
                // exception is rethrown.
                if (SBOCompany.InTransaction) SBOCompany.EndTransaction(BoWfTransOpt.wf_RollBack);
                throw ex;
            }
        }

        /// <summary>
        /// 转义SQL字符串中的单引号
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        private static string SqlEscape(string value)
        {
            // Null stays null; string.Format renders a null argument as empty text, giving ''.
            return value == null ? null : value.Replace("'", "''");
        }

        /// <summary>
        /// 查找用户是否为超级管理员
        /// </summary>
        /// <param name="UserSign"></param>
        /// <returns></returns>
        private bool IsManager(int UserSign)
        {
            // A user counts as manager only when an OUSR row has this UserID and SUPERUSER = 'Y'.
            var sql = @"SELECT * FROM OUSR Where UserID = {0} And SUPERUSER = 'Y'";
            sql = string.Format(sql, UserSign.ToString());

            Recordset Obj = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            Obj.DoQuery(sql);
            if (Obj.RecordCount > 0)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// TargetSQL
        /// </summary>
        /// <param name="Command"></param>
        /// <param name="UserIDs"></param>
        /// <param name="CardCode"></param>
        private Recordset TargetSQL(string Command, IList<int> UserIDs, string CardCode = null)
        {
            var sql = string.Empty;
            Recordset Obj = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            // Builds the in-scope query for the menu command: {0} is the current CardCode and {1}
            // a comma list of permitted sales codes.
            switch (Command)
            {
                case "1288":
                    // Next: the first branch gives the first permitted partner with a higher
                    // DocEntry, the second any permitted partner; past the last permitted one only
                    // the second branch returns rows, and TOP 1 keeps a single row.
                    sql = @"
									SELECT TOP 1 * 
									FROM (
                                    SELECT * FROM (
                                    SELECT Top 1 T0.CardCode,T0.SlpCode
                                    FROM OCRD T0
                                    Where T0.DocEntry > (
					                                    SELECT T0.DocEntry
					                                    FROM OCRD T0
					                                    Where T0.CardCode = '{0}'
					                                    )  And T0.SlpCode in ({1})
                                    Order By T0.DocEntry Asc
                                    ) T1
									UNION ALL
                                    SELECT Top 1 T0.CardCode,T0.SlpCode
                                    FROM OCRD T0
                                    Where T0.SlpCode in ({1})			
									) T0	
                                    ";
                    break;
                case "1289":

                    // Previous: the same shape as "next" with the DocEntry comparison and ordering
                    // reversed.
                    sql = @"
										SELECT Top 1 * 
										FROM ( 
											SELECT * FROM (
											SELECT Top 1 T0.CardCode ,T0.SlpCode
											FROM OCRD T0
											Where T0.DocEntry < (
																	SELECT T0.DocEntry
																	FROM OCRD T0
																	Where T0.CardCode = '{0}'
																)  And T0.SlpCode in ({1})
											Order By T0.DocEntry Desc
											) T1
											UNION ALL
											SELECT Top 1 T0.CardCode ,T0.SlpCode
											FROM OCRD T0
											Where T0.SlpCode in ({1})
											) T0
                                    ";
                    break;
                case "1290":

                    // First and last ignore {0} and return the permitted partner with the lowest
                    // or highest DocEntry.
                    sql = @"

                                    SELECT Top 1 T0.CardCode ,T0.SlpCode
                                    FROM OCRD T0
                                    Where T0.SlpCode in ({1})
                                    Order By T0.DocEntry Asc
                                    ";

                    break;
                case "1291":
                    sql = @"

                                    SELECT Top 1 T0.CardCode ,T0.SlpCode
                                    FROM OCRD T0
                                    Where T0.SlpCode in ({1})
                                    Order By T0.DocEntry Desc
                                    ";
                    break;
                default:
                    break;
            }
            // Joins the codes, e.g. [3, 7, 7] gives "3,7,7," and then "3,7,7" after the trailing
            // comma is cut.
            string Value = string.Empty;
            foreach (var User in UserIDs)
            {
                Value += (User.ToString() + ",");
            }
            if (Value.Length > 0)
            {
                Value = Value.Substring(0, Value.Length - 1);
            }
            else
            {
                // An empty list becomes "-2" so that "IN ()" is never generated; the query then
                // matches only partners with SlpCode -2.
                Value = "-2";
            }

            //针对业务伙伴
            sql = string.Format(sql, SqlEscape(CardCode), Value);
            Obj.DoQuery(sql);
            return Obj;
        }

        /// <summary>
        /// TargetSQL
        /// </summary>
        /// <param name="Command"></param>
        /// <param name="CardCode"></param>
        private Recordset TargetSQL(string Command, string CardCode)
        {
            // Unrestricted variant: it finds the plain neighbour in DocEntry order with its
            // SlpCode, so the caller can test that code against the user's scope.
            var sql = string.Empty;
            Recordset Obj = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            switch (Command)
            {
                case "1288":
                    sql = @"

                                    SELECT Top 1 T0.CardCode,T0.SlpCode
                                    FROM OCRD T0
                                    Where T0.DocEntry > (
					                                    SELECT T0.DocEntry
					                                    FROM OCRD T0
					                                    Where T0.CardCode = '{0}'
					                                    )
                                    Order By T0.DocEntry Asc

                                    ";
                    break;
                case "1289":

                    sql = @"

                                    SELECT Top 1 T0.CardCode ,T0.SlpCode
                                    FROM OCRD T0
                                    Where T0.DocEntry < (
					                                    SELECT T0.DocEntry
					                                    FROM OCRD T0
					                                    Where T0.CardCode = '{0}'
					                                    ) 
                                    Order By T0.DocEntry Desc

                                    ";
                    break;
                case "1290":
                    sql = @"

                                    SELECT Top 1 T0.CardCode ,T0.SlpCode
                                    FROM OCRD T0
                                    Order By T0.DocEntry Asc
                                    ";

                    break;
                case "1291":
                    sql = @"

                                    SELECT Top 1 T0.CardCode ,T0.SlpCode
                                    FROM OCRD T0
                                    Order By T0.DocEntry Desc
                                    ";
                    break;
                default:
                    break;
            }

            //针对业务伙伴
            var Value = string.Empty;
            // Only {0} appears in these statements, so the empty second argument has no effect.
            sql = string.Format(sql, SqlEscape(CardCode), Value);
            Obj.DoQuery(sql);
            return Obj;
        }


        /// <summary>
        /// 查看浏览上一个 下一个 最后 最早单据
        /// </summary>
        private void GotoNewObject(IList<int> UserIDs, string CardCode, string FormUID, string ItemUID, string Command)
        {
            Recordset Obj = null;
            // With no current key, the earliest permitted partner ("1290") is the target whatever
            // the menu command was.
            if (string.IsNullOrEmpty(CardCode))
            {
                Obj = TargetSQL("1290", UserIDs);
            }
            else
            {
                Obj = TargetSQL(Command, UserIDs, CardCode);
            }


            // No permitted row at all leaves the form where it is and shows a status-bar message.
            if (Obj.RecordCount <= 0)
            {
                SBOApp.SetStatusBarMessage("您没有浏览其他数据的权限，请与管理员联系进行权限分配。。", BoMessageTime.bmt_Medium, true);
                return;
            }
            else
            {
                var oForm = SBOApp.Forms.Item(FormUID);
                // In Find mode, writing the code into the BrowseBy item and clicking item "1"
                // makes SAP search for and load that partner.
                oForm.Mode = BoFormMode.fm_FIND_MODE;
                EditText Txt = oForm.Items.Item(ItemUID).Specific;
                Txt.Value = Obj.Fields.Item("CardCode").Value;
                oForm.Items.Item("1").Click();
            }
        }

        /// <summary>
        /// 是否为用户权限范围内
        /// </summary>
        /// <returns></returns>
        private bool GetNextSalesCode(IList<int> UserIDs, string CardCode, string Command)
        {
            // Checks the unrestricted neighbour; at the end of the table there is no row and the
            // result is false, so the restricted path takes over.
            var Obj = TargetSQL(Command, CardCode);
            if (Obj.RecordCount > 0)
            {
                // The SlpCode of the neighbour decides the result: in UserIDs means SAP's own
                // navigation may proceed.
                int SalesCode = Obj.Fields.Item("SlpCode").Value;
                var IsExist = UserIDs.Contains(SalesCode);

                return IsExist;
            }
            return false;
        }

        /// <summary>
        /// 当前唯一键
        /// </summary>
        /// <returns></returns>
        private string GetCurrentObjectKey(IList<int> UserIDs, string ObjectXml)
        {
            string key = string.Empty;
            // No loaded object means no key, and callers treat "" as "start from the first
            // permitted record".
            if (string.IsNullOrEmpty(ObjectXml))
                return "";

            XmlDocument doc = new XmlDocument();
            // Clearing the resolver stops external DTDs or entities from being fetched while
            // parsing.
            doc.XmlResolver = null;
            doc.LoadXml(ObjectXml);
            // Takes the text of the first child of the root, e.g.
            // "<BP><CardCode>C001</CardCode></BP>" gives "C001".
            key = doc.SelectSingleNode("*").SelectSingleNode("*").InnerText;
            return key;
        }

        private IList<int> GetSalesPerson(int UserID)
        {
            // Builds the permitted sales codes: the user's own, plus, for role "L", the other
            // members of that team and of all its descendant teams; duplicates may occur and do
            // not matter for Contains or IN.
            IList<int> Users = new List<int>();
            //通过UserID获取员工信息
            var sql = @"
                                    SELECT T0.UserID,T1.SalesPrson,T2.role,T3.teamID,t3.descriptio,T3.U_FatherID
                                    FROM OUSR T0
	                                    INNER JOIN OHEM T1 ON T0.USERID = T1.userId
	                                    INNER JOIN HTM1 T2 ON T1.empID = T2.empID
	                                    INNER JOIN OHTM T3 ON T2.teamID = T3.teamID
                                    Where T0.UserID = {0}
                                    ";
            Recordset Obj = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            sql = string.Format(sql, UserID);
            Obj.DoQuery(sql);
            // Only the first row of the join is read, so a user in several teams is scoped by
            // whichever team row comes first; no row gives an empty list.
            if (Obj.RecordCount > 0)
            {
                int SpCode = Obj.Fields.Item("SalesPrson").Value;
                Users.Add(SpCode);

                // Only role "L" widens the scope beyond the user's own sales code.
                if (Obj.Fields.Item("role").Value == "L")
                {
                    var Group = Obj.Fields.Item("descriptio").Value;
                    //通过分组人员信息获取分组人员编码
                    sql = @"
                                SELECT T0.UserID,T0.User_Code,T0.U_Name,T1.SalesPrson,T2.role,T3.teamID,t3.descriptio,T3.U_FatherID
                                FROM OUSR T0
	                                INNER JOIN OHEM T1 ON T0.USERID = T1.userId
	                                INNER JOIN HTM1 T2 ON T1.empID = T2.empID
	                                INNER JOIN OHTM T3 ON T2.teamID = T3.teamID
                                Where cast(T3.descriptio as nvarchar(30)) = '{0}' And T0.UserID <> {1}
                                ";
                    // UserID is read from the current row before DoQuery replaces that row set, so
                    // the order of these two lines matters.
                    sql = string.Format(sql, SqlEscape(Group), Obj.Fields.Item("UserID").Value);
                    Obj.DoQuery(sql);
                    
                    // The recordset is walked with MoveNext for RecordCount rows, as SAP
                    // recordsets have no index access.
                    for (int i = 0; i < Obj.RecordCount; i++)
                    {
                        SpCode = Obj.Fields.Item("SalesPrson").Value;
                        Users.Add(SpCode);
                        Obj.MoveNext();
                    }

                    System.Collections.Generic.IList<string> UseTeam = new System.Collections.Generic.List<string>();
                    // Descendant teams are found by matching OHTM.U_FatherID against the team
                    // description, not a numeric ID.
                    GetTeam(UseTeam, Group);
                    foreach (var ss in UseTeam)
                    {
                        sql = @"
                                SELECT T0.UserID,T0.User_Code,T0.U_Name,T1.SalesPrson,T2.role,T3.teamID,t3.descriptio,T3.U_FatherID
                                FROM OUSR T0
	                                INNER JOIN OHEM T1 ON T0.USERID = T1.userId
	                                INNER JOIN HTM1 T2 ON T1.empID = T2.empID
	                                INNER JOIN OHTM T3 ON T2.teamID = T3.teamID
                                Where cast(T3.descriptio as nvarchar(30)) = '{0}'
                                ";
                        // Each collected team adds all its members, including their leaders.
                        sql = string.Format(sql, SqlEscape(ss));

                        Obj.DoQuery(sql);

                        for (int i = 0; i < Obj.RecordCount; i++)
                        {
                            SpCode = Obj.Fields.Item("SalesPrson").Value;
                            Users.Add(SpCode);
                            Obj.MoveNext();
                        }
                    }
                }
            }
            return Users;

        }

        /// <summary>
        /// 获取当前用户分组下的小组返回
        /// </summary>
        /// <param name="GroupID"></param>
        private void GetTeam(IList<string> UseTeam, string GroupID)
        {
            //通过分组人员信息获取分组人员编码
            var sql = @"SELECT descriptio FROM OHTM T0 Where T0.U_FatherID = '{0}'";
            // Returns child teams whose U_FatherID equals the given description.
            sql = string.Format(sql, SqlEscape(GroupID));

            // A fresh recordset per call keeps the recursive calls from moving this level's
            // cursor.
            Recordset Obj = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            Obj.DoQuery(sql);
            for (int i = 0; i < Obj.RecordCount; i++)
            {
                var Value = Obj.Fields.Item("descriptio").Value;
                UseTeam.Add(Value);
                // Depth-first: each child's own children are added right after it, and the
                // recursion stops at a team with no child rows.
                GetTeam(UseTeam, Value);
                Obj.MoveNext();
            }
            return;
        }
        #endregion
    }
}
