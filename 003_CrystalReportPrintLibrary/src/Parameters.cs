namespace CrystalReportPrintLibrary
{
    /// <summary>
    /// Use this object to pass values to parameters in the reports.
    /// </summary>
    public class Parameters
    {
        /// <summary>
        /// Both fields start as null, and neither setter checks for null, empty or repeated names,
        /// so whatever is assigned is passed on as is.
        /// </summary>
        private string _ParameterName;
        private string _ParemeterValue;

        /// <summary>
        /// The name of the parameter in the report you are going to run.
        /// </summary>
        public string ParameterName 
        {
            get
            {
                return _ParameterName;
            }
            set
            {
                _ParameterName = value;
            }
        }

        /// <summary>
        /// This is the value of the parameter you want to pass into the report.
        /// </summary>
        public string ParemeterValue
        {
            // The value is always held as text, whatever type the report parameter has.
            get
            {
                return _ParemeterValue;
            }
            set
            {
                _ParemeterValue = value;
            }
        }
    }
}
