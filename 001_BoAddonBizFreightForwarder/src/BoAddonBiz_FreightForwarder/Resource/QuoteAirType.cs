namespace BoAddonBiz_FreightForwarder.Resource
{
}
