/*
 * Attribute that marks a form class with a form type and with whether the form is to be created
 * new.
 */
using System;

namespace BoAddonBiz_FreightForwarder.BusinessBase
{
    public class ControlB1FormAttribute : Attribute
    {
        private bool _IsNew=false;
        private string _FormType;
        /// <summary>
        /// 标识是否要新建
        /// </summary>
        public bool IsNew
        {
            get { return _IsNew; }
            set
            {
                // The check reads the current value, not the one being set. It throws only when
                // IsNew is already true and FormType is empty, so the first assignment of true
                // never throws.
                if (_IsNew && string.IsNullOrEmpty(FormType))
                {
                    throw new TypeAccessException("没有设置窗体类型");
                }
                _IsNew = value;
            }
        }
        /// <summary>
        /// 窗体类型
        /// </summary>
        public string FormType
        {
            get { return _FormType; }
            set { _FormType = value; }
        }
    }
}
