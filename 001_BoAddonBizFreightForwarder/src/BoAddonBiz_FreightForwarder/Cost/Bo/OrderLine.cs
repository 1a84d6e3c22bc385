/*
 * Holds one order line as a mutable data object that tracks its own edits. Most property setters
 * compare the new value with the stored field, and only when they differ do they raise
 * PropertyChanging, store the value, then call OnPropertyChanged. OnPropertyChanged also moves
 * Status from Nochange to Fixed. A new line therefore starts as Nochange and becomes Fixed on its
 * first edit to a notifying property, while identifier and ordering properties are plain and
 * change nothing. Several string getters return "" or "N" in place of a null or empty field, and
 * Clone makes a shallow copy that keeps the current Status.
 */
using System;
using System.Xml.Serialization;
using System.ComponentModel;

namespace BoAddonBiz_FreightForwarder.Cost.Bo
{
    /// <summary>
    /// Implements both notification interfaces so callers can observe a value before and after it
    /// changes. Inside this class, the only side effect of a notification is the Status update in
    /// OnPropertyChanged.
    /// </summary>
    public class OrderLine : INotifyPropertyChanged, INotifyPropertyChanging
    {
        /// <summary>
        /// Sets Status through its plain setter, which raises no event. An object initializer runs
        /// after this constructor and goes through the setters, so new OrderLine { CardCode = "C1"
        /// } compares null with "C1" and already leaves the line Fixed.
        /// </summary>
        public OrderLine()
        {
            Status = Status_Line.Nochange; ;
        }
        #region Event
        public event PropertyChangingEventHandler PropertyChanging;
        public event PropertyChangedEventHandler PropertyChanged;
        /// <summary>
        /// Both raise helpers ignore their sender argument and always pass this as the event
        /// source. This one has no Status side effect, so PropertyChanging handlers still see the
        /// old field value and the old Status.
        /// </summary>
        private void OnPropertyChanging(object sender, string PropertyName)
        {
            if (PropertyChanging != null)
            {
                this.PropertyChanging(this, new System.ComponentModel.PropertyChangingEventArgs(PropertyName));
            }
        }


        private void OnPropertyChanged(object sender, string PropertyName)
        {
            // Only Nochange is promoted; any other Status value a caller has set is left as it is
            // by later edits.
            if (this.Status == Status_Line.Nochange)
            {
                // Status changes before PropertyChanged fires, so handlers already see Fixed when
                // they run.
                this.Status = Status_Line.Fixed;
            }

            // With no subscribers the event is skipped, but the Status promotion above has still
            // happened.
            if (PropertyChanged != null)
            {

                this.PropertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(PropertyName));
            }
        }
        #endregion Event

        /// <summary>
        /// MemberwiseClone copies every field, including Status and the delegate fields behind both
        /// events. The copy therefore keeps the original's change state and its subscribers, so
        /// edits to the copy notify the original's listeners, with the copy as sender.
        /// </summary>
        public OrderLine Clone()
        {
            OrderLine l_OrderLine = this.MemberwiseClone() as OrderLine;
            return l_OrderLine;
        }

        #region Fields
        private OrderType wn_OrderType;
        private int m_DocEntry;
        private string m_CardCode;
        private string m_CardName;
        private DateTime m_DocDueDate;
        private string m_BoType;
        private int m_BoEntry;
        private string m_BoSerialNum;
        private int m_VisOrder;
        private int m_LineNum;
        private string m_ItemCode;
        private string m_IsCheck;
        private string m_CheckDate;
        private string m_Checker;
        private string m_ItemName;
        private DateTime m_PaPayDate;
        private string m_Currency;
        private Double m_Price;
        private Double m_Quantity;
        private string m_Rate;
        private string m_Enterman;
        private string m_EnterDate;
        private string m_FreeTxt;
        private string m_LineStatus;
        /// <summary>
        /// Change-tracking state, written by the constructor, by OnPropertyChanged, and by callers
        /// through Status.
        /// </summary>
        private Status_Line wn_Status;
        private string m_BillNumber;
        private string m_UnitMeasure;
        private string m_IsShowTax;
        private string m_CodeBars;
        private string m_Cashier;
        #endregion Fields

        #region Propertys
        public string Cashier
        {
            get
            {
                // Null and "" both read back as "".
                if (!string.IsNullOrEmpty(m_Cashier))
                    return m_Cashier;
                return "";
            }
            set
            {
                // The comparison uses the raw field, not the getter. Assigning "" to a line whose
                // field is still null counts as a change: it raises both events and marks the line
                // Fixed, even though Cashier reads "" before and after.
                if (this.m_Cashier != value)
                {
                    this.OnPropertyChanging(this, "Cashier");
                    this.m_Cashier = value;
                    this.OnPropertyChanged(this, "Cashier");
                }
            }
        }
        /// <summary>
        /// 条形码
        /// </summary>
        public string CodeBars
        {
            // CodeBars, OrderType, DocEntry, VisOrder, LineNum, LineStatus and Status assign
            // straight to their fields. Changing them raises no event and never promotes Status.
            get { return m_CodeBars; }
            set { m_CodeBars = value; }
        }

        public  OrderType OrderType
        {
            get { return this.wn_OrderType; }
            set { this.wn_OrderType = value; }
        }

        public  int DocEntry
        {
            get { return this.m_DocEntry; }
            set { this.m_DocEntry = value; }
        }

        public  string CardCode
        {
            get { return this.m_CardCode; }
            set
            {
                if (this.m_CardCode != value)
                {
                    this.OnPropertyChanging(this, "CardCode");
                    this.m_CardCode = value;
                    this.OnPropertyChanged(this, "CardCode");
                }
            }
        }

        public  string CardName
        {
            get { return this.m_CardName; }
            set
            {
                if (this.m_CardName != value)
                {
                    this.OnPropertyChanging(this, "CardName");
                    this.m_CardName = value;
                    this.OnPropertyChanged(this, "CardName");
                }
            }
        }
        public DateTime DocDueDate
        {
            get { return this.m_DocDueDate; }
            set
            {
                // DateTime inequality compares ticks only. A value that differs only in Kind
                // counts as unchanged and raises nothing.
                if (this.m_DocDueDate != value)
                {
                    this.OnPropertyChanging(this, "DocDueDate");
                    this.m_DocDueDate = value;
                    this.OnPropertyChanged(this, "DocDueDate");
                }
            }
        }

        public  string BoType
        {
            get { return this.m_BoType; }
            set
            {
                if (this.m_BoType != value)
                {
                    this.OnPropertyChanging(this, "BoType");
                    this.m_BoType = value;
                    this.OnPropertyChanged(this, "BoType");
                }
            }
        }

        public  int BoEntry
        {
            get { return this.m_BoEntry; }
            set
            {
                if (this.m_BoEntry != value)
                {
                    this.OnPropertyChanging(this, "BoEntry");
                    this.m_BoEntry = value;
                    this.OnPropertyChanged(this, "BoEntry");
                }
            }
        }

        public  string BoSerialNum
        {
            get { return this.m_BoSerialNum; }
            set
            {
                if (this.m_BoSerialNum != value)
                {
                    this.OnPropertyChanging(this, "BoSerialNum");
                    this.m_BoSerialNum = value;
                    this.OnPropertyChanged(this, "BoSerialNum");
                }
            }
        }

        /// <summary>
        /// Reordering lines by rewriting VisOrder or LineNum leaves Status untouched, so a
        /// reordered line can still report Nochange.
        /// </summary>
        public  int VisOrder
        {
            get { return this.m_VisOrder; }
            set { this.m_VisOrder = value; }
        }

        public  int LineNum
        {
            get { return this.m_LineNum; }
            set { this.m_LineNum = value; }
        }

        public  string ItemCode
        {
            get { return this.m_ItemCode; }
            set
            {
                if (this.m_ItemCode != value)
                {
                    this.OnPropertyChanging(this, "ItemCode");
                    this.m_ItemCode = value;
                    this.OnPropertyChanged(this, "ItemCode");
                }
            }
        }

        public  string IsCheck
        {
            get
            {
                // An unset flag reads as "N". Because the setter compares the raw field, assigning
                // "N" to an unset line still raises both events and marks it Fixed, although
                // IsCheck reads "N" before and after.
                if (string.IsNullOrEmpty(m_IsCheck))
                    return "N";
                return this.m_IsCheck;


            }
            set
            {
                if (this.m_IsCheck != value)
                {
                    this.OnPropertyChanging(this, "IsCheck");
                    this.m_IsCheck = value;
                    this.OnPropertyChanged(this, "IsCheck");
                }
            }
        }
        /// <summary>
        /// The date is kept as text and read back as "" when unset. Unlike DocDueDate, the
        /// comparison is ordinal string equality, so two spellings of the same moment count as
        /// different values.
        /// </summary>
        public string CheckDate
        {
            get { if (!string.IsNullOrEmpty(m_CheckDate)) { return m_CheckDate; } return ""; }
            set
            {
                if (this.m_CheckDate != value)
                {
                    this.OnPropertyChanging(this, "CheckDate");
                    this.m_CheckDate = value;
                    this.OnPropertyChanged(this, "CheckDate");
                }
            }
        }

        public string Checker
        {
            get { if (!string.IsNullOrEmpty(m_Checker)) { return m_Checker; } return ""; }
            set
            {
                if (this.m_Checker != value)
                {
                    this.OnPropertyChanging(this, "Checker");
                    this.m_Checker = value;
                    this.OnPropertyChanged(this, "Checker");
                }
            }
        }

        public  string ItemName
        {
            get { return this.m_ItemName; }
            set
            {
                if (this.m_ItemName != value)
                {
                    this.OnPropertyChanging(this, "ItemName");
                    this.m_ItemName = value;
                    this.OnPropertyChanged(this, "ItemName");
                }
            }
        }

        public  DateTime  PaPayDate
        {
            get { return this.m_PaPayDate; }
            set
            {
                if (this.m_PaPayDate != value)
                {
                    this.OnPropertyChanging(this, "PaPayDate");
                    this.m_PaPayDate = value;
                    this.OnPropertyChanged(this, "PaPayDate");
                }
            }
        }

        public  string Currency
        {
            get { return this.m_Currency; }
            set
            {
                if (this.m_Currency != value)
                {
                    this.OnPropertyChanging(this, "Currency");
                    this.m_Currency = value;
                    this.OnPropertyChanged(this, "Currency");
                }
            }
        }

        public  Double Price
        {
            get { return this.m_Price; }
            set
            {
                // Double inequality is exact, so any difference at all, even a tiny one, counts as
                // a change and marks the line Fixed. NaN never equals itself, so assigning NaN
                // raises both events every time, even when the field already holds NaN.
                if (this.m_Price != value)
                {
                    this.OnPropertyChanging(this, "Price");
                    this.m_Price = value;
                    this.OnPropertyChanged(this, "Price");
                }
            }
        }

        public  Double Quantity
        {
            get { return this.m_Quantity; }
            set
            {
                // Same exact comparison as Price. Setting 2.0 over 2.0 does nothing, but setting
                // 2.0000000001 raises both events.
                if (this.m_Quantity != value)
                {
                    this.OnPropertyChanging(this, "Quantity");
                    this.m_Quantity = value;
                    this.OnPropertyChanged(this, "Quantity");
                }
            }
        }

        public  string Rate
        {
            get { return this.m_Rate; }
            set
            {
                // Rate is compared as text, so "1" and "1.0" are different values here.
                if (this.m_Rate != value)
                {
                    this.OnPropertyChanging(this, "Rate");
                    this.m_Rate = value;
                    this.OnPropertyChanged(this, "Rate");
                }
            }
        }

        public  string Enterman
        {
            get { return this.m_Enterman; }
            set
            {
                if (this.m_Enterman != value)
                {
                    this.OnPropertyChanging(this, "Enterman");
                    this.m_Enterman = value;
                    this.OnPropertyChanged(this, "Enterman");
                }
            }
        }

        public  string EnterDate
        {
            get { return this.m_EnterDate; }
            set
            {
                if (this.m_EnterDate != value)
                {
                    this.OnPropertyChanging(this, "EnterDate");
                    this.m_EnterDate = value;
                    this.OnPropertyChanged(this, "EnterDate");
                }
            }
        }

        /// <summary>
        /// Same null-to-"" rule as Cashier. Assigning "" over null still counts as an edit.
        /// </summary>
        public  string FreeTxt
        {
            get
            {
                if (!string.IsNullOrEmpty(m_FreeTxt))
                    return m_FreeTxt;
                return "";

            }
            set
            {
                if (this.m_FreeTxt != value)
                {
                    this.OnPropertyChanging(this, "FreeTxt");
                    this.m_FreeTxt = value;
                    this.OnPropertyChanged(this, "FreeTxt");
                }
            }
        }

        /// <summary>
        /// A separate string from Status. Writing it neither notifies nor promotes Status, and
        /// nothing in this class reads it.
        /// </summary>
        public  string LineStatus
        {
            get { return this.m_LineStatus; }
            set { this.m_LineStatus = value; }
        }

        /// <summary>
        /// Writing Status raises no events. Setting it back to Nochange re-arms tracking, so the
        /// next edit to a notifying property marks the line Fixed again.
        /// </summary>
        public  Status_Line Status
        {
            get { return this.wn_Status; }
            set { this.wn_Status = value; }
        }

        public  string BillNumber
        {
            get
            {
                // Same rule as Cashier: null or "" reads as "", but the setter still sees null and
                // "" as different.
                if (!string.IsNullOrEmpty(m_BillNumber))
                    return m_BillNumber;
                return "";
            }
            set
            {
                if (this.m_BillNumber != value)
                {
                    this.OnPropertyChanging(this, "BillNumber");
                    this.m_BillNumber = value;
                    this.OnPropertyChanged(this, "BillNumber");
                }
            }
        }


        /// <summary>
        ///单位
        /// </summary>
        public string UnitMeasure
        {
            get
            {
                // Reads "" when unset. Assigning the same text twice raises events only on the
                // first assignment.
                if (!string.IsNullOrEmpty(m_UnitMeasure))
                    return m_UnitMeasure;
                return "";
            }
            set
            {
                if (this.m_UnitMeasure != value)
                {
                    this.OnPropertyChanging(this, "UnitMeasure");
                    this.m_UnitMeasure = value;
                    this.OnPropertyChanged(this, "UnitMeasure");
                }
            }
        }

        public string IsShowTax
        {
            get
            {
                // An unset flag reads as "N", the same default as IsCheck. The setter compares the
                // raw field, so explicitly storing "N" over null still marks the line Fixed.
                if (string.IsNullOrEmpty(m_IsShowTax))
                    return "N";
                return this.m_IsShowTax;


            }
            set
            {
                if (this.m_IsShowTax != value)
                {
                    this.OnPropertyChanging(this, "IsShowTax");
                    this.m_IsShowTax = value;
                    this.OnPropertyChanged(this, "IsShowTax");
                }
            }
        }

        #endregion Properties

    }

}
