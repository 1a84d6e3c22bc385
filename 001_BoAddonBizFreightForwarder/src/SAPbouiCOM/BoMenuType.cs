/*
 * Menu entry kinds are numbered 1 to 3. Zero has no member, so default(BoMenuType) is unnamed.
 */
namespace SAPbouiCOM {
    using System;
    using System.Runtime.InteropServices;
    
    
    [Guid("E20543FA-A27E-48FE-9B7E-6B170ABD447D")]
    [TypeIdentifier("6048236a-956d-498d-a6f1-9c81c13ab6e8", "SAPbouiCOM.BoMenuType")]
    public enum BoMenuType {
        
        mt_STRING = 1,
        
        mt_POPUP = 2,
        
        mt_SEPERATOR = 3,
    }
}
