/*
 * Configures an SAP Business One add-on form and handles its menu events. The form settings decide
 * which items can be edited in add, browse and find mode, with browse mode depending on the status
 * value in item "7". After the Create menu runs, a stored procedure and the ONNM counter fill the
 * header's serial and base entry, and the handler then stamps today's date and the current user.
 * CreateSalesOrder, CreateDelivery and PrintDelivery form a chain: a Charges list becomes a sales
 * order, that order's key feeds a delivery copied from its lines, and the delivery key is passed
 * to the report print setting.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using SAPBoAddon;
using SAPbobsCOM;
using System.Data;
using SAPbouiCOM;
using System.Windows.Forms;

namespace BoAddonBiz_FreightForwarder.Air.AirPortWork.Warehouse
{
    [BoAddonBiz_FreightForwarder.BusinessBase.ControlB1Form(IsNew = true, FormType = "PELVIVIO_FF_Storage_In_BJS")]
    public partial class B1Form_Warehouse_In : SAPBoAddon.B1Form
    {
        private int CargoCurrentOffset = 0;

        protected override bool BeforeSaveCheckFormData()
        {
            #region upake("BeforeSaveCheckFormData")
            // Always returns true, so saving goes ahead with no form-level check here.
            return true;
            #endregion upake("BeforeSaveCheckFormData")
        }

        protected override void FormEditModeChange(SAPBoAddon.frmItemEditMode frmEditMode)
        {
        }

        protected override void FormInfoSetting(SAPBoAddon.B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_FF_Storage_In_BJS";
            FormSetting.FormFileName = "PELVIVIO_FF_StorageBJSInForm.srf";

            // In add mode, the items returned by Utils.GetFormItems for the form XML are enabled,
            // and the four listed items are then disabled.
            FormSetting.FormModeSetting.itmNewModeEnable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, null, null);
            FormSetting.FormModeSetting.itmNewModeDisable = new string[] { "17", "l_base", "3", "11" };

            // The value of item "7" picks which BrowseModeSetting below applies: P, R, C or D.
            FormSetting.FormModeSetting.StatusItemUID = "7";

            BrowseModeSetting bm = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            bm.Status = "P";
            bm.itmBrowseModeEnable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, null, null);
            bm.itmBrowseModeDisable = new string[] { "3", "17", "l_base", "13", "Previous", "Next", "Survey" };
            bm = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            bm.Status = "R";
            bm.itmBrowseModeDisable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, null, null);
            bm = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            bm.Status = "C";
            // Status C passes btnCancel as the third argument, which is the only way its setting
            // differs from R and D.
            bm.itmBrowseModeDisable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, new string[] { "btnCancel" }, null);
            bm = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            bm.Status = "D";
            bm.itmBrowseModeDisable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, null, null);


            // In find mode only item "3" is enabled.
            FormSetting.FormModeSetting.itmFindModeEnable = new string[] { "3" };
        }



        public B1Form_Warehouse_In()
        {
            // Wires the four base-class form events to this form's handlers.
            this.frm_ChooseFormListEvent += new IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_Warehouse_In_frm_ChooseFormListEvent);
            this.frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_Warehouse_In_frm_ItemEvent);
            this.frm_FormDataEvent += new IB1FormEvents.B1FormDataEventEventHandler(B1Form_Warehouse_In_frm_FormDataEvent);
            this.frm_MenuEvent += new IB1FormEvents.B1MenuEventEventHandler(B1Form_Warehouse_In_frm_MenuEvent);
        }

        private void B1Form_Warehouse_In_frm_MenuEvent(SAPBoAddon.B1AddonBase.B1MenuEvent pVal, ref bool BubbleEvent)
        {
            if (pVal.BeforeAction)
            {
                #region upake("B1Form_Warehouse_In_frm_MenuEvent_Before")
                // For record navigation (previous, next, first, last), the before-action branch
                // returns at once and leaves BubbleEvent unchanged, so SAP carries on with the
                // navigation.
                if (pVal.MenuUID == "1289"//Previous
                    || pVal.MenuUID == "1288"//Next
                    || pVal.MenuUID == "1290"//First
                    || pVal.MenuUID == "1291")//Last
                {
                    return;
                }
                #endregion upake("B1Form_Warehouse_In_frm_MenuEvent_Before")
            }
            else
            {
                #region upake("B1Form_Warehouse_In_frm_MenuEvent_After")
                if (pVal.MenuUID == "1282")//Create
                {
                    // The serial number is generated before the date and operator are set; all
                    // three write to the header data source of the new record.
                    GetSerialNumberByProc(this.CurrentForm);

                    // 文件日期
                    this.CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OSTG").SetValue("U_DocDate", 0, DateTime.Now.ToString("yyyyMMdd"));
                    //制单人
                    this.CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OSTG").SetValue("U_Operator", 0, SBOCompany.UserSignature.ToString());
                }
                #endregion upake("B1Form_Warehouse_In_frm_MenuEvent_After")
            }

        }

        #region 获取流水号
        /// <summary>
        /// 編號規則-通過存儲過程生成編號
        /// </summary>
        /// <param name="oForm">單據窗體</param>
        public void GetSerialNumberByProc(SAPbouiCOM.Form oForm)

        {
            //單據編號
            string strDocNo = string.Empty;
            //單據數據源
            DBDataSource dbds;
            Recordset rs = SAPBoAddon.B1Addon.b.SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            string PortId = "";
            string strSql = string.Empty;


            // Finds the header table through the data binding of the BrowseBy item instead of a
            // fixed name, so the method works on any form whose browse item is bound to its header
            // table.
            dbds = oForm.DataSources.DBDataSources.Item(((dynamic)oForm.Items.Item(oForm.DataBrowser.BrowseBy).Specific).DataBind.TableName);
            // The transport type is read at the data source's current offset and becomes the
            // second argument of the stored procedure.
            PortId = dbds.GetValue("U_TransportType", dbds.Offset).Trim();

            string strObjectCode = oForm.BusinessObject.Type;


            // Both arguments are passed as N'...' literals with single quotes doubled, so a value
            // such as O'Hare is sent as N'O''Hare'.
            strSql = string.Format("EXEC PELVIVIO_AL_GetSerialNumber N'{0}',N'{1}'  ", strObjectCode.Replace("'", "''"), PortId.Replace("'", "''"));
            rs.DoQuery(strSql);
            // If the procedure returns no rows, neither U_BaseSerial nor U_BaseEntry is changed.
            if (rs.RecordCount > 0)
            {
                //获得流水号
                strDocNo = rs.Fields.Item("SerNum").Value;
                //编辑单号和AutoKey
                dbds.SetValue("U_BaseSerial", dbds.Offset, strDocNo);
                //计数器
                rs.DoQuery("SELECT AUTOKEY FROM [ONNM] WHERE ObjectCode = 'PELVIVIO_FF_BusinessOpera'");
                if (rs.RecordCount > 0)
                {
                    // U_BaseEntry gets the ONNM AUTOKEY counter for the PELVIVIO_FF_BusinessOpera
                    // object, converted to a string, and is set only when that row exists.
                    dbds.SetValue("U_BaseEntry", dbds.Offset, Convert.ToString(rs.Fields.Item("AUTOKEY").Value));
                }
            }
        }
        #endregion
        private void UpdateBO()
        {
            // Reads the header's base entry and the ATA from the first row of the line table only;
            // ATA values on later rows are not used.
            string DocEntry = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OSTG").GetValue("U_BaseEntry", 0).Trim();
            string ata = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_STG1").GetValue("U_ATA", 0).Trim();

            Recordset recordset = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);

            // Writes that ATA to the @PELVIVIO_FF_OBNO row whose DocEntry equals U_BaseEntry, with
            // single quotes doubled in both values.
            recordset.DoQuery("UPDATE [@PELVIVIO_FF_OBNO] SET U_ATA = '" + ata.Replace("'", "''") + "' Where DocEntry = '" + DocEntry.Replace("'", "''") + "'");
        }


        private int CreateSalesOrder(Charges charges)
        {

            Documents SalesOrder = SBOCompany.GetBusinessObject(BoObjectTypes.oOrders);
            SalesOrder.CardCode = charges.CardCode;
            SalesOrder.DocDate = DateTime.Now;
            SalesOrder.DocDueDate = DateTime.Now;

            // The document currency is fixed to RMB, which matches the fixed Currency and Rate of
            // every Charge line.
            SalesOrder.DocCurrency = "RMB";
            SalesOrder.ShipToCode = "";

            // Charges with a price of zero or less get no order line, so an order can end up with
            // fewer lines than the Charges list has items.
            foreach (var line in charges.Where(line => line.Price > 0))
            {
                // Each pass fills the last line of the collection, and Lines.Add at the end of the
                // pass opens the next one.
                SalesOrder.Lines.SetCurrentLine(SalesOrder.Lines.Count - 1);

                SalesOrder.Lines.ItemCode = line.ItemCode;
                SalesOrder.Lines.Quantity = line.Quantity;
                // BarCode is used to carry the charge's short name.
                SalesOrder.Lines.BarCode = line.ShortName;    //物料缩写
                SalesOrder.Lines.UnitPrice = line.Price;
                SalesOrder.Lines.DiscountPercent = 0;
                SalesOrder.Lines.Currency = line.Currency;
                SalesOrder.Lines.Rate = line.Rate;
                SalesOrder.Lines.FreeText = line.FreeTxt;
                SalesOrder.Lines.TaxCode = "";
                SalesOrder.Lines.VatGroup = "";
                SalesOrder.Lines.ShipToCode = string.Empty;

                #region 行级自定义字段
                SalesOrder.Lines.UserFields.Fields.Item("U_Enterman").Value = line.Enterman;
                SalesOrder.Lines.UserFields.Fields.Item("U_EnterDate").Value = DateTime.Now.ToString("yyyy-MM-dd HH:mm");
                SalesOrder.Lines.UserFields.Fields.Item("U_IsCheck").Value = "Y";
                SalesOrder.Lines.UserFields.Fields.Item("U_BoType").Value = line.BaseType;
                SalesOrder.Lines.UserFields.Fields.Item("U_BoEntry").Value = line.BaseEntry;
                SalesOrder.Lines.UserFields.Fields.Item("U_BoSerialNum").Value = line.BaseSerialNum;
                SalesOrder.Lines.UserFields.Fields.Item("U_Cashier").Value = line.Cashier;
                #endregion
                SalesOrder.Lines.Add();
            }

            // On failure the COM object is released first, and the error code and description are
            // then read from the company.
            if (SalesOrder.Add() != 0)
            {
                if (System.Runtime.InteropServices.Marshal.IsComObject(SalesOrder)) System.Runtime.InteropServices.Marshal.FinalReleaseComObject(SalesOrder);
                string ex = string.Empty;
                // For error -5002 the message starts with the customer name from charges.CardName,
                // followed by the code and the SAP description.
                if (SBOCompany.GetLastErrorCode() == -5002)//Invalid Customer
                {
                    ex = "“" + charges.CardName + "” 在业务伙伴 客户 中没有添加，请添加业务伙伴后再执行此操作。\r\n";
                }
                throw new Exception(ex + SBOCompany.GetLastErrorCode().ToString() + " -- " + SBOCompany.GetLastErrorDescription());
            }
            if (System.Runtime.InteropServices.Marshal.IsComObject(SalesOrder)) System.Runtime.InteropServices.Marshal.FinalReleaseComObject(SalesOrder);

            // Returns the new order's key, which GetNewObjectKey gives as a string.
            return int.Parse(SBOCompany.GetNewObjectKey());
        }

        /// <summary>
        /// Count must be the number of lines on the sales order, because each delivery line is
        /// linked to order line i for i from 0 to Count - 1.
        /// </summary>
        private int CreateDelivery(int SalesOrder, string CardCode, int Count)
        {
            Documents Delivery = SBOCompany.GetBusinessObject(BoObjectTypes.oDeliveryNotes);
            Delivery.CardCode = CardCode;
            Delivery.DocDate = DateTime.Now;
            for (int i = 0; i < Count; i++)
            {
                Delivery.Lines.SetCurrentLine(Delivery.Lines.Count - 1);
                // BaseType 17 is the sales order object type, so each delivery line copies its
                // data from the order given by BaseEntry and BaseLine.
                Delivery.Lines.BaseType = 17;
                Delivery.Lines.BaseEntry = SalesOrder;
                Delivery.Lines.BaseLine = i;

                Delivery.Lines.Add();
            }
            if (Delivery.Add() != 0)
            {
                if (System.Runtime.InteropServices.Marshal.IsComObject(Delivery)) System.Runtime.InteropServices.Marshal.FinalReleaseComObject(Delivery);
                throw new Exception(SBOCompany.GetLastErrorCode().ToString() + " -- " + SBOCompany.GetLastErrorDescription());
            }
            if (System.Runtime.InteropServices.Marshal.IsComObject(Delivery)) System.Runtime.InteropServices.Marshal.FinalReleaseComObject(Delivery);

            // Returns the new delivery's key, parsed from GetNewObjectKey.
            return int.Parse(SBOCompany.GetNewObjectKey());
        }

        private void PrintDelivery(int Delivery)
        {
            // Passes the report file and the delivery key, as text, to Utils.SetPrintSetting.
            Utils.SetPrintSetting(SBOApp, "机场现结账单.rpt", Delivery.ToString());
        }

        #region Custom Class
        /// <summary>
        /// One charge line. Currency, Rate, Quantity, FreeTxt and BaseType are fixed values, and
        /// Enterman and EnterDate are worked out again on each read.
        /// </summary>
        protected class Charge
        {
            public string ItemCode
            {
                get;
                set;
            }

            public string ItemName
            {
                get;
                set;
            }

            public string ShortName
            {
                get;
                set;
            }

            public string Currency
            {
                get
                {
                    return "RMB";
                }
            }

            public double Rate
            {
                get
                {
                    return 1;
                }
            }

            public string FreeTxt
            {
                get
                {
                    return "机场操作";
                }
            }


            public string Unit
            {
                get;
                set;
            }

            public double Price
            {
                get;
                set;
            }

            public double Quantity
            {
                get
                {
                    return 1;
                }
            }

            public string Enterman
            {
                get
                {
                    // Reads the current user's Operator each time, so the value depends on who is
                    // logged in when the order line is written.
                    return Utils.GetCurrentUser().Operator;
                }
            }

            public string EnterDate
            {
                get
                {
                    // Formatted to the minute, for example 2024-03-05 14:07. CreateSalesOrder
                    // builds its own timestamp in the same format.
                    return DateTime.Now.ToString("yyyy-MM-dd HH:mm");
                }
            }

            public string BaseType
            {
                get { return "A"; }
            }
            public string BaseEntry
            {
                get;
                set;
            }

            public string BaseSerialNum
            {
                get;
                set;
            }

            public string Cashier
            {
                get;
                set;
            }
        }

        /// <summary>
        /// Charges for one customer. Lines must be made with New, which copies the list's cashier,
        /// base entry and base serial number onto each line.
        /// </summary>
        protected class Charges : List<Charge>
        {
            private string _Cashier;
            private string _CardCode, _BaseEntry, _BaseSerialNum;
            public string CardCode
            {
                get
                {
                    return _CardCode;
                }
                // Setting CardCode looks up the customer's U_Sale in OCRD and caches it as the
                // cashier. A null value is queried as an empty code, and the backing field still
                // stores null.
                set
                {
                    SAPbobsCOM.Recordset recordset = SAPBoAddon.B1Addon.b.SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
                    recordset.DoQuery("SELECT U_Sale FROM OCRD Where CardCode = '" + (value ?? string.Empty).Replace("'", "''") + "'");
                    // The cashier is set only here, so CardCode must be assigned before New is
                    // called, or lines get a null Cashier.
                    _Cashier = recordset.Fields.Item("U_Sale").Value;
                    _CardCode = value;
                }
            }

            public string CardName
            {
                get;
                set;
            }

            public string BaseEntry
            {
                get { return _BaseEntry; }
                set { _BaseEntry = value; }
            }

            public string BaseSerialNum
            {
                get { return _BaseSerialNum; }
                set { _BaseSerialNum = value; }
            }


            public Charge New()
            {
                Charge line = new Charge();
                // The values are copied when the line is created; later changes to the list's
                // BaseEntry, BaseSerialNum or CardCode do not reach lines that already exist.
                line.Cashier = _Cashier;
                line.BaseEntry = this.BaseEntry;
                line.BaseSerialNum = this.BaseSerialNum;
                this.Add(line);
                return line;
            }
        }
        #endregion
    }
}
