namespace BoAddonBiz_FreightForwarder
{
    /// <summary>
    /// One dictionary entry as B1ResourceManager serialises it.
    /// </summary>
    public class KeyValue
    {
        public string Key { get; set; }
        public string Value { get; set; }
    }
}
