/*
 * Holds the values of one bill draft line: the item, price, quantity, currency, rate and a
 * reference to a base line given by three integers. Of all the properties, only Quantity raises
 * change notifications; the others just store and return their field.
 */
using System.ComponentModel;
using SAPbobsCOM;


namespace BoAddonBiz_FreightForwarder.Cost.Bill_Draft
{
    /// <summary>
    /// Both notification interfaces are implemented, but only the Quantity setter raises their
    /// events.
    /// </summary>
    class BillDraftLine : INotifyPropertyChanging, INotifyPropertyChanged
    {
        private string _ItemCode;

        private double _Price;

        private double _Quantity;

        private int _BaseType;

        private int _BaseEntry;

        private int _BaseLine;

        private string _Currency;

        private double _Rate;

        public event PropertyChangingEventHandler PropertyChanging;

        public event PropertyChangedEventHandler PropertyChanged;

        public string ItemCode
        {
            get { return this._ItemCode; }
            set { this._ItemCode = value; }
        }
    
        public double Price
        {
            get { return this._Price; }
            set { this._Price = value; }
        }

        public double Quantity
        {
            get { return this._Quantity; }
            set
            {
                // Assigning the value it already holds raises no events; the comparison is exact,
                // so 2.0 then 2.0000001 still counts as a change.
                if ((this._Quantity != value))
                {
                    // With no subscribers the event is null and is skipped.
                    if ((this.PropertyChanging != null))
                    {
                        // Raised before the field is written, so handlers still read the old
                        // quantity.
                        this.PropertyChanging(this, new PropertyChangingEventArgs("Quantity"));
                    }
                    this._Quantity = value;
                    // Raised after the write, so handlers read the new quantity.
                    if ((this.PropertyChanged != null))
                    {
                        this.PropertyChanged(this, new PropertyChangedEventArgs("Quantity"));
                    }
                }
            }
        }

        public int BaseType
        {
            get { return this._BaseType; }
            set { this._BaseType = value; }
        }

        public int BaseEntry
        {
            get { return this._BaseEntry; }
            set { this._BaseEntry = value; }
        }

        public int BaseLine
        {
            get { return this._BaseLine; }
            set { this._BaseLine = value; }
        }

        public string Currency
        {
            get { return this._Currency; }
            set { this._Currency = value; }
        }

        public double Rate
        {
            get { return this._Rate; }
            set { this._Rate = value; }
        }
    }
}
