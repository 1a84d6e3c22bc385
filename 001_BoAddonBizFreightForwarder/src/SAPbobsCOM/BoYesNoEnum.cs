/*
 * A yes/no flag with tNO as 0, so an unset value of this type reads as tNO.
 */
namespace SAPbobsCOM {
    using System;
    using System.Runtime.InteropServices;
    
    
    [Guid("2BB4DFED-2B33-5CE2-F4A8-A4335A82E224")]
    [TypeIdentifier("fc8030be-f5d2-4b8e-8f92-44228fe30088", "SAPbobsCOM.BoYesNoEnum")]
    public enum BoYesNoEnum {
        
        tNO = 0,
        
        tYES = 1,
    }
}
