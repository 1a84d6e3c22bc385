/*
 * Declares shared types on Utils: two arrow-key codes and delegate signatures for form-opening and
 * number-to-text callbacks.
 */
using System;
using System.Windows.Forms;
using SAPbobsCOM;
using SAPbouiCOM;

namespace BoAddonBiz_FreightForwarder
{
    partial class Utils
    {
        public enum BoKeyboardValue
        {
            /// <summary>
            /// These values equal the Windows Forms Keys.Up and Keys.Down codes.
            /// </summary>
            UP = 38,
            Down = 40
        }
        public delegate void ShowFormDelegate(string objType, string docEntry);
        public delegate String Translate(double ArabicNumber);
    }
}
