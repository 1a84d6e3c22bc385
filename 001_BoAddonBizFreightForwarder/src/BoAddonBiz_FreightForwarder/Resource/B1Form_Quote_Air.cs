/*
 * Reads named strings from the B1Form_Quote_Air resource set, one static property per key. The
 * keys cover matrix keys and names, matrix column names, row and mode settings, per-document
 * column options and display parameters, and a row-creation error text. Every property calls
 * ResourceManager.GetString with a key spelled exactly like its own name and passes the shared
 * culture. Renaming a resource entry therefore means changing the key string in its property as
 * well. The ResourceManager is created once, on first access, and all properties reuse it.
 */
using System.Text;
using SAPbouiCOM;
using SAPbobsCOM;
using SAPBoAddon;
using SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder.Resource
{
    /// <summary>
    /// 窗体2资源文件
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    internal class B1Form_Quote_Air
    {
        private static global::System.Resources.ResourceManager resourceMan;

        private static global::System.Globalization.CultureInfo resourceCulture;

        internal B1Form_Quote_Air()
        {
        }

        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                // Created lazily on first access and cached in the static field, so later calls
                // return the same instance.
                if (object.ReferenceEquals(resourceMan, null))
                {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("BoAddonBiz_FreightForwarder.Resource.B1Form_Quote_Air", typeof(B1Form_Quote_Air).Assembly);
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
                // Null unless set, and a null culture makes GetString use the current UI culture;
                // setting it changes every later lookup made by the properties below.
                return resourceCulture;
            }
            set
            {
                resourceCulture = value;
            }
        }

		/// <summary>
		/// 自动增加行
		/// </summary>
		internal static string AUTO_NEWROW
        {
            get
            {
                // Looks up the AUTO_NEWROW entry, and GetString returns null if the resource set
                // has no such key.
                return ResourceManager.GetString("AUTO_NEWROW", resourceCulture);
            }
        }
		/// <summary>
		/// 窗体字段方式更新
		/// </summary>
		internal static string ENABLE_MODES
        {
            get
            {
                // The key is the same text as the property name, so a typo in either one silently
                // yields null instead of an error.
                return ResourceManager.GetString("ENABLE_MODES", resourceCulture);
            }
        }
		/// <summary>
		/// 有效字段表
		/// </summary>
		internal static string VALID_FORM_FIELDS
        {
            get
            {
                return ResourceManager.GetString("VALID_FORM_FIELDS", resourceCulture);
            }
        }
		
		
		/// <summary>
		/// 矩阵设置
		/// </summary>
		internal static string MTXS
        {
            get
            {
                // MTXS comes back as one string, and any splitting or parsing of it is left to the
                // caller.
                return ResourceManager.GetString("MTXS", resourceCulture);
            }
        }
		/// <summary>
		/// 矩阵1 标识符
		/// </summary>
		internal static string MTX_1_KEY
        {
            get
            {
                // MTX_1_KEY through MTX_6_KEY follow one pattern, each reading the entry whose key
                // matches its own name.
                return ResourceManager.GetString("MTX_1_KEY", resourceCulture);
            }
        }
		/// <summary>
		/// 矩阵2 标识符
		/// </summary>
		internal static string MTX_2_KEY
        {
            get
            {
                return ResourceManager.GetString("MTX_2_KEY", resourceCulture);
            }
        }
		/// <summary>
		/// 矩阵3 标识符
		/// </summary>
		internal static string MTX_3_KEY
        {
            get
            {
                return ResourceManager.GetString("MTX_3_KEY", resourceCulture);
            }
        }
		/// <summary>
		/// 矩阵4 标识符
		/// </summary>
		internal static string MTX_4_KEY
        {
            get
            {
                return ResourceManager.GetString("MTX_4_KEY", resourceCulture);
            }
        }
		/// <summary>
		/// 矩阵5 标识符
		/// </summary>
		internal static string MTX_5_KEY
        {
            get
            {
                return ResourceManager.GetString("MTX_5_KEY", resourceCulture);
            }
        }
		/// <summary>
		/// 矩阵6 标识符
		/// </summary>
		internal static string MTX_6_KEY
        {
            get
            {
                return ResourceManager.GetString("MTX_6_KEY", resourceCulture);
            }
        }
		/// <summary>
		/// 矩阵名称 用于矩阵方法识别，统一为 MTX_N开头
		/// </summary>
		internal static string MTX_NAMES
        {
            get
            {
                return ResourceManager.GetString("MTX_NAMES", resourceCulture);
            }
        }
		    
	
		
		
		
		
		/// <summary>
		/// 创建矩阵行时无法找到父行数据，请检查矩阵父行是否定义。
		/// </summary>
		internal static string MatrixAddRowError
        {
            get
            {
                // Returns the message text for the chosen culture, so a culture-specific resource
                // file can supply its own wording.
                return ResourceManager.GetString("MatrixAddRowError", resourceCulture);
            }
        }
		
		/// <summary>
		/// 矩阵行编号
		/// </summary>
		internal static string COL_LINEID
        {
            get
            {
                // COL_LINEID, COL_VISORDER and COL_FATHERLINEID supply column names kept in the
                // resource set rather than written into the code.
                return ResourceManager.GetString("COL_LINEID", resourceCulture);
            }
        }
		/// <summary>
		/// 矩阵Visorder列
		/// </summary>
		internal static string COL_VISORDER
        {
            get
            {
                return ResourceManager.GetString("COL_VISORDER", resourceCulture);
            }
        }
		/// <summary>
		/// 父行列
		/// </summary>
		internal static string COL_FATHERLINEID
        {
            get
            {
                return ResourceManager.GetString("COL_FATHERLINEID", resourceCulture);
            }
        }
		/// <summary>
		/// 报价单矩阵子行服务类型列选项
		/// </summary>
		internal static string Quote_ShowColumns
        {
            get
            {
                // Quote_ShowColumns, SalesOrder_ShowColumns and Delegate_ShowColumns are separate
                // entries, so each document type's options can be changed on its own.
                return ResourceManager.GetString("Quote_ShowColumns", resourceCulture);
            }
        }
		/// <summary>
		/// 销售订单矩阵子行服务类型列选项
		/// </summary>
		internal static string SalesOrder_ShowColumns
        {
            get
            {
                return ResourceManager.GetString("SalesOrder_ShowColumns", resourceCulture);
            }
        }
		/// <summary>
		/// 委托单矩阵子行服务类型列选项
		/// </summary>
		internal static string Delegate_ShowColumns
        {
            get
            {
                return ResourceManager.GetString("Delegate_ShowColumns", resourceCulture);
            }
        }
		/// <summary>
		/// 报价单矩阵显示行 参数设置
		/// </summary>
		internal static string Quote_DisplayMatrixItems
        {
            get
            {
                // The three DisplayMatrixItems entries likewise hold one parameter string per
                // document type, each returned unchanged from the resource set.
                return ResourceManager.GetString("Quote_DisplayMatrixItems", resourceCulture);
            }
        }
		/// <summary>
		/// 销售订单矩阵显示行 参数设置
		/// </summary>
		internal static string SalesOrder_DisplayMatrixItems
        {
            get
            {
                return ResourceManager.GetString("SalesOrder_DisplayMatrixItems", resourceCulture);
            }
        }
		/// <summary>
		/// 委托单矩阵显示行 参数设置
		/// </summary>
		internal static string Delegate_DisplayMatrixItems
        {
            get
            {
                // Like the other accessors, this reads through ResourceManager with
                // resourceCulture and returns null when the key is absent.
                return ResourceManager.GetString("Delegate_DisplayMatrixItems", resourceCulture);
            }
        }
    }
}
