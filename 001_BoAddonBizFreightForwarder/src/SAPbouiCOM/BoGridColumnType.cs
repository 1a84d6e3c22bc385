namespace SAPbouiCOM {
    using System;
    using System.Runtime.InteropServices;
    
    
    /// <summary>
    /// These values reuse the item codes from BoFormItemTypes: edit is 16, combo box is 113,
    /// picture is 117 and check box is 121.
    /// </summary>
    [Guid("9004A523-5880-4936-95B3-B3FC5265E99A")]
    [TypeIdentifier("6048236a-956d-498d-a6f1-9c81c13ab6e8", "SAPbouiCOM.BoGridColumnType")]
    public enum BoGridColumnType {
        
        /// <summary>
        /// Edit box
        /// </summary>
        gct_EditText = 16,
        
        /// <summary>
        /// Check box
        /// </summary>
        gct_CheckBox = 121,
        
        /// <summary>
        /// Combo box
        /// </summary>
        gct_ComboBox = 113,
        
        /// <summary>
        /// Picture
        /// </summary>
        gct_Picture = 117,
    }
}
