namespace SAPbouiCOM {
    using System;
    using System.Runtime.InteropServices;
    
    
    /// <summary>
    /// This selects which parts of a data table go into the XML: both data and metadata, metadata
    /// only, or data only.
    /// </summary>
    [Guid("263487D9-73C3-4F2F-9211-2A0631E007E5")]
    [TypeIdentifier("6048236a-956d-498d-a6f1-9c81c13ab6e8", "SAPbouiCOM.BoDataTableXmlSelect")]
    public enum BoDataTableXmlSelect {
        
        /// <summary>
        /// Data and metadata
        /// </summary>
        dxs_All = 0,
        
        /// <summary>
        /// Metadata only
        /// </summary>
        dxs_MetaData = 1,
        
        /// <summary>
        /// Data only
        /// </summary>
        dxs_DataOnly = 2,
    }
}
