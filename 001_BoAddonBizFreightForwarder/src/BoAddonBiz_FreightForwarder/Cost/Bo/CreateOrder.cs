/*
 * Writes a batch of cost lines into sales or purchase orders inside one company transaction.
 * HanldeOrder walks OrderLines and fetches an order object whose type follows each line's
 * OrderType. It then sends the line by its Status to add, delete or Fix, and each of these writes
 * fields through SetOrderLine or removes a row. SBOCompany, ors and OrderLines must be set before
 * the call. Any failure rolls back every change in the batch and rethrows the exception.
 */
using System;
using SAPbobsCOM;
using System.Runtime.InteropServices;

namespace BoAddonBiz_FreightForwarder.Cost.Bo
{
    class CreateOrder
    {
        public Company SBOCompany { get; set; }

        public SAPbobsCOM.Recordset ors { get; set; }

        /// <summary>
        /// Holds the order for the line being processed; each handler releases this COM object, so
        /// HanldeOrder fetches a new one for every line.
        /// </summary>
        private Documents Order;

        public OrderLines OrderLines { get; set; }
        
        /// <summary>
        /// Returns true only after a commit and throws on any failure. A transaction the caller
        /// already opened is joined, and it is committed or rolled back here too.
        /// </summary>
        public bool HanldeOrder()
        {
            try
            {
                if (!SBOCompany.InTransaction)
                {
                    SBOCompany.StartTransaction();
                }

                foreach (OrderLine line in OrderLines)
                {
                    // A line must have a business type, a positive BoEntry and a serial number, or
                    // the whole batch is rolled back; the message names only the business type.
                    if (string.IsNullOrEmpty(line.BoType) || line.BoEntry <= 0 || string.IsNullOrEmpty(line.BoSerialNum))
                    {
                        throw new Exception("业务类型不能为空，请检查录入的费用。");
                    }
                    Order = SBOCompany.GetBusinessObject((line.OrderType == OrderType.SalesOrder) ? BoObjectTypes.oOrders : BoObjectTypes.oPurchaseOrders);

                    switch (line.Status)
                    {                      
                        case Status_Line.Add:
                             add(line);                            
                            break;

                        case Status_Line.del:
                             delete(line);
                            this.OrderLines.Delete(line);
                            this.OrderLines.UpdateVisOrder();
                            break;

                        case Status_Line.Fixed:
                            Fix(line);
                            break;
                        default:
                            break;
                    }
                }
                if (SBOCompany.InTransaction)
                {
                    SBOCompany.EndTransaction(BoWfTransOpt.wf_Commit);
                }

                return true;
            }
            catch (Exception e)
            {
                // Rolls back every order added, updated or cancelled earlier in the loop before
                // rethrowing.
                if (SBOCompany.InTransaction)
                {
                    SBOCompany.EndTransaction(BoWfTransOpt.wf_RollBack);
                }
                throw e;
            }
        }

        /// <summary>
        /// Looks for an open, uncancelled order of the same kind for the same customer that already
        /// has a row for this business record. If one exists the line is appended to it; otherwise
        /// a new order is created.
        /// </summary>
        private void add(OrderLine line)
        {
            string SqlOrder = string.Empty;
            if ((line.OrderType == OrderType.SalesOrder))
            {
                SqlOrder = @"
                        SELECT T0.DocEntry
                        FROM ORDR T0
	                        INNER JOIN RDR1 T1 ON T0.DocEntry = T1.DocEntry
                        Where T0.DocStatus = 'O' And T0.CANCELED = 'N' And T0.CardCode = '{0}' And T1.U_BoType = '{1}' And T1.U_BoEntry = '{2}'	
                        Group by T0.DocEntry
                       ";
            }
            else
            {
                SqlOrder = @"
                        SELECT T0.DocEntry
                        FROM OPOR T0
	                        INNER JOIN POR1 T1 ON T0.DocEntry = T1.DocEntry
                        Where T0.DocStatus = 'O' And T0.CANCELED = 'N' And T0.CardCode = '{0}' And T1.U_BoType = '{1}' And T1.U_BoEntry = '{2}'	
                        Group by T0.DocEntry
                       ";
            }
            // Quotes in the values are doubled, so a card code of O'K becomes 'O''K'; BoEntry is
            // an integer and is inserted unchanged.
            ors.DoQuery(string.Format(SqlOrder, (line.CardCode ?? string.Empty).Replace("'", "''"), (line.BoType ?? string.Empty).Replace("'", "''"), line.BoEntry));

            if (ors.RecordCount > 0)
            {
                // When several orders match, the line goes to the first DocEntry returned.
                if (Order.GetByKey(ors.Fields.Item("DocEntry").Value))
                {
                    Order.ShipToCode = string.Empty;
                    Order.Lines.Add();
                    // Lines.Add appends a row, so the count gives its 1-based position: an order
                    // with 3 rows reaches 4, and SetOrderLine then selects index 3.
                    line.VisOrder = Order.Lines.Count;
                    SetOrderLine(line);
                    
                    int result = Order.Update();
                    if (result != 0)
                    {
                        if (Marshal.IsComObject(Order)) Marshal.FinalReleaseComObject(Order);
                        throw new Exception(SBOCompany.GetLastErrorDescription());
                    }
                }
            }
            else
            {
                // set head, then add new order.
                Order.CardCode = line.CardCode;
                Order.DocDate = DateTime.Now;
                Order.DocDueDate = DateTime.Now;
                // A new order always has today's posting and due dates and RMB as its document
                // currency.
                Order.DocCurrency = "RMB";
                Order.ShipToCode = "";

                SetOrderLine(line);

                int result = Order.Add();
                if (result != 0)
                {
                    if (Marshal.IsComObject(Order)) Marshal.FinalReleaseComObject(Order);

                    string err = string.Empty;
                    // Error -5002 gets a prefix naming the partner as missing among customers or
                    // suppliers, which the DI API code and description then follow.
                    if (SBOCompany.GetLastErrorCode() == -5002)
                    {
                        if ((line.OrderType == OrderType.SalesOrder))
                        {
                            err = "“" + line.CardName + "” 在业务伙伴 客户 中没有添加，请添加业务伙伴后再执行此操作。\r\n";
                        }
                        if (line.OrderType == OrderType.Purchase)
                        {
                            err = "“" + line.CardName + "” 在业务伙伴 供应商 中没有添加，请添加业务伙伴后再执行此操作。\r\n";
                        }

                    }
                    throw new Exception(err + SBOCompany.GetLastErrorCode().ToString() + " -- " + SBOCompany.GetLastErrorDescription());
                }
            }
            if (Marshal.IsComObject(Order)) Marshal.FinalReleaseComObject(Order);
        }

        /// <summary>
        /// Finds the row through line.DocEntry and the 1-based line.VisOrder. If the order is not
        /// found, nothing is changed.
        /// </summary>
        private void delete(OrderLine line)
        {
            if (Order.GetByKey(line.DocEntry))
            {
                Order.Lines.SetCurrentLine(line.VisOrder - 1);
                Order.Lines.Delete();
                // After the delete, the first row having no item code means no rows are left, so
                // the order is cancelled instead of updated.
                Order.Lines.SetCurrentLine(0);
                if (string.IsNullOrEmpty(Order.Lines.ItemCode))
                {
                    int resultord = Order.Cancel();
                    if (resultord != 0)
                    {
                        throw new Exception(SBOCompany.GetLastErrorDescription());
                    }
                }
                else
                {
                    int result = Order.Update();
                    if (result != 0)
                    {
                        throw new Exception(SBOCompany.GetLastErrorDescription());
                    }
                }
            }
            if (Marshal.IsComObject(Order)) Marshal.FinalReleaseComObject(Order);            
        }

        /// <summary>
        /// Rewrites the fields of the stored row of an existing order; if the order is not found,
        /// nothing is written.
        /// </summary>
        private void Fix(OrderLine line)
        {
            if (Order.GetByKey(line.DocEntry))
            {
                SetOrderLine(line);
                int result = Order.Update();
                if (result != 0)
                {
                    throw new Exception(SBOCompany.GetLastErrorDescription());
                }
                if (Marshal.IsComObject(Order)) Marshal.FinalReleaseComObject(Order);
            }            
        }

        /// <summary>
        /// Writes one line's values into row VisOrder - 1, clears discount, tax code and VAT group,
        /// and stamps the entry time.
        /// </summary>
        private void SetOrderLine(OrderLine line)
        {
            Order.Lines.SetCurrentLine(line.VisOrder - 1);
            Order.Lines.ItemCode = line.ItemCode;
            Order.Lines.Quantity = line.Quantity;
            Order.Lines.BarCode = line.CodeBars;
            Order.Lines.UnitPrice = line.Price;
            Order.Lines.DiscountPercent = 0;
            Order.Lines.Currency = line.Currency;
            // The rate is parsed with the current culture, and text that is not a number throws,
            // which rolls back the batch.
            Order.Lines.Rate = double.Parse(line.Rate);
            Order.Lines.ShipDate = line.PaPayDate;
            Order.Lines.FreeText = line.FreeTxt;
            Order.Lines.TaxCode = "";
            Order.Lines.VatGroup = "";
            Order.Lines.ShipToCode = string.Empty;
            Order.Lines.UserFields.Fields.Item("U_Enterman").Value = line.Enterman;
            // The entry time is reset on every write, so a Fix also replaces the time the row was
            // first entered.
            Order.Lines.UserFields.Fields.Item("U_EnterDate").Value = DateTime.Now.ToString("yyyy-MM-dd HH:mm");
            Order.Lines.UserFields.Fields.Item("U_IsCheck").Value = line.IsCheck;
            Order.Lines.UserFields.Fields.Item("U_CheckDate").Value = line.CheckDate;            
            Order.Lines.UserFields.Fields.Item("U_Checker").Value = line.Checker;
            Order.Lines.UserFields.Fields.Item("U_BillNumber").Value = line.BillNumber;
            Order.Lines.UserFields.Fields.Item("U_UnitMeasure").Value = line.UnitMeasure;
            Order.Lines.UserFields.Fields.Item("U_IsShowTax").Value = line.IsShowTax;
            Order.Lines.UserFields.Fields.Item("U_BoType").Value = line.BoType;
            Order.Lines.UserFields.Fields.Item("U_BoEntry").Value = line.BoEntry;
            Order.Lines.UserFields.Fields.Item("U_BoSerialNum").Value = line.BoSerialNum;
            Order.Lines.UserFields.Fields.Item("U_Cashier").Value = line.Cashier;
        }
    }
}
