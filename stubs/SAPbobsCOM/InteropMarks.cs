// Stand-in for the ERP's SAPbobsCOM API: 001's own declarations of this API (linked from
// 001_.../src/SAPbobsCOM) carry the marks of embedded COM interop types ([ComImport], [TypeIdentifier]).
// With the framework's attributes, compilers treat such types as local copies of a COM library and
// callers can't use them; here they are the stand-in's managed types, so inside this namespace these
// two names stand for the inert attributes below.
using System;

namespace SAPbobsCOM
{
    [AttributeUsage(AttributeTargets.All)]
    internal sealed class TypeIdentifierAttribute : Attribute
    {
        public TypeIdentifierAttribute() { }
        public TypeIdentifierAttribute(string scope, string identifier) { }
    }

    [AttributeUsage(AttributeTargets.All)]
    internal sealed class ComImportAttribute : Attribute
    {
    }
}
