namespace SAPbouiCOM {
    using System;
    using System.Runtime.InteropServices;
    
    
    /// <summary>
    /// Each value equals its display time in seconds, for example 20 for bmt_Medium.
    /// </summary>
    [Guid("370D697D-3383-4AE2-B5C9-8CDD1A9296C3")]
    [TypeIdentifier("6048236a-956d-498d-a6f1-9c81c13ab6e8", "SAPbouiCOM.BoMessageTime")]
    public enum BoMessageTime {
        
        /// <summary>
        /// Short (5 seconds)
        /// </summary>
        bmt_Short = 5,
        
        /// <summary>
        /// Medium (20 seconds)
        /// </summary>
        bmt_Medium = 20,
        
        /// <summary>
        /// Long (50 seconds)
        /// </summary>
        bmt_Long = 50,
    }
}
