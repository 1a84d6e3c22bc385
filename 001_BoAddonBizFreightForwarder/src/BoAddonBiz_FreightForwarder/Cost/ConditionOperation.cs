/*
 * Seven comparison operators numbered 0 to 6, and connectors where cr_AND is 1;
 * SAPbouiCOM.BoConditionRelationship uses 98 for AND, so convert by name.
 */
namespace BoAddonBiz_FreightForwarder.Cost
{
    /// <summary>
    /// 条件运算符
    /// </summary>
    public enum ConditionOperation
    {
        co_EQUAL,
        co_LIKE,
        co_GRATER_THAN,
        co_LESS_THAN,
        co_GRATER_EQUAL,
        co_LESS_EQUAL,
        co_Not_EQUAL
    }
    /// <summary>
    /// 条件连接符
    /// </summary>
    public enum ConditionRelationship
    {
        cr_NONE,
        cr_AND,
        cr_OR
    }
}
