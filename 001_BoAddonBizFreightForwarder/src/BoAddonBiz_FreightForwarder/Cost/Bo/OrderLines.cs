using System.Collections.Generic;
using System.Linq;

namespace BoAddonBiz_FreightForwarder.Cost.Bo
{
    /// <summary>
    /// The fee lines of a job as sales and purchase order lines.
    /// </summary>
    public class OrderLines : List<OrderLine>
    {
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
