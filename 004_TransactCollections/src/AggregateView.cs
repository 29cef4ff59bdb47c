namespace Transact.Collections
{
    /// <summary>
    /// One group of an aggregate view: the items that share a value of the grouping field, and
    /// the running sum of the summed field over them.
    /// </summary>
    public class AggregateView<T>
    {
        private string m_AggregateField;
        private object m_FieldValue;
        private double m_SummedField;
        private BindingListView<T> m_AggregatedItems = new BindingListView<T>();

        public AggregateView(string aggField, object fieldValue, string aggSort)
        {
            m_AggregateField = aggField;
            m_FieldValue = fieldValue;
            // With a sort the group's items are kept in that order as they are added.
            if (!string.IsNullOrEmpty(aggSort))
            {
                m_AggregatedItems.SortedInserts = true;
                m_AggregatedItems.SortFields = aggSort;
            }
        }

        public string AggregateField
        {
            get { return m_AggregateField; }
        }

        public object FieldValue
        {
            get { return m_FieldValue; }
        }

        public double SummedField
        {
            get { return m_SummedField; }
            set { m_SummedField = value; }
        }

        public BindingListView<T> AggregatedItems
        {
            get { return m_AggregatedItems; }
        }

        public int Count
        {
            get { return m_AggregatedItems.Count; }
        }
    }
}
