/*
 * Pairs a boolean outcome with a message string through two plain get/set properties.
 */
using System.Web;

namespace TaxService
{
    public class Result
    {
        bool _reslut;
        string _message;
        public bool ResultValue
        {
            get { return this._reslut; }
            set { this._reslut = value; }
        }

        public string ResultMessage
        {
            get { return this._message; }
            set { this._message = value; }
        }
    }
}
