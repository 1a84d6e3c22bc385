// Stand-in for the ERP's data API (DI API): internal messages to the company's users (Messages, and
// CompanyService's MessagesService). A message is stored in the company database for its recipients:
// OALR (the message), OAIB (one row a recipient), ALR3 (its data columns: one row a cell).
using System;
using System.Collections.Generic;
using System.Linq;

namespace SAPbobsCOM
{
    public class Messages
    {
        private readonly Company company;
        private readonly List<Tuple<string, string, string, string>> columns = new List<Tuple<string, string, string, string>>();

        internal Messages(Company company)
        {
            this.company = company;
            Recipients = new Recipients();
            Priority = BoMsgPriorities.pr_Normal;
        }

        public string Subject { get; set; }
        public string MessageText { get; set; }
        public BoMsgPriorities Priority { get; set; }
        public Recipients Recipients { get; private set; }

        /// <summary>A data column with one cell: its value links to the object (type, key) named.</summary>
        public int AddDataColumn(string ColumnName, string Value, BoObjectTypes LinkedObject, string LinkedObjectKey)
        {
            columns.Add(Tuple.Create(ColumnName, Value, ((int)LinkedObject).ToString(), LinkedObjectKey));
            return 0;
        }

        public int Add()
        {
            var cells = columns.Select((c, i) => new MessageCell(c.Item1, i, 0, c.Item2, c.Item3, c.Item4)).ToList();
            return MessageStore.Save(company, Subject, MessageText, (int)Priority, Recipients.Codes(), cells);
        }
    }

    public class Recipients
    {
        private readonly List<Recipient> list = new List<Recipient>();
        private Recipient current;

        public void Add()
        {
            current = new Recipient();
            list.Add(current);
        }

        public string UserCode { get { return Current.UserCode; } set { Current.UserCode = value; } }
        public BoYesNoEnum SendInternal { get { return Current.SendInternal; } set { Current.SendInternal = value; } }

        private Recipient Current { get { if (current == null) Add(); return current; } }

        internal List<string> Codes() { return list.Where(r => r.SendInternal == BoYesNoEnum.tYES && !string.IsNullOrEmpty(r.UserCode)).Select(r => r.UserCode).ToList(); }
    }

    public class CompanyService
    {
        private readonly Company company;

        internal CompanyService(Company company) { this.company = company; }

        public dynamic GetBusinessService(ServiceTypes serviceCode)
        {
            // Only the messages service is offered here, and any other service code throws
            // NotSupportedException; the DI API's CompanyService hands out many business services
            // through this call.
            if (serviceCode == ServiceTypes.MessagesService) return new MessagesService(company);
            throw new NotSupportedException("Service " + serviceCode + " is not offered by the DI stand-in.");
        }
    }

    public class MessagesService
    {
        private readonly Company company;

        internal MessagesService(Company company) { this.company = company; }

        public dynamic GetDataInterface(MessagesServiceDataInterfaces dataInterfaceType) { return new Message(); }

        public void SendMessage(Message pIMessage)
        {
            var cells = new List<MessageCell>();
            int col = 0;
            foreach (var c in pIMessage.MessageDataColumns.List)
            {
                int line = 0;
                foreach (var l in c.MessageDataLines.List)
                    cells.Add(new MessageCell(c.ColumnName, col, line++, l.Value, l.Object, l.ObjectKey));
                col++;
            }
            var codes = pIMessage.RecipientCollection.List.Where(r => r.SendInternal == BoYesNoEnum.tYES && !string.IsNullOrEmpty(r.UserCode)).Select(r => r.UserCode).ToList();
            if (MessageStore.Save(company, pIMessage.Subject, pIMessage.Text, (int)BoMsgPriorities.pr_Normal, codes, cells) != 0)
                throw new InvalidOperationException(company.GetLastErrorDescription());
        }
    }

    public class Message
    {
        public Message()
        {
            RecipientCollection = new RecipientCollection();
            MessageDataColumns = new MessageDataColumns();
        }

        public string Subject { get; set; }
        public string Text { get; set; }
        public int User { get; set; }
        public RecipientCollection RecipientCollection { get; private set; }
        public MessageDataColumns MessageDataColumns { get; private set; }
    }

    public class RecipientCollection
    {
        internal readonly List<Recipient> List = new List<Recipient>();

        public Recipient Add()
        {
            var r = new Recipient();
            List.Add(r);
            return r;
        }

        public Recipient Item(object Index) { return List[Convert.ToInt32(Index)]; }
    }

    public class Recipient
    {
        public string UserCode { get; set; }
        public BoYesNoEnum SendInternal { get; set; }
    }

    public class MessageDataColumns
    {
        internal readonly List<MessageDataColumn> List = new List<MessageDataColumn>();

        public MessageDataColumn Add()
        {
            var c = new MessageDataColumn();
            List.Add(c);
            return c;
        }
    }

    public class MessageDataColumn
    {
        public MessageDataColumn() { MessageDataLines = new MessageDataLines(); }

        public string ColumnName { get; set; }
        public BoYesNoEnum Link { get; set; }
        public MessageDataLines MessageDataLines { get; private set; }
    }

    public class MessageDataLines
    {
        internal readonly List<MessageDataLine> List = new List<MessageDataLine>();

        public MessageDataLine Add()
        {
            var l = new MessageDataLine();
            List.Add(l);
            return l;
        }
    }

    public class MessageDataLine
    {
        public string Value { get; set; }
        public string Object { get; set; }
        public string ObjectKey { get; set; }
    }

    internal class MessageCell
    {
        internal readonly string ColName, Value, ObjType, KeyStr;
        internal readonly int Location, Line;

        internal MessageCell(string colName, int location, int line, string value, string objType, string keyStr)
        {
            ColName = colName;
            Location = location;
            Line = line;
            Value = value;
            ObjType = objType;
            KeyStr = keyStr;
        }
    }

    internal static class MessageStore
    {
        internal static int Save(Company company, string subject, string text, int priority, List<string> userCodes, List<MessageCell> cells)
        {
            try
            {
                if (userCodes.Count == 0) return company.SetError(-1, "The message has no recipient.");
                int code = 0;
                company.Atomically(() =>
                {
                    var max = company.Query("SELECT MAX(Code) FROM OALR");
                    code = max.Rows[0][0] is DBNull ? 1 : Convert.ToInt32(max.Rows[0][0]) + 1;
                    company.Execute("INSERT INTO OALR (Code, Subject, UserText, Priority, UserSign, RecDate) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
                        code, subject, text, priority, company.UserSignature, DateTime.Now);
                    foreach (var user in userCodes)
                    {
                        var u = company.Query("SELECT USERID FROM OUSR WHERE USER_CODE = @p0", user);
                        if (u.Rows.Count == 0) throw new InvalidOperationException("Recipient '" + user + "' is not a user of the company.");
                        company.Execute("INSERT INTO OAIB (AlertCode, UserSign, Opened) VALUES (@p0, @p1, 'N')", code, u.Rows[0][0]);
                    }
                    foreach (var c in cells)
                        company.Execute("INSERT INTO ALR3 (Code, Location, Line, ColName, Value, ObjType, KeyStr) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                            code, c.Location, c.Line, c.ColName, c.Value, c.ObjType, c.KeyStr);
                });
                company.SetNewObjectKey(code.ToString());
                return company.SetError(0, string.Empty);
            }
            catch (Exception ex)
            {
                return company.SetError(-1, ex.Message);
            }
        }
    }
}
