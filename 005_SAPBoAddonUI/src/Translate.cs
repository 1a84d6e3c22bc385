/*
 * Declares three attributes that can only be placed on properties, each holding one string that is
 * set by its constructor and exposed read-write through Element. The classes differ only in name,
 * and nothing here reads them, so their meaning depends on the code that inspects properties for
 * them.
 */
using System;

namespace SAPBoAddonUI
{
    /// <summary>
    /// AllowMultiple keeps its default of false, so a property can carry at most one of each of
    /// these attributes.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property)]
    public class TranslateAttribute : Attribute
    {
        private string _element;
        public TranslateAttribute(string element)
        {
            this._element = element;
        }
        public string Element
        {
            get { return _element; }
            set { _element = value; }
        }
    }

    [AttributeUsage(AttributeTargets.Property)]
    public class KeyAttribute : Attribute
    {
        private string _element;
        public KeyAttribute(string element)
        {
            this._element = element;
        }
        public string Element
        {
            get { return _element; }
            set { _element = value; }
        }
    }

    [AttributeUsage(AttributeTargets.Property)]
    public class SubNodeAttribute : Attribute
    {
        private string _element;
        public SubNodeAttribute(string element)
        {
            this._element = element;
        }
        public string Element
        {
            get { return _element; }
            set { _element = value; }
        }
    }
}
