/*
 * Spells the whole-number part of an amount in English capitals. NumberToString splits the value
 * into three-digit groups from the right, spells each nonzero group with Hundreds plus its scale
 * word, and joins the groups highest first. For example, 1234567 gives ONE MILLION TWO HUNDRED AND
 * THIRTY-FOUR THOUSAND FIVE HUNDRED AND SIXTY-SEVEN.
 */
using System.Collections.Generic;

namespace BoAddonBiz_FreightForwarder
{
    /// <summary>
    /// 阿拉伯数字转英文大写（提单上的 SAY ... ONLY），小数部分不计
    /// </summary>
    internal class Arabic2Engish
    {
        private static readonly string[] Ones = { "", "ONE", "TWO", "THREE", "FOUR", "FIVE", "SIX", "SEVEN", "EIGHT", "NINE", "TEN",
            "ELEVEN", "TWELVE", "THIRTEEN", "FOURTEEN", "FIFTEEN", "SIXTEEN", "SEVENTEEN", "EIGHTEEN", "NINETEEN" };
        private static readonly string[] Tens = { "", "", "TWENTY", "THIRTY", "FORTY", "FIFTY", "SIXTY", "SEVENTY", "EIGHTY", "NINETY" };
        private static readonly string[] Groups = { "", " THOUSAND", " MILLION", " BILLION" };

        public string NumberToString(double ArabicNumber)
        {
            // The cast drops the fraction toward zero, so 12.99 reads TWELVE; a negative value
            // skips the loop and returns an empty string.
            long number = (long)ArabicNumber;
            if (number == 0) return "ZERO";
            var parts = new List<string>();
            // Groups has four entries, so the loop stops after the billions group and digits above
            // it are not spelled.
            for (int group = 0; number > 0 && group < Groups.Length; group++, number /= 1000)
            {
                int hundreds = (int)(number % 1000);
                // Zero groups are skipped with their scale word, so 1000005 gives ONE MILLION
                // FIVE.
                if (hundreds > 0) parts.Insert(0, Hundreds(hundreds) + Groups[group]);
            }
            return string.Join(" ", parts);
        }

        private static string Hundreds(int number)
        {
            string text = number >= 100 ? Ones[number / 100] + " HUNDRED" : "";
            int rest = number % 100;
            if (rest == 0) return text;
            // Below 20, Ones gives the word directly; otherwise the tens word takes a hyphenated
            // unit when one is present, so 40 gives FORTY and 47 gives FORTY-SEVEN.
            string tail = rest < 20 ? Ones[rest] : Tens[rest / 10] + (rest % 10 > 0 ? "-" + Ones[rest % 10] : "");
            // AND appears only when both a hundreds part and a remainder exist: 305 gives THREE
            // HUNDRED AND FIVE, while 300 gives THREE HUNDRED.
            return text.Length > 0 ? text + " AND " + tail : tail;
        }
    }
}
