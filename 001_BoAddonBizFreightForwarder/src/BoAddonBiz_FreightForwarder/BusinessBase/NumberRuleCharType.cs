namespace BoAddonBiz_FreightForwarder.BusinessBase
{
    /// <summary>
    /// 数据规则类型 固定类型、活动类型（日期、整数）、顺序（流水号）
    /// </summary>
    enum NumberRuleCharType
    {
        /// <summary>
        /// Numbering starts at 1, so a default zero value of this type matches no member.
        /// </summary>
        Fixed = 1,
        Alterable = 2,
        Serial = 3
    }
    /// <summary>
    /// 活动类型
    /// </summary>
    enum NumberRuleAlterable
    {
       /// <summary>
       /// Datetime takes the value 2, following the explicit Int = 1.
       /// </summary>
       Int =1,
       Datetime
    }
    /// <summary>
    /// The members are 0 and 1 in declared order, so an uninitialised field reads as ss_Invalid.
    /// </summary>
    enum SerialNum_State
    {
       ss_Invalid,
       ss_ReUse
    }
    /// <summary>
    /// Year is 0, Month is 1 and Day is 2, so reordering the members changes any stored value.
    /// </summary>
    enum NumberRuleResetReference
    { 
        Year,
        Month,
        Day
    }
}
