/*
 * Grid sort directions are 1 and 2. No member is 0, so default(BoGridSortType) names no direction.
 */
namespace SAPbouiCOM {
    using System;
    using System.Runtime.InteropServices;
    
    
    [Guid("23ADEFD6-4EA5-4493-8049-C908EB5F2F18")]
    [TypeIdentifier("6048236a-956d-498d-a6f1-9c81c13ab6e8", "SAPbouiCOM.BoGridSortType")]
    public enum BoGridSortType {
        
        gst_Descending = 1,
        
        gst_Ascending = 2,
    }
}
