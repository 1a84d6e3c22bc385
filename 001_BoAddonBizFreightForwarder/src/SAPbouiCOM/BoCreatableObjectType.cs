namespace SAPbouiCOM {
    using System;
    using System.Runtime.InteropServices;
    
    
    /// <summary>
    /// These values are passed to CreateObject and fix which parameter object it returns, so the
    /// numbers must stay as the UI API defines them.
    /// </summary>
    [Guid("BDB13571-E13E-40B9-BB80-4DE1DC0C29B4")]
    [TypeIdentifier("6048236a-956d-498d-a6f1-9c81c13ab6e8", "SAPbouiCOM.BoCreatableObjectType")]
    public enum BoCreatableObjectType {
        
        /// <summary>
        /// Menu creation parameters
        /// </summary>
        cot_MenuCreationParams = 0,
        
        /// <summary>
        /// Form creation parameters
        /// </summary>
        cot_FormCreationParams = 1,
        
        /// <summary>
        /// Conditions
        /// </summary>
        cot_Conditions = 2,
        
        /// <summary>
        /// Choose from list creation parameters
        /// </summary>
        cot_ChooseFromListCreationParams = 3,
        
        /// <summary>
        /// Widget registration parameters
        /// </summary>
        cot_WidgetRegParams = 4,
        
        /// <summary>
        /// Widget category registration parameters
        /// </summary>
        cot_WidgetCategoryRegParams = 5,
    }
}
