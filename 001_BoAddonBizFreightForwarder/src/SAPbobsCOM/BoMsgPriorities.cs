/*
 * Message priorities Low, Normal and High take 0, 1 and 2, and these numbers must match the
 * library's own enum.
 */
namespace SAPbobsCOM {
    using System;
    using System.Runtime.InteropServices;
    
    
    [Guid("6B6C132F-DD7F-433D-B44D-D40B95712A5B")]
    [TypeIdentifier("fc8030be-f5d2-4b8e-8f92-44228fe30088", "SAPbobsCOM.BoMsgPriorities")]
    public enum BoMsgPriorities {
        
        pr_Low = 0,
        
        pr_Normal = 1,
        
        pr_High = 2,
    }
}
