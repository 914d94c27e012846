/*
 * Orders list view rows by the text of one chosen column, as an IComparer: a caller sets
 * SortColumn and Order, and each Compare call reads that column from both rows. Column 1 is
 * compared as numbers when both cells parse as doubles; every other case is compared as
 * case-insensitive text, then flipped or zeroed by the order.
 */
using System;
using System.Collections;
using System.Windows.Forms;

namespace RALVAVAN.ColumnSorter.FileWatch
{
    /// <summary>
    /// Sorts list view rows by one column. Column 1 holds the age in minutes and is compared as a
    /// number; the other columns as text without case.
    /// </summary>
    public class ListViewColumnSorter : IComparer
    {
        private int sortColumn = 0;
        private SortOrder order = SortOrder.None;
        private CaseInsensitiveComparer textCompare = new CaseInsensitiveComparer();

        public ListViewColumnSorter()
        {
        }

        public int SortColumn
        {
            get { return sortColumn; }
            set { sortColumn = value; }
        }

        public SortOrder Order
        {
            get { return order; }
            set { order = value; }
        }

        public int Compare(object x, object y)
        {
            string a = Text((ListViewItem)x);
            string b = Text((ListViewItem)y);
            int result;
            double da, db;
            // Both cells must parse: if one does not, for example "12" against "n/a", the pair
            // falls back to text order, where "100" sorts before "9".
            if (sortColumn == 1 && double.TryParse(a, out da) && double.TryParse(b, out db))
            {
                result = da.CompareTo(db);
            }
            else
            {
                result = textCompare.Compare(a, b);
            }
            if (order == SortOrder.Ascending)
            {
                return result;
            }
            if (order == SortOrder.Descending)
            {
                return -result;
            }
            // With SortOrder.None every pair compares equal.
            return 0;
        }

        private string Text(ListViewItem item)
        {
            // A row with fewer subitems than the sort column gives an empty string, which sorts
            // before any text in ascending order.
            return sortColumn < item.SubItems.Count ? item.SubItems[sortColumn].Text : "";
        }
    }
}
