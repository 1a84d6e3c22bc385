namespace SAPbouiCOM {
    using System;
    using System.Runtime.InteropServices;
    
    
    /// <summary>
    /// Each value is the host's code for a display time, for example 1 for bmt_Medium.
    /// </summary>
    [Guid("370D697D-3383-4AE2-B5C9-8CDD1A9296C3")]
    [TypeIdentifier("6048236a-956d-498d-a6f1-9c81c13ab6e8", "SAPbouiCOM.BoMessageTime")]
    public enum BoMessageTime {
        
        /// <summary>
        /// Short (5 seconds)
        /// </summary>
        bmt_Short = 0,
        
        /// <summary>
        /// Medium (20 seconds)
        /// </summary>
        bmt_Medium = 1,
        
        /// <summary>
        /// Long (50 seconds)
        /// </summary>
        bmt_Long = 2,
    }
}
