/*
 * Declares one data field. Name and Description are read-only strings, and Value is read and
 * written as a VARIANT, so callers convert its type themselves.
 */
namespace SAPbobsCOM
{
    using System;
    using System.Runtime.InteropServices;

    [Guid("6B2A877D-56A5-4DB4-A2DB-D0D46292B0A1"), ComImport, TypeIdentifier]
    public interface IField
    {
        string Name { [DispId(1)] [return: MarshalAs(UnmanagedType.BStr)] get; }
        object Value { [DispId(4)] [return: MarshalAs(UnmanagedType.Struct)] get; [DispId(4)] [param: In, MarshalAs(UnmanagedType.Struct)] set; }
        string Description { [DispId(5)] [return: MarshalAs(UnmanagedType.BStr)] get; }
    }
}
