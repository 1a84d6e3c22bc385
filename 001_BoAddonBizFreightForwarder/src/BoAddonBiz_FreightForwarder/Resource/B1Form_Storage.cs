/*
 * Reads three named strings, MTX_KEY, AUTO_NEWROW and ENABLE_MODES, from the B1Form_Storage
 * resource set. It uses a shared ResourceManager built on first use and applies an optional
 * culture override to every lookup.
 */
using System;
using System.Text;

namespace BoAddonBiz_FreightForwarder.Resource
{
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    internal class B1Form_Storage
	{
        private static global::System.Resources.ResourceManager resourceMan;

        private static global::System.Globalization.CultureInfo resourceCulture;

        internal B1Form_Storage()
        {
        }

        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if (object.ReferenceEquals(resourceMan, null))
                {
                    // The base name must match the embedded resource's full name, namespace
                    // included, for lookups to succeed.
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("BoAddonBiz_FreightForwarder.Resource.B1Form_Storage", typeof(B1Form_Storage).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }

        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture
        {
            get
            {
                // Left null unless assigned, and a null culture makes GetString use the current UI
                // culture.
                return resourceCulture;
            }
            set
            {
                resourceCulture = value;
            }
        }

        /// <summary>
		/// 排他設置表格行分隔
		/// </summary>
		internal static String MTX_KEY
        {
            get
            {
                // Each key is the property's own name, and GetString returns null if the entry is
                // missing.
                return ResourceManager.GetString("MTX_KEY", resourceCulture);
            }
        }
		/// <summary>
		/// 自动增加行
		/// </summary>
		internal static string AUTO_NEWROW
        {
            get
            {
                return ResourceManager.GetString("AUTO_NEWROW", resourceCulture);
            }
        }

		/// <summary>
		/// 有效字段表
		/// </summary>
		internal static string ENABLE_MODES
        {
            get
            {
                // Reads the ENABLE_MODES entry with the same culture as the other two accessors.
                return ResourceManager.GetString("ENABLE_MODES", resourceCulture);
            }
        }
	}
}
