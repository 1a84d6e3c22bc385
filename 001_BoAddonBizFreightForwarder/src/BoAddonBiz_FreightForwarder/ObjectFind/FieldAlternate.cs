/*
 * Describes one alternate value with an index, a value and a description. The list type adds a
 * parameterless Add that creates a blank entry, appends it and returns it, so the caller can fill
 * it in place.
 */
using System;
using System.Collections.Generic;

namespace BoAddonBiz_FreightForwarder.ObjectFind
{
    class FieldAlternate
    {
        public int Index { get; set; }
        /// <summary>
        /// 替换的值
        /// </summary>
        public string Value { get; set; }
        /// <summary>
        /// 替换的说明
        /// </summary>
        public string Descr { get; set; }
    }
    class FieldAlternates : List<FieldAlternate>
    {
        /// <summary>
        /// This overload takes no argument. The call below passes an item, so it resolves to the
        /// inherited List.Add and does not recurse.
        /// </summary>
        public FieldAlternate Add()
        {
            FieldAlternate item = new FieldAlternate();
            this.Add(item);
            return item;
        }
    }
}
