/*
 * Options passed to ICompany.EndTransaction. Commit is 0 and rollback is 1, so
 * default(BoWfTransOpt) means commit even though rollback is declared first.
 */
namespace SAPbobsCOM {
    using System;
    using System.Runtime.InteropServices;
    
    
    [Guid("03CD9D32-EB3B-4BB3-B28D-195AD0B032E9")]
    [TypeIdentifier("fc8030be-f5d2-4b8e-8f92-44228fe30088", "SAPbobsCOM.BoWfTransOpt")]
    public enum BoWfTransOpt {
        
        /// <summary>
        /// Roll Back
        /// </summary>
        wf_RollBack = 1,
        
        /// <summary>
        /// Commit
        /// </summary>
        wf_Commit = 0,
    }
}
