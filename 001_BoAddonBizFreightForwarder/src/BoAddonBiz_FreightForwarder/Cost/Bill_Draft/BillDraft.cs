/*
 * Keeps billing drafts in memory, one per business partner. Each BillDraft holds header values and
 * its own BillDraftLines. BillDrafts returns the draft for a card code, or adds a new one when
 * none matches. BillDraftLines adds lines and removes a line by its base document type, entry and
 * line.
 */
using System;
using System.Collections.Generic;

namespace BoAddonBiz_FreightForwarder.Cost.Bill_Draft
{
    class BillDraft
    {
        private Bo.OrderType _OrderType;
        private bool _IsModify;
        private int _DraftKey;
        private string _CardCode;
        private string _CardName;
        private DateTime _DocDate;
        private string _Currency;
        private double _Rate;
        private BillDraftLines _Lines;
        public BillDraft()
        {
            _Lines = new BillDraftLines();
            // Rate starts at -1 rather than 0. Lines is created here and has no setter, so each
            // draft keeps the same line list for its whole life.
            _Rate = -1;
        }
        public Bo.OrderType OrderType
        {
            get { return _OrderType; }
            set { _OrderType = value; }
        }
        public bool IsModify
        {
            get { return _IsModify; }
            set { _IsModify = value; }
        }
        public int DraftKey
        {
            get { return _DraftKey; }
            set { _DraftKey = value; }
        }
        public string CardCode
        {
            get { return _CardCode; }
            set { _CardCode = value; }
        }
        public string CardName
        {
            get { return _CardName; }
            set { _CardName = value; }
        }
        public DateTime DocDate
        {
            get { return _DocDate; }
            set { _DocDate = value; }
        }
        public string Currency
        {
            get { return _Currency; }
            set { _Currency = value; }
        }
        public double Rate
        {
            get { return _Rate; }
            set { _Rate = value; }
        }
        public BillDraftLines Lines
        {
            get { return _Lines; }
        }
    }
    class BillDrafts : List<BillDraft>
    {
        public BillDraft Add()
        {
            BillDraft value = new BillDraft();
            base.Add(value);
            return value;
        }
        /// <summary>
        /// Returns the first draft whose CardCode equals the argument exactly, case included. When
        /// none matches, it adds an empty draft whose CardCode is still null. The caller must then
        /// set CardCode, or a later call with the same code adds yet another draft.
        /// </summary>
        public BillDraft GetCardCode(string CardCode)
        {
            foreach (BillDraft tmpItem in this)
            {
                if (tmpItem.CardCode == CardCode)
                {
                    return tmpItem;
                }
            }
            return this.Add();
        }
    }

    class BillDraftLines : List<BillDraftLine>
    {
        /// <summary>
        /// Hides List's indexer and only forwards to it, so reads and writes behave exactly as on
        /// the base list.
        /// </summary>
        public new BillDraftLine this[int index]
        {
            get { return base[index]; }
            set { base[index] = value; }
        }
        public BillDraftLine Add()
        {
            BillDraftLine value = new BillDraftLine();
            base.Add(value);
            return value;
        }
        /// <summary>
        /// Removes only the first line that matches all three keys and then returns true; it
        /// returns false when no line matches. Returning straight after Remove stops the loop, so
        /// the list is never changed while it is still being enumerated.
        /// </summary>
        public bool DeleteDraftLine(int BaseType, int BaseEntry, int BaseLine)
        {
            foreach (BillDraftLine tmpItem in this)
            {
                if (tmpItem.BaseType == BaseType && tmpItem.BaseEntry == BaseEntry && tmpItem.BaseLine == BaseLine)
                {
                    return this.Remove(tmpItem);
                }
            }

            return false;
        }
    }
}
