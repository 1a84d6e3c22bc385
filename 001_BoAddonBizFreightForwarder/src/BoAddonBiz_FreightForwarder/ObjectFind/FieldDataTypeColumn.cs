/*
 * Field data types numbered 0 to 3, and WhereValue members numbered 0 to 3.
 */
using System;

namespace BoAddonBiz_FreightForwarder.ObjectFind
{
    internal enum FieldDataType
    {
        Int,
        String,
        DateTime,
        Enum
    }
    internal enum WhereValue
    {
        left,
        right,
        all,
        no
    }
}
