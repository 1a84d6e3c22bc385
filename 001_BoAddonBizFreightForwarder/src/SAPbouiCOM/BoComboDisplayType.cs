/*
 * A combo box displays its value (0), its description (1) or both (2).
 */
namespace SAPbouiCOM {
    using System;
    using System.Runtime.InteropServices;
    
    
    [Guid("56443269-AEE0-47A1-A9CC-2190FB2D7AB6")]
    [TypeIdentifier("6048236a-956d-498d-a6f1-9c81c13ab6e8", "SAPbouiCOM.BoComboDisplayType")]
    public enum BoComboDisplayType {
        
        cdt_Value = 0,
        
        cdt_Description = 1,
        
        cdt_both = 2,
    }
}
