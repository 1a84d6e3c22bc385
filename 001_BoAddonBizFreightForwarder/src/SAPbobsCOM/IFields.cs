/*
 * Declares an enumerable field collection. Item is the default member at DispId 0 and takes its
 * index as a VARIANT, and Count gives the number of fields.
 */
namespace SAPbobsCOM
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.InteropServices;

    [DefaultMember("Item"), ComImport, TypeIdentifier, Guid("DE680833-445E-4AF0-A7E3-377D5135268B")]
    public interface IFields : IEnumerable
    {
        [DispId(0)]
        [return: MarshalAs(UnmanagedType.Interface)]
        Field Item([In, MarshalAs(UnmanagedType.Struct)] object Index);
        int Count { [DispId(2)] get; }
    }
}
