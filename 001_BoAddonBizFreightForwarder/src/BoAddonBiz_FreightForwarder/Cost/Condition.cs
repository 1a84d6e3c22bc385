/*
 * Holds one search condition as plain get/set state: a field alias, a value, an operation, its
 * relationship to other conditions, two bracket flags and the IsEqualOtherAilas flag. No member
 * evaluates or combines anything, so any meaning comes from the code that reads these values.
 */
using System;

namespace BoAddonBiz_FreightForwarder.Cost
{
    /// <summary>
    /// 查找数据的条件与关系
    /// </summary>
    public class Condition
    {
        string m_Alias; //选项名
        string m_CondVal; //选项值
        ConditionOperation m_Operation; //运算关系
        ConditionRelationship m_Relationship; //条件与条件的关系 
        bool m_BracketOpenNum;
        bool m_BracketCloseNum;
        bool m_IsEqualOtherAilas;

        /// <summary>
        /// Leaves every field at its default: null strings, false flags and the zero value of both
        /// enums.
        /// </summary>
        public Condition()
        { }

        /// <summary>
        /// 构造函数
        /// </summary>
        /// <param name="Alias">选项名</param>
        /// <param name="Value">选项值</param>
        /// <param name="operation">运算关系</param>
        /// <param name="Relationship">条件与条件的关系</param>
        /// <param name="IsEqualAlias">选项名不等于其它选项名</param>
        public Condition(string Alias, string Value, ConditionOperation operation, ConditionRelationship Relationship, Boolean IsEqualAlias = false)
        {
            // The bracket flags are not parameters, so a condition built here starts with both
            // false until they are set through their properties.
            m_Alias = Alias;
            m_CondVal = Value;
            m_Operation = operation;
            m_Relationship = Relationship;
            m_IsEqualOtherAilas = IsEqualAlias;
        }

        public string Alias
        {
            get { return m_Alias; }
            set { m_Alias = value; }
        }

        public string CondVal
        {
            get { return m_CondVal; }
            set { m_CondVal = value; }
        }

        public ConditionOperation Operation
        {
            get { return m_Operation; }
            set { m_Operation = value; }
        }

        public ConditionRelationship Relationship
        {
            get { return m_Relationship; }
            set { m_Relationship = value; }
        }

        /// <summary>
        /// Despite the Num suffix, BracketOpenNum and BracketCloseNum are bools, so each records
        /// only true or false, not a count.
        /// </summary>
        public bool BracketOpenNum
        {
            get { return m_BracketOpenNum; }
            set { m_BracketOpenNum = value; }
        }

        public bool BracketCloseNum
        {
            get { return m_BracketCloseNum; }
            set { m_BracketCloseNum = value; }
        }
        /// <summary>
        /// 两个选项名是否相等
        /// </summary>
        public bool IsEqualOtherAilas
        {
            get { return m_IsEqualOtherAilas; }
            set { m_IsEqualOtherAilas = value; }
        }
    }
}
