using SAPbouiCOM;
using SAPbouiCOM;
using BoAddonBiz_FreightForwarder.BusinessBase;
using SAPbouiCOM;
namespace BoAddonBiz_FreightForwarder.Sea
{
    public partial class B1Form_CustomsClearance_Sea
    {
        #region UI生成
        #endregion
    }
}
