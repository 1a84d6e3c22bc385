namespace SAPbouiCOM {
    using System;
    using System.Runtime.InteropServices;
    
    
    /// <summary>
    /// The values are UI API item codes, not a sequence: for example, the pane combo box is 104,
    /// which falls between rectangle at 100 and combo box at 113.
    /// </summary>
    [Guid("6E63EAC3-B573-4DA0-82E2-13526AC6E40C")]
    [TypeIdentifier("6048236a-956d-498d-a6f1-9c81c13ab6e8", "SAPbouiCOM.BoFormItemTypes")]
    public enum BoFormItemTypes {
        
        /// <summary>
        /// Button
        /// </summary>
        it_BUTTON = 4,
        
        /// <summary>
        /// Static
        /// </summary>
        it_STATIC = 8,
        
        /// <summary>
        /// Edit
        /// </summary>
        it_EDIT = 16,
        
        /// <summary>
        /// Folder
        /// </summary>
        it_FOLDER = 99,
        
        /// <summary>
        /// Rectangle
        /// </summary>
        it_RECTANGLE = 100,
        
        /// <summary>
        /// Combo box
        /// </summary>
        it_COMBO_BOX = 113,
        
        /// <summary>
        /// Linked button
        /// </summary>
        it_LINKED_BUTTON = 116,
        
        /// <summary>
        /// Picture
        /// </summary>
        it_PICTURE = 117,
        
        /// <summary>
        /// Extended Edit
        /// </summary>
        it_EXTEDIT = 118,
        
        /// <summary>
        /// Check box
        /// </summary>
        it_CHECK_BOX = 121,
        
        /// <summary>
        /// Option button type
        /// </summary>
        it_OPTION_BUTTON = 122,
        
        /// <summary>
        /// Matrix
        /// </summary>
        it_MATRIX = 127,
        
        /// <summary>
        /// Grid
        /// </summary>
        it_GRID = 128,
        
        /// <summary>
        /// Pane combo box
        /// </summary>
        it_PANE_COMBO_BOX = 104,
        
        /// <summary>
        /// ActiveX, the type ActiveX is supported in UI API 2005 or higher
        /// </summary>
        it_ACTIVE_X = 102,
        
        /// <summary>
        /// Button Combo 
        /// </summary>
        it_BUTTON_COMBO = 129,
    }
}
