/*
 * Field data types numbered 0 to 12 with no gaps. ft_NotDefined is 0, so an unset value of this
 * type reads as not defined. The numbers must match the library's.
 */
namespace SAPbouiCOM {
    using System;
    using System.Runtime.InteropServices;
    
    
    [Guid("EB37E9E5-D422-4E9E-A32D-2DA6F4C8F1E2")]
    [TypeIdentifier("6048236a-956d-498d-a6f1-9c81c13ab6e8", "SAPbouiCOM.BoFieldsType")]
    public enum BoFieldsType {
        
        ft_NotDefined = 0,
        
        ft_AlphaNumeric = 1,
        
        ft_Integer = 2,
        
        ft_Text = 3,
        
        ft_Date = 4,
        
        ft_Float = 5,
        
        ft_ShortNumber = 6,
        
        ft_Quantity = 7,
        
        ft_Price = 8,
        
        ft_Rate = 9,
        
        ft_Measure = 10,
        
        ft_Sum = 11,
        
        ft_Percent = 12,
    }
}
