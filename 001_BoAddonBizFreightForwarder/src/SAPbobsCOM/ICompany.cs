/*
 * Declares the company members this program calls. They cover the user's signature, name and
 * language, creating business objects by type, reading the last error, transaction control, user
 * tables and the key of a newly added object. Each member is reached through its DispId, so these
 * numbers must match the library. InTransaction reports whether StartTransaction has opened work
 * that EndTransaction has not yet closed.
 */
namespace SAPbobsCOM
{
    using System;
    using System.Runtime.InteropServices;

    [ComImport, Guid("3BA8DAED-5B33-4CE4-A4B8-B4308D86E524"), TypeIdentifier]
    public interface ICompany
    {
        int UserSignature { [DispId(5)] get; }
        string UserName { [DispId(10)] [return: MarshalAs(UnmanagedType.BStr)] get; [DispId(10)] [param: In, MarshalAs(UnmanagedType.BStr)] set; }
        [DispId(14)]
        [return: MarshalAs(UnmanagedType.IDispatch)]
        object GetBusinessObject(BoObjectTypes Object);
        BoSuppLangs language { [DispId(0x12)] get; [DispId(0x12)] [param: In] set; }
        [DispId(0x13)]
        void GetLastError(out int errCode, [MarshalAs(UnmanagedType.BStr)] out string errMsg);
        [DispId(20)]
        void StartTransaction();
        /// <summary>
        /// Pass wf_Commit or wf_RollBack; the value goes across as its number, 0 or 1.
        /// </summary>
        [DispId(0x15)]
        void EndTransaction(BoWfTransOpt endType);
        UserTables UserTables { [DispId(0x1b)] [return: MarshalAs(UnmanagedType.Interface)] get; }
        bool InTransaction { [DispId(0x1f)] get; }
        [DispId(0x27)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string GetLastErrorDescription();
        [DispId(40)]
        int GetLastErrorCode();
        [DispId(0x29)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string GetNewObjectKey();
    }
}
