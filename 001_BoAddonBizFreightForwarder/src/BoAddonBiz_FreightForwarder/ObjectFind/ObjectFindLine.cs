/*
 * Holds one line of a find definition: a table and field reference with alias, data type, find,
 * display and master flags, a size id, and a set of field alternates. Every settable property
 * follows the same pattern. It compares the incoming value with the stored one and does nothing
 * when they are equal. Otherwise it raises PropertyChanging, stores the value, then raises
 * PropertyChanged, so bound listeners see the old value first and the new value afterwards.
 */
namespace BoAddonBiz_FreightForwarder.ObjectFind
{
    internal class ObjectFindLine: System.ComponentModel.INotifyPropertyChanged, System.ComponentModel.INotifyPropertyChanging
    {
        #region _vars

        private string _TableName;
        private string _Field;
        private string _FieldName;
        private string _Alias;
        private FieldDataType _DataType;
        private bool _IsFind;
        private bool _IsDisplay;
        private bool _Master;
        private int _SizeId;
        /// <summary>
        /// Created once in the constructor and never reassigned, so the reference stays the same
        /// for the life of the line.
        /// </summary>
        private FieldAlternates _Alternates;

        #endregion
        
        /// <summary>
        /// Ensures Alternates is never null, so callers can add to it without first checking.
        /// </summary>
        public ObjectFindLine()
        {
            _Alternates = new FieldAlternates();
        }

        #region _Properties

        public string TableName
        {
            get { return _TableName; }
            set
            {
                // String inequality compares contents, so assigning an equal string raises no
                // events; for example, setting "OCRD" twice in a row notifies only once.
                if (_TableName != value)
                {
                    // Raised before the assignment so handlers that read TableName still get the
                    // previous value.
                    OnPropertyChanging("TableName");
                    this._TableName = value;
                    OnPropertyChanged("TableName");
                }
            }
        }
        public string Field
        {
            get { return _Field; }
            set
            {
                if (_Field != value)
                {
                    OnPropertyChanging("Field");
                    this._Field = value;
                    OnPropertyChanged("Field");
                }
            }
        }
        public string FieldName
        {
            get { return _FieldName; }
            set
            {
                if (_FieldName != value)
                {
                    OnPropertyChanging("FieldName");
                    this._FieldName = value;
                    OnPropertyChanged("FieldName");
                }
            }
        }
        public string Alias
        {
            get { return _Alias; }
            set
            {
                if (_Alias != value)
                {
                    OnPropertyChanging("Alias");
                    this._Alias = value;
                    OnPropertyChanged("Alias");
                }
            }
        }
        /// <summary>
        /// FieldDataType values are compared directly, so reassigning the current value is ignored
        /// just like the string properties.
        /// </summary>
        public FieldDataType DataType
        {
            get { return _DataType; }
            set
            {
                if (_DataType != value)
                {
                    OnPropertyChanging("DataType");
                    this._DataType = value;
                    OnPropertyChanged("DataType");
                }
            }
        }
        /// <summary>
        /// The bool and int setters below use the same equality guard, so only an actual change
        /// raises the event pair.
        /// </summary>
        public bool IsFind
        {
            get { return _IsFind; }
            set
            {
                if (_IsFind != value)
                {
                    OnPropertyChanging("IsFind");
                    this._IsFind = value;
                    OnPropertyChanged("IsFind");
                }
            }
        }
        public bool IsDisplay
        {
            get { return _IsDisplay; }
            set
            {
                if (_IsDisplay != value)
                {
                    OnPropertyChanging("IsDisplay");
                    this._IsDisplay = value;
                    OnPropertyChanged("IsDisplay");
                }
            }
        }
        public bool Master
        {
            get { return _Master; }
            set
            {
                if (_Master != value)
                {
                    OnPropertyChanging("Master");
                    this._Master = value;
                    OnPropertyChanged("Master");
                }
            }
        }
        public int SizeId
        {
            get { return _SizeId; }
            set
            {
                if (_SizeId != value)
                {
                    OnPropertyChanging("SizeId");
                    this._SizeId = value;
                    OnPropertyChanged("SizeId");
                }
            }
        }
        /// <summary>
        /// Read-only: changes made inside the collection raise no PropertyChanging or
        /// PropertyChanged from this line.
        /// </summary>
        public FieldAlternates Alternates
        {
            get { return _Alternates; }
        }
        #endregion

        #region INotifyPropertyChanged

        /// <summary>
        /// Does nothing when no handler is attached; the property name passed in must match the
        /// property's own name for bindings to refresh.
        /// </summary>
        private void OnPropertyChanged(string PropertyName)
        {
            if (this.PropertyChanged != null)
                this.PropertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(PropertyName));
        }

        /// <summary>
        /// Called by each setter before the backing field changes, the counterpart to
        /// OnPropertyChanged.
        /// </summary>
        private void OnPropertyChanging(string PropertyName)
        {
            if (this.PropertyChanging != null)
                this.PropertyChanging(this, new System.ComponentModel.PropertyChangingEventArgs(PropertyName));
        }

        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        public event System.ComponentModel.PropertyChangingEventHandler PropertyChanging;

        #endregion
    }
}
