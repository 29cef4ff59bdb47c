using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace Transact.Collections
{
    /// <summary>
    /// Compares two items by each sort description's property in turn, each in its own
    /// direction; values compare as IComparable and null sorts first.
    /// </summary>
    public class SortComparer<T> : IComparer<T>
    {
        private ListSortDescriptionCollection m_SortCollection;

        public SortComparer(ListSortDescriptionCollection sortCollection)
        {
            m_SortCollection = sortCollection;
        }

        public SortComparer(PropertyDescriptor property, ListSortDirection direction)
            : this(new ListSortDescriptionCollection(new[] { new ListSortDescription(property, direction) }))
        {
        }

        public int Compare(T x, T y)
        {
            foreach (ListSortDescription sort in m_SortCollection)
            {
                object xValue = sort.PropertyDescriptor.GetValue(x);
                object yValue = sort.PropertyDescriptor.GetValue(y);
                int result = xValue == null ? (yValue == null ? 0 : -1) : (yValue == null ? 1 : ((IComparable)xValue).CompareTo(yValue));
                if (result != 0)
                    return sort.SortDirection == ListSortDirection.Ascending ? result : -result;
            }
            return 0;
        }
    }
}
