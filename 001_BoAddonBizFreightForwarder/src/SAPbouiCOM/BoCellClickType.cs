namespace SAPbouiCOM {
    using System;
    using System.Runtime.InteropServices;
    
    
    /// <summary>
    /// These values are fixed by the UI API, and ct_Collapsed is raised for the collapse arrow on
    /// calculated columns.
    /// </summary>
    [Guid("28104D59-F277-4A25-9C3D-CDE62E3059EC")]
    [TypeIdentifier("6048236a-956d-498d-a6f1-9c81c13ab6e8", "SAPbouiCOM.BoCellClickType")]
    public enum BoCellClickType {
        
        /// <summary>
        /// Regular click
        /// </summary>
        ct_Regular = 0,
        
        /// <summary>
        /// Double click
        /// </summary>
        ct_Double = 1,
        
        /// <summary>
        /// Linked
        /// </summary>
        ct_Linked = 2,
        
        /// <summary>
        /// Collapsed connected to calculated columns
        /// </summary>
        ct_Collapsed = 3,
        
        /// <summary>
        /// Right Click
        /// </summary>
        ct_Right = 4,
    }
}
