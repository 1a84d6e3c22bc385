/*
 * Line states are numbered by declaration order, from Add as 0 to Nochange as 4.
 */
namespace BoAddonBiz_FreightForwarder.Cost.Bo
{
    public enum Status_Line
    {
        Add,
        Fixed,
        Cancel,
        del,
        /// <summary>
        /// 自定义不变
        /// </summary>
        Nochange
    }
}
