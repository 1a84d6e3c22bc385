namespace BoAddonBiz_FreightForwarder.Cost.Bo
{
    /// <summary>
    /// Values run from 0 to 3 in declared order, so a default instance reads as SalesOrder.
    /// </summary>
    public enum OrderType
    {
        //销售订单
      SalesOrder,
        //采购订单
      Purchase,
        //A/R发票
      ARInvoice,
        //A/P发票
      APInvoice
    }
}
