/*
 * Holds two states numbered by declaration order: ss_Invalid is 0 and ss_ReUse is 1.
 */
namespace BoAddonBiz_FreightForwarder.BusinessBase
{
    enum SerialNum_State
    {
       ss_Invalid,
       ss_ReUse
    }
}
