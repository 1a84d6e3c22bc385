/*
 * Holds one partner address record in public fields and formats them as one space-separated line.
 */
namespace BoAddonBiz_FreightForwarder.SystemForm
{
    class AddressInfo
    {       
        public string CardCode;
        public string CardCodeLineNum;       
        public string AdresType;
        public string Address;
        public override string ToString()
        {
            // Null fields concatenate as empty text, so this never throws.
            return CardCode+"  "+CardCodeLineNum+"   "+AdresType+"   "+Address;
        }
    }
}
