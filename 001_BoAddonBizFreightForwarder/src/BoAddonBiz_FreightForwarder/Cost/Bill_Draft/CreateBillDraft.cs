/*
 * Writes a BillDraft as a Business One draft through the DI API and reports the outcome as a
 * BOResult rather than throwing for business failures. A new draft takes its object type from the
 * order type, plus the business partner. An existing draft is loaded by DraftKey and emptied of
 * its lines first. Each draft line is linked to a base document line through BaseType, BaseEntry
 * and BaseLine, with an optional line currency and rate.
 */
using System;
using System.Runtime.InteropServices;
using SAPbobsCOM;

namespace BoAddonBiz_FreightForwarder.Cost.Bill_Draft
{
    /// <summary>
    /// 操作结果：成功与否及提示
    /// </summary>
    class BOResult
    {
        public bool Value { get; set; }
        public string Message { get; set; }
    }

    /// <summary>
    /// 把开票单写成A/R或A/P发票草稿：新建，或修改（DraftKey）时以勾选的行替换草稿的行
    /// </summary>
    class CreateBillDraft
    {
        public BillDraft Draft { get; set; }

        public Company SBOCompany { get; set; }

        public BOResult HandleDraft()
        {
            // A missing draft, or one without lines, returns a failure before any DI API object is
            // created.
            if (Draft == null || Draft.Lines.Count == 0)
                return new BOResult { Value = false, Message = "请选择要开票的费用或单据." };
            Documents doc = SBOCompany.GetBusinessObject(BoObjectTypes.oDrafts);
            try
            {
                if (Draft.IsModify)
                {
                    if (!doc.GetByKey(Draft.DraftKey))
                        return new BOResult { Value = false, Message = "草稿 " + Draft.DraftKey + " 不存在." };
                    // Lines are deleted from the last index down, so removing one does not shift
                    // the indexes still to be visited.
                    for (int i = doc.Lines.Count - 1; i >= 0; i--)
                    {
                        doc.Lines.SetCurrentLine(i);
                        doc.Lines.Delete();
                    }
                }
                else
                {
                    doc.DocObjectCode = Draft.OrderType == Bo.OrderType.ARInvoice ? BoObjectTypes.oInvoices : BoObjectTypes.oPurchaseInvoices;
                    doc.CardCode = Draft.CardCode;
                }
                doc.DocDate = Draft.DocDate;
                if (!string.IsNullOrEmpty(Draft.Currency)) doc.DocCurrency = Draft.Currency;
                if (Draft.Rate > 0) doc.DocRate = Draft.Rate;
                // The Lines object already holds one line, so Add is called only from the second
                // line on. For example, three draft lines give two Add calls.
                for (int i = 0; i < Draft.Lines.Count; i++)
                {
                    if (i > 0) doc.Lines.Add();
                    BillDraftLine line = Draft.Lines[i];
                    doc.Lines.BaseType = line.BaseType;
                    doc.Lines.BaseEntry = line.BaseEntry;
                    doc.Lines.BaseLine = line.BaseLine;
                    if (!string.IsNullOrEmpty(line.Currency)) doc.Lines.Currency = line.Currency;
                    if (line.Rate > 0) doc.Lines.Rate = line.Rate;
                }
                // Update and Add return 0 on success. Any other value is reported with the
                // company's last error code and description.
                int result = Draft.IsModify ? doc.Update() : doc.Add();
                if (result != 0)
                    return new BOResult { Value = false, Message = SBOCompany.GetLastErrorCode() + " -- " + SBOCompany.GetLastErrorDescription() };
                // For a new draft the key comes from GetNewObjectKey, read straight after Add.
                return new BOResult { Value = true, Message = "账单草稿已保存，单号：" + (Draft.IsModify ? Draft.DraftKey.ToString() : SBOCompany.GetNewObjectKey()) };
            }
            finally
            {
                // The finally block releases the COM object on every path, including the early
                // return when the key is not found.
                if (Marshal.IsComObject(doc)) Marshal.FinalReleaseComObject(doc);
            }
        }
    }
}
