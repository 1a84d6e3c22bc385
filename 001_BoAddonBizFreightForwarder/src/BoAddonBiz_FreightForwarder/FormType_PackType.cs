/*
 * Three form types numbered 0 to 2, and Issue (0) versus Receipt (1).
 */
namespace BoAddonBiz_FreightForwarder
{
   internal enum FormType_PackType
    {
        OCTC_UID = 0,
        OATC_UID = 1,
        OARP_UID = 2
    }
    /// <summary>
    /// 出库/入库
    /// </summary>
    enum IssueOrReceipt
    { 
        Issue,
        Receipt
    }
}
