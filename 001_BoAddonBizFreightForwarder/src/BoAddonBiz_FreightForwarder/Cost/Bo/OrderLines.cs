using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace BoAddonBiz_FreightForwarder.Cost.Bo
{
    /// <summary>
    /// The fee lines of a job as sales and purchase order lines.
    /// </summary>
    public class OrderLines : List<OrderLine>
    {
        /// <summary>
        /// The saved fee lines of a job (one row a line, columns named as the line's fields) as
        /// unchanged lines of this type; an order's lines count from 0 there, a line's position from 1.
        /// </summary>
        public void LoadBoOrders(SAPbouiCOM.DataTable dt, OrderType type)
        {
            for (int row = 0; row < dt.Rows.Count; row++)
            {
                OrderLine line = new OrderLine { OrderType = type };
                for (int col = 0; col < dt.Columns.Count; col++)
                {
                    var p = typeof(OrderLine).GetProperty(dt.Columns.Item(col).Name);
                    object value = dt.GetValue(col, row);
                    if (p == null || !p.CanWrite || value == null || value.ToString() == "") continue;
                    p.SetValue(line, Convert.ChangeType(value, p.PropertyType, CultureInfo.InvariantCulture), null);
                }
                line.VisOrder += 1;
                line.Status = Status_Line.Nochange;
                Add(line);
            }
        }

        /// <summary>
        /// A new line of this type, not yet in an order: DocEntry 0, numbered after the other new
        /// lines of its type, first line of a new order.
        /// </summary>
        public OrderLine Add(OrderType type)
        {
            OrderLine line = new OrderLine { OrderType = type, VisOrder = 1 };
            line.LineNum = this.Where(l => l.Status == Status_Line.Add && l.OrderType == type).Select(l => l.LineNum).DefaultIfEmpty(0).Max() + 1;
            line.Status = Status_Line.Add;
            Add(line);
            return line;
        }

        /// <summary>A line added on the screen and not saved yet.</summary>
        public OrderLine GetNewOrderLine(int DocEntry, int LineNum, OrderType type)
        {
            return this.FirstOrDefault(l => l.Status == Status_Line.Add && l.DocEntry == DocEntry && l.LineNum == LineNum && l.OrderType == type);
        }

        /// <summary>A line of a saved order.</summary>
        public OrderLine GetOrderLine(int DocEntry, int LineNum, OrderType type)
        {
            return this.FirstOrDefault(l => l.Status != Status_Line.Add && l.DocEntry == DocEntry && l.LineNum == LineNum && l.OrderType == type);
        }

        public void Delete(OrderLine line)
        {
            Remove(line);
        }

        /// <summary>
        /// Renumbers the lines of each order 1, 2, … in their order, after a line was deleted.
        /// </summary>
        public void UpdateVisOrder()
        {
            foreach (var order in this.Where(l => l.Status != Status_Line.Add).GroupBy(l => new { l.OrderType, l.DocEntry }))
            {
                int visOrder = 1;
                foreach (OrderLine line in order.OrderBy(l => l.VisOrder))
                    line.VisOrder = visOrder++;
            }
        }
    }
}
