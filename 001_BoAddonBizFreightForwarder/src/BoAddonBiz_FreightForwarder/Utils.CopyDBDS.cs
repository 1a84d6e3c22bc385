/*
 * Copies values between two SAP Business One DBDataSources by matching field names. CopyDBDS reads
 * both field lists once and then either writes the source's current row into the target's current
 * row (header mode) or appends every source row to the target and renumbers LineId and VisOrder.
 * CopyDBDSRow does the per-row work: it skips removed fields and fields the source lacks, reads
 * renamed ones through backMap, and then applies the supply values.
 */
using System;
using System.Collections.Generic;
using SAPbouiCOM;

namespace BoAddonBiz_FreightForwarder
{
    partial class Utils
    {
        /// <summary>
        /// 复制数据源：把源数据源的值按字段名复制到目标数据源
        /// </summary>
        /// <param name="source">源数据源</param>
        /// <param name="target">目标数据源</param>
        /// <param name="supply">复制后写入目标的固定值（目标字段:值）</param>
        /// <param name="removed">不复制的目标字段</param>
        /// <param name="backMap">目标字段取自名称不同的源字段（目标字段:源字段）</param>
        /// <param name="header">true：表头，源当前行写入目标当前行；false：明细，源的每一行追加为目标的新行</param>
        public static void CopyDBDS(DBDataSource source, DBDataSource target, Dictionary<string, object> supply = null,
            List<string> removed = null, Dictionary<string, string> backMap = null, bool header = false)
        {
            List<string> sourceFields = GetDbdsFields(source, false);
            List<string> targetFields = GetDbdsFields(target, false);

            if (header)
            {
                // An empty target has no current row, so one is inserted at 0 before the copy
                // writes at target.Offset.
                if (target.Size == 0)
                {
                    target.InsertRecord(0);
                }
                CopyDBDSRow(source, source.Offset, target, target.Offset, sourceFields, targetFields, supply, removed, backMap);
                return;
            }

            // 明细行追加在目标已有行之后；合并多张单据的行时行号重新编排，避免重复
            for (int row = 0; row < source.Size; row++)
            {
                // 新单据的空行（没有行号）先用掉，不另加一行
                if (target.Size == 0 || !targetFields.Contains("LineId") || target.GetValue("LineId", target.Size - 1).Trim() != "")
                    target.InsertRecord(target.Size);
                // The last row is either the one just inserted or the blank row being reused.
                int targetRow = target.Size - 1;
                CopyDBDSRow(source, row, target, targetRow, sourceFields, targetFields, supply, removed, backMap);
                if (targetFields.Contains("LineId"))
                {
                    // Numbers are 1-based positions and replace any copied values; for example, a
                    // target already holding 2 rows gets index 2 numbered 3.
                    target.SetValue("LineId", targetRow, (targetRow + 1).ToString());
                }
                if (targetFields.Contains("VisOrder"))
                {
                    target.SetValue("VisOrder", targetRow, (targetRow + 1).ToString());
                }
            }
        }

        private static void CopyDBDSRow(DBDataSource source, int sourceRow, DBDataSource target, int targetRow,
            List<string> sourceFields, List<string> targetFields, Dictionary<string, object> supply,
            List<string> removed, Dictionary<string, string> backMap)
        {
            foreach (string field in targetFields)
            {
                if (removed != null && removed.Contains(field))
                {
                    continue;
                }
                // backMap goes from the target name to the source name, so {"U_Qty":"Quantity"}
                // fills U_Qty from Quantity.
                string sourceField = backMap != null && backMap.ContainsKey(field) ? backMap[field] : field;
                if (!sourceFields.Contains(sourceField))
                {
                    continue;
                }
                target.SetValue(field, targetRow, source.GetValue(sourceField, sourceRow));
            }
            // Supply runs after the copy, so its values override copied ones; keys absent from the
            // target are ignored.
            if (supply != null)
            {
                foreach (KeyValuePair<string, object> value in supply)
                {
                    if (targetFields.Contains(value.Key))
                    {
                        target.SetValue(value.Key, targetRow, Convert.ToString(value.Value));
                    }
                }
            }
        }
    }
}
