namespace SAPbouiCOM {
    using System;
    using System.Runtime.InteropServices;
    
    
    /// <summary>
    /// AND and OR are 98 and 99 rather than 1 and 2, so the add-on's own ConditionRelationship
    /// cannot be cast to this enum.
    /// </summary>
    [Guid("22381D41-E4C3-4B29-8BDE-A2214DFF2998")]
    [TypeIdentifier("6048236a-956d-498d-a6f1-9c81c13ab6e8", "SAPbouiCOM.BoConditionRelationship")]
    public enum BoConditionRelationship {
        
        /// <summary>
        /// AND operation
        /// </summary>
        cr_AND = 98,
        
        /// <summary>
        /// OR operation
        /// </summary>
        cr_OR = 99,
        
        /// <summary>
        /// Not defined
        /// </summary>
        cr_NONE = 0,
    }
}
