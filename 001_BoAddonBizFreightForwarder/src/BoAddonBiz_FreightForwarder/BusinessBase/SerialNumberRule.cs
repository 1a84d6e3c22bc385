/*
 * Plain data holder for one serial number rule. Every property only stores and returns its backing
 * field, with no checks, so any int, enum value or null string is accepted. Reset is internal
 * while the rest are public, so only code in the same assembly can read or set it.
 */
using SAPBoAddon;
using SAPbobsCOM;
using SAPbouiCOM;

namespace BoAddonBiz_FreightForwarder.BusinessBase
{
    /// <summary>
    /// 单号规则属性
    /// </summary>
    class SerialNumberRule
    {
        /// <summary>
        /// Until they are set, the int fields are 0, the enum fields hold their zero value, and
        /// Chars and AutoKey are null.
        /// </summary>
        private int _StartsWith;
        private int _EndsWith;
        private NumberRuleCharType _CharType;
        private NumberRuleAlterable _AlterType;
        private NumberRuleResetReference _Reset;
        private string _Chars;
        private string _AutoKey;
        /// <summary>
        /// 前缀
        /// </summary>
        public int StartsWith
        {
            get { return _StartsWith; }
            set { _StartsWith = value; }
        }

        /// <summary>
        /// 后缀
        /// </summary>
        public int EndsWith
        {
            get { return _EndsWith; }
            set { _EndsWith = value; }
        }

        /// <summary>
        /// 字符类型
        /// </summary>
        public NumberRuleCharType CharType
        {
            get { return _CharType; }
            set { _CharType = value; }
        }

        /// <summary>
        /// 可变类型
        /// </summary>
        public NumberRuleAlterable AlterType
        {
            get { return _AlterType; }
            set { _AlterType = value; }
        }

        /// <summary>
        /// 重置参考
        /// </summary>
        internal NumberRuleResetReference Reset
        {
            get { return _Reset; }
            set { _Reset = value; }
        }

        /// <summary>
        /// 字符
        /// </summary>
        public string Chars
        {
            get { return _Chars; }
            set { _Chars = value; }
        }
        /// <summary>
        /// 自增编号
        /// </summary>
        public string AutoKey
        {
            // AutoKey is kept as a string, not a number, so any conversion is left to the caller.
            get { return _AutoKey; }
            set { _AutoKey = value; }
        }
    }
}
