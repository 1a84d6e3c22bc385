namespace SAPbouiCOM {
    using System;
    using System.Runtime.InteropServices;
    
    
    /// <summary>
    /// ms_NotSupported is 3, and it means multi-selection is not allowed.
    /// </summary>
    [Guid("478996AA-8ABB-4371-96E1-FC68E4617062")]
    [TypeIdentifier("6048236a-956d-498d-a6f1-9c81c13ab6e8", "SAPbouiCOM.BoMatrixSelect")]
    public enum BoMatrixSelect {
        
        /// <summary>
        /// Not defined
        /// </summary>
        ms_None = 0,
        
        /// <summary>
        /// Automatic
        /// </summary>
        ms_Auto = 1,
        
        /// <summary>
        /// Single selection
        /// </summary>
        ms_Single = 2,
        
        /// <summary>
        /// Multi selection not supported
        /// </summary>
        ms_NotSupported = 3,
    }
}
