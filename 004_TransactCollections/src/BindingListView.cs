using System;
using System.ComponentModel;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows.Forms;
using System.IO;
using System.Xml.Serialization;
using Transact.Utilities.Exceptions;
using Transact.Utilities.Serialize;

namespace Transact.Collections
{
    /// <summary>
    /// Describes a binding list with sortable and filterable poperties
    /// </summary>
    public class BindingListView<T> : BindingList<T>, IBindingListView, IRaiseItemChangedEvents
    {
        private SortComparer<T> m_Sortcomparer;
        private bool m_Sorted = false;
        private bool m_Filtered = false;
        private string m_FilterString = string.Empty;
        private string m_SortFields = string.Empty; 
        private bool m_SortedInserts =false;
        private string m_AggField=string.Empty;
        private string m_AggSort=string.Empty;
        private string m_SummedField=string.Empty;
        private ListSortDirection m_SortDirection = ListSortDirection.Ascending;
        private PropertyDescriptor m_SortProperty = null;
        private ListSortDescriptionCollection m_SortDescriptions = new ListSortDescriptionCollection();
        private BindingListView<AggregateView<T>> m_InternalAggrigateView;
        private PropertyDescriptor m_PropertySummedField;
        private PropertyDescriptor m_PropertyAggField;
        private List<T> m_OriginalCollection = new List<T>();
        private PropertyDescriptorCollection m_PropertyCollection= null;
        private object m_MapLocker;
        


        /// <summary>
        /// Initializes a new instance of the BindingListView class.
        /// </summary>
        public BindingListView() 
        {
            m_PropertyCollection = TypeDescriptor.GetProperties(typeof(T));
            m_Sortcomparer = new SortComparer<T>(m_SortDescriptions);
            m_MapLocker = new object();
            
        }

        /// <summary>
        /// Initializes a new instance of the BindingListView class.
        /// </summary>
        public BindingListView(List<T> list) : base(list)
        {
            m_PropertyCollection = TypeDescriptor.GetProperties(typeof(T));
            m_Sortcomparer = new SortComparer<T>(m_SortDescriptions);
            m_MapLocker = new object();

        } 
 
        /// <summary>
        /// intializes a aggregetable view
        /// </summary>
        public BindingListView(string aggField, string aggSort)
        {
            m_AggField = aggField;
            m_AggSort = aggSort;
            m_MapLocker = new object();
            // The inner group list is itself a BindingListView, and each group's FieldValue is the
            // value that groups share.
            m_InternalAggrigateView = new BindingListView<AggregateView<T>>();
            if (!string.IsNullOrEmpty(aggSort))
            {
                // When a group sort is given, new groups are placed by FieldValue as they are
                // added.
                m_InternalAggrigateView.SortedInserts = true;
                m_InternalAggrigateView.SortFields = "FieldValue";
            }
            m_PropertyCollection = TypeDescriptor.GetProperties(typeof(T));
            // An unknown grouping field throws here so that InsertItem never has to check for it.
            m_PropertyAggField = m_PropertyCollection.Find(m_AggField, false);
            if (m_PropertyAggField == null)
                throw new TAException("AggField Property: " + m_AggField + " Not In Object");
        }
        /// <summary>
        /// intializes a aggregetable view
        /// </summary>
        public BindingListView(string aggField, string aggSort, string summedField)
        {
            m_AggField = aggField;
            m_AggSort = aggSort;
            m_SummedField = summedField;
            m_MapLocker = new object();
            m_InternalAggrigateView = new BindingListView<AggregateView<T>>();
            if (!string.IsNullOrEmpty(aggSort))
            {
                m_InternalAggrigateView.SortedInserts = true;
                m_InternalAggrigateView.SortFields = "FieldValue";
            }
            m_PropertyCollection = TypeDescriptor.GetProperties(typeof(T));
            if (!string.IsNullOrEmpty(m_AggField))
            {
                m_PropertyAggField = m_PropertyCollection.Find(m_AggField, false);
                if (m_PropertyAggField == null)
                    throw new TAException("AggField Property: " + m_AggField + " Not In Object");
            }
            else
            {
                throw new TAException("AggField Can Not Be Empty Or Null");
            }
             // This overload requires a summed field as well; use the two-argument constructor for
             // grouping without totals.
             if (!string.IsNullOrEmpty(m_SummedField))
            {
                m_PropertySummedField = m_PropertyCollection.Find(m_SummedField, false);
                if (m_PropertySummedField == null)
                    throw new TAException("SummedField Property: " + m_SummedField + " Not In Object");
            }
            else
            {
                throw new TAException("SummedField Can Not Be Empty Or Null");
            }
        }


        /// <summary>
        /// Retrieves the AggregateField member of the object
        /// </summary>
        public PropertyDescriptor PropertyAggField
        {
            get { return m_PropertyAggField; }
        }
         /// <summary>
        /// Gets and sets the comma deliminated sort text allows serterd column header sort
        /// </summary>
        public string SortFields
        {
            get { return m_SortFields; }
            set { 
                m_SortFields = value;
                SetSortInfo();
            }
        }
       
        /// <summary>
        /// Tells the collection to do sort on insert
        /// </summary>
        public bool SortedInserts
        {
            get { return m_SortedInserts; }
            set { m_SortedInserts = value; }
        }

        /// <summary>
        /// Gets or sets the direction the BindingList is sorted.
        /// </summary>
        public ListSortDirection SortDirection
        {
            get { return m_SortDirection; }
            set { 
               m_SortDirection = value ;
               // Changing the direction re-sorts only when sort fields were set through
               // SortFields, not for a column-header sort.
               if(!string.IsNullOrEmpty(m_SortFields))
                SetSortInfo();
            }
        }

        /// <summary>
        /// Gets a value indicating whether the list supports searching.
        /// </summary>
        protected override bool SupportsSearchingCore
        {
            get { return true; }
        }

        /// <summary>
        /// Gets a value indicating whether the list supports sorting.
        /// </summary>
        protected override bool SupportsSortingCore
        {
            get { return true; }
        }
	

        /// <summary>
        /// Gets a value indicating whether the list is sorted.
        /// </summary>
        protected override bool IsSortedCore
        {
            get { return m_Sorted; }
        }

        /// <summary>
        /// Gets the direction of the sort.
        /// </summary>
        protected override ListSortDirection SortDirectionCore
        {
            get { return m_SortDirection; }
        }
	

        /// <summary>
        /// Gets the property descriptor that is used for sorting the list if sorting is 
        /// implemented in a derived class; otherwise, returns null
        /// </summary>
        protected override PropertyDescriptor SortPropertyCore
        {
            get { return m_SortProperty; }
        }

        /// <summary>
        /// Sorts the items of the list using a specified System.ComponentModel.ListSortDescriptionCollection.
        /// </summary>

        void System.ComponentModel.IBindingListView.ApplySort(System.ComponentModel.ListSortDescriptionCollection sorts)
        {
            // Clearing the single sort property makes SortPropertyCore report null when several
            // keys are in use.
            m_SortProperty = null;
            m_SortDescriptions = sorts;
            ApplySortInternal(new SortComparer<T>(sorts));
            
        }

        /// <summary>
        /// Gets or sets the filter to be used to exclude items from the collection of 
        /// items returned by the data source.
        /// </summary>
        string System.ComponentModel.IBindingListView.Filter
        {
            get { return m_FilterString; }
            set 
            { 
                m_FilterString = value;
                // Setting an empty or null filter stores it but leaves the items as they are;
                // RemoveFilter restores them.
                if(!string.IsNullOrEmpty(m_FilterString))
                    UpdateFilter();
            }
        }

        /// <summary>
        /// Removes the current filter applied to the DataSource.
        /// </summary>
        void System.ComponentModel.IBindingListView.RemoveFilter()
        {
           
            // Removing a filter also drops any sort, because the snapshot holds the pre-sort,
            // pre-filter order.
            if (!m_Filtered) return;

            m_FilterString = null;
            m_Filtered = false;
            m_Sorted = false;
            m_SortDescriptions = null;
            m_SortProperty = null;

            // Items are restored from the snapshot, which follows the items added and removed
            // while sorted or filtered.
            Clear();

            lock (m_MapLocker)
            {
                foreach (T item in m_OriginalCollection)
                {
                    Add(item);
                }

                m_OriginalCollection.Clear();
            }
            m_Filtered = false;
        }

        /// <summary>
        /// Gets the collection of sort descriptions currently applied to the data source.
        /// </summary>
        System.ComponentModel.ListSortDescriptionCollection System.ComponentModel.IBindingListView.SortDescriptions
        {
            get { return m_SortDescriptions; }
        }

        /// <summary>
        /// Gets whether you can sort by more than one property.
        /// </summary>
        bool System.ComponentModel.IBindingListView.SupportsAdvancedSorting
        {
            get { return true; }
        }
	

        /// <summary>
        /// Gets a value indicating whether you can set the   Overload:System.ComponentModel.IBindingListView.Filter property.
        /// </summary>
        bool System.ComponentModel.IBindingListView.SupportsFiltering
        {
            get { return true; }
        }

        /// <summary>
        /// Gets a value indicating whether you can add items to the list using the overload: 
        /// System.ComponentModel.IBindingList.AddNew method.
        /// </summary>
        bool System.ComponentModel.IBindingList.AllowNew
        {
            get { return !m_Filtered; }
        }

        /// <summary>
        /// Gets a value indicating whether you can remove items from the list, using the 
        /// Overload:System.ComponentModel.IBindingList.Remove method
        /// and the Overload:System.ComponentModel.IBindingList.RemoveAt method.
        /// </summary>
        bool System.ComponentModel.IBindingList.AllowRemove
        {
            get { return !m_Filtered; }
        }

        #region Internal Methods

        /// <summary>
        /// Sets Sort The using SortField a Comma Delimated List
        /// </summary>
        private void SetSortInfo()
        {
             int i=0;
            // Each comma-separated name becomes one sort key, all in the same direction; "Name,
            // Date" sorts by Name and then by Date.
            string[] props = m_SortFields.Split(',');
            if (props.Length > 0)
            {
                ListSortDescription[] sortarray = new ListSortDescription[props.Length];

                foreach (string prop in props)
                {
                    PropertyDescriptor property = m_PropertyCollection.Find(prop.Trim(), false);
                    // An unknown name throws before any sort is applied, leaving the current order
                    // and descriptions unchanged.
                    if(property == null)
                        throw new TAException("Field: " + prop.Trim()+ " Not Contained in Container.");
                    ListSortDescription sortDesc = new ListSortDescription(property, m_SortDirection);
                    sortarray[i] = sortDesc;
                    i++;
                }
                ListSortDescriptionCollection sorts = new ListSortDescriptionCollection(sortarray);
                m_SortDescriptions = sorts;
                ApplySortInternal(new SortComparer<T>(sorts));
            }
               
        }
        #endregion
        #region Framework Overloads
        /// <summary>
        /// Searches the list for an item that has the specified property descriptor with the specified value.
        /// </summary>
        /// <param name="property">
        /// The  System.ComponentModel.PropertyDescriptor to search for.
        /// </param>
        /// <param name="key">
        /// The value of property to match.
        /// </param>
        /// <returns>
        /// The index of the list item that has the specified property descriptor with the specified value.
        /// </returns>
        protected override int FindCore(PropertyDescriptor property, object key)
        {
            List<T> list = null;
           
            T found = default(T);
            lock (m_MapLocker)
            {
                list = this.Items as List<T>;
                // The first match wins, and an item whose property is null throws on Equals.
                found = list.Find(s =>
                       { object pobj = property.GetValue(s); return pobj.Equals(key); });
            }
            // For value types found is never null, so a miss on a default value returns the index
            // of the first default item.
            if (found != null)
                return list.IndexOf(found);
            return -1;
        }

        /// <summary>
        /// Sorts the items using the specified property and direction.
        /// </summary>
        /// <param name="property">
        /// One of the  System.ComponentModel.PropertyDescriptor values.
        /// </param>
        /// <param name="direction">
        /// One of the 
        /// System.ComponentModel.ListSortDirection values.
        /// </param>        
        protected override void ApplySortCore(PropertyDescriptor property, ListSortDirection direction)
        {
            m_SortDirection = direction;
            m_SortProperty = property;
            SortComparer<T> comparer = new SortComparer<T>(property, direction);
            ApplySortInternal(comparer);
        }

        /// <summary>
        /// Applies a sort to the BindingListView using a SortComparer
        /// </summary>
        /// <param name="comparer">
        /// The Sort COmparer to use
        /// </param>
        private void ApplySortInternal(SortComparer<T> comparer)
        {
            List<T> list;
            lock (m_MapLocker)
            {
                // Every sort path ends here, so the comparer kept here is the one later reused by
                // sorted inserts.
                m_Sortcomparer = comparer;

                // The first sort or filter snapshots the current items so RemoveSort and
                // RemoveFilter can restore them; later calls keep that first snapshot rather than
                // taking a new one.
                if (m_OriginalCollection.Count == 0)
                {
                    m_OriginalCollection.AddRange(this);
                }

                // Items is the list passed to the base constructor, or the base default one; if it
                // is not a List<T>, the method returns without sorting and without raising Reset.
                list = this.Items as List<T>;
                if (list == null)
                    return;
                    list.Sort(m_Sortcomparer);
                    m_Sorted = true;
            }

            // A single Reset tells bound controls to reread the whole list after the in-place
            // sort, because no per-item events are raised by List.Sort.
            if (this.Count > 0)
                OnListChanged(new ListChangedEventArgs(ListChangedType.Reset, -1));
        }

        /// <summary>
        /// Removes any sort applied with ApplySortCore.
        /// </summary>
        protected override void RemoveSortCore()
        {
            // Only a sorted list holds a snapshot to restore; an unsorted list is left untouched.
            if (!m_Sorted) return;
            // Clear and the re-adds go through the overridden ClearItems and InsertItem, so change
            // handlers and aggregate groups are rebuilt as items come back.
            this.Clear();
            lock (m_MapLocker)
            {
                foreach (T item in m_OriginalCollection)
                {
                    Add(item);
                }

                // Emptying the snapshot lets the next sort or filter take a fresh one.
                m_OriginalCollection.Clear();
            }
            m_SortProperty = null;
            m_SortDescriptions = null;
            m_Sorted = false;
        }

        /// <summary>
        /// Update the filtered list
        /// </summary>
        protected virtual void UpdateFilter()
        {
            // The flag is set before parsing, so AllowNew and AllowRemove report false even if
            // parsing then throws.
            m_Filtered = true;

            //Filter must be in the form 'PropertyName = "PropertyValue"'. 
            int pos = m_FilterString.IndexOf('=');
            // The text before the first '=' is the property name and the rest is the value; for
            // Status = "Open" this gives prop "Status" and value "\"Open\"".
            string prop = m_FilterString.Substring(0, pos).Trim();
            string value = m_FilterString.Substring(pos + 1, m_FilterString.Length - pos - 1).Trim();

            //Remove any extra whitespace and then the double quotes surrounding value. 
            value = value.Substring(1, value.Length - 2);


            // Find is case-sensitive here, so the filter property name must match the member's
            // casing exactly.
            PropertyDescriptor property =  m_PropertyCollection.Find(prop, false);

            // Taking the snapshot before narrowing is what lets RemoveFilter restore items that
            // the filter drops.
            if (m_OriginalCollection.Count == 0)
            {
                m_OriginalCollection.AddRange(this);
            }
             
            if (property == null)
                throw new TAException("Field: " + prop + " Not Contained in Container.");

            List<T> tempList;
            lock (m_MapLocker)
            {
                // Each filter starts from the snapshot of all items, not from the items an earlier
                // filter left; the loop walks a copy of it.
                tempList = new List<T>(m_OriginalCollection);
                Clear();

                foreach (T item in tempList)
                {
                    object boundObject = property.GetValue(item);
                    // Matching is by the value's ToString text, so "5" matches an int 5, and an
                    // item whose value is null throws here.
                    if (boundObject.ToString() == value)
                    {
                        Add(item);
                    }
                }
            }
            // The snapshot is in the order before any sort, so a sort in effect is applied again.
            if (m_Sorted)
                ApplySortInternal(m_Sortcomparer);
        }

        #endregion

        #region New Methods

        
        /// <summary>
        /// Updates eventhandler for propertyChangedSupport
        /// </summary>
        private void PropChangedSupport(T item)
        {
            foreach (PropertyDescriptor prop in m_PropertyCollection)
            {
                if (prop.SupportsChangeEvents)
                {
                    prop.AddValueChanged(item, OnItemChanged);
                }
            }
        }
        /// <summary>
        /// Inserts an item into the BindingList at the specified index.
        /// </summary>
        /// <param name="index">
        /// The index to insert the item at.
        /// </param>
        /// <param name="item">
        /// The item to insert at the specified index.
        /// </param>
        protected override void InsertItem(int index, T item)
        {
            // Null items are dropped without adding anything, so Add(null) leaves Count unchanged.
            if (item == null)
            {
                return;
            }

            try
            {
                // Change handlers are attached before insertion so edits to the item raise
                // ItemChanged on this list.
                PropChangedSupport(item);
                lock (m_MapLocker)
                {
                    base.InsertItem(index, item);
                    // While a sort or filter holds a snapshot, items added to the list join it, so
                    // removing the sort or filter keeps them.
                    if (m_OriginalCollection.Count > 0 && !m_OriginalCollection.Contains(item))
                        m_OriginalCollection.Add(item);
                }

                // With sorted inserts the whole list is re-sorted after each add, so the item does
                // not stay at the index it was given.
                if (m_SortedInserts)
                {
                    ApplySortInternal(m_Sortcomparer);
                }
                if (m_PropertyAggField != null)
                {
                    // Values that cannot be converted to double count as 0 in the group total
                    // rather than failing the add.
                    double summed = 0;
                    if (this.m_PropertySummedField != null)
                    {
                        try
                        {
                            summed = Convert.ToDouble(m_PropertySummedField.GetValue(item));
                        }
                        catch
                        {
                            summed = 0;
                        }
                    }
                    object propValue = m_PropertyAggField.GetValue(item);
                    // A new group is created on the first item with this field value; later items
                    // add to its total and item list.
                    if (!m_InternalAggrigateView.Exists("FieldValue", propValue))
                    {
                        AggregateView<T> newAggView = new AggregateView<T>(m_AggField, propValue, m_AggSort);
                        newAggView.SummedField = summed;
                        newAggView.AggregatedItems.Add(item);
                        m_InternalAggrigateView.Add(newAggView);
                    }
                    else
                    {
                        m_InternalAggrigateView.GetFirstItem("FieldValue", propValue).SummedField += summed;
                        m_InternalAggrigateView.GetFirstItem("FieldValue", propValue).AggregatedItems.Add(item);
                    }
                }
             }
            catch (SystemException ex)
            {
                // Only SystemException is wrapped; other exceptions, such as TAException from a
                // sort, propagate unchanged.
                throw new TAException(ex.Message);
            }
        }
        /// <summary>
        /// Removes EventHandle from item being Removed
        /// </summary>
        protected internal void RemoveItemExtracted(T item)
        {
            foreach (PropertyDescriptor prop in m_PropertyCollection)
            {
                if (prop.SupportsChangeEvents)
                {
                    prop.RemoveValueChanged(item, OnItemChanged);
                }
            }
        }
         /// <summary>
        /// Overloads the BindingList.
        /// 
        /// Removes the element at the specified index of the List.
        /// </summary>
        /// <param name="index">
        /// The zero-based index of the element to remove.
        /// </param>  
        protected override void RemoveItem(int index)
        {
            // The item is read before removal because it is needed afterwards to detach handlers
            // and update its group.
            T item = this.Items[index];
            RemoveItemExtracted(item);

            lock (m_MapLocker)
            {
                base.RemoveItem(index);
                m_OriginalCollection.Remove(item);
            }

            RemoveFromAggrigateView(item);
             
        }
        /// <summary>
        /// Clearing, also by a sort or filter, detaches each item's change handlers and takes it
        /// out of its aggregate group, as RemoveItem does.
        /// </summary>
        protected override void ClearItems()
        {
            foreach (T item in this.Items)
            {
                RemoveItemExtracted(item);
                RemoveFromAggrigateView(item);
            }
            base.ClearItems();
        }
        /// <summary>
        /// Reinforces support for ObjectChanged Event
        /// </summary>
        private void OnItemChanged(object sender, EventArgs args)
        {
            if (sender == null || args == null) return;

            // IndexOf gives -1 if the item is no longer in this list, and the event is still
            // raised with that index.
            int index = this.Items.IndexOf((T)sender);
            OnListChanged(new ListChangedEventArgs(ListChangedType.ItemChanged, index));
        }

        /// <summary>
        /// Gets a value indicating whether item changed events are raised.
        /// </summary>
        bool System.ComponentModel.IRaiseItemChangedEvents.RaisesItemChangedEvents
        {
            get { return true; }
        }
	
        /// <summary>
        /// Removes item from Aggregate View, remove empty Aggregates
        /// </summary>
        /// <param name="item">the item being removed</param>
        private void RemoveFromAggrigateView(T item)
        {
            if (m_PropertyAggField == null) return;
            double summed = 0;
            if (m_PropertySummedField != null)
            {
                try
                {
                    summed = Convert.ToDouble(m_PropertySummedField.GetValue(item));
                }
                catch
                {
                    summed = 0;
                }
            }
            object propValue = m_PropertyAggField.GetValue(item);

            // The group total is reduced by the item's current summed value, so if that value
            // changed after insertion the total drifts.
            if (m_InternalAggrigateView.Exists("FieldValue", propValue))
            {
                m_InternalAggrigateView.GetFirstItem("FieldValue",propValue).AggregatedItems.Remove(item);
                m_InternalAggrigateView.GetFirstItem("FieldValue",propValue).SummedField -= summed;
                // A group left with no items is removed so the group list holds only groups that
                // still have members.
                if (m_InternalAggrigateView.GetFirstItem("FieldValue", propValue).Count == 0)
                {
                    m_InternalAggrigateView.RemoveItems("FieldValue", propValue);
                }
                
            }
        }
        /// <summary>
        /// Creates a new object using the default constructor
        /// </summary>
        /// <returns> new T object</returns>
        public T InternalCreateNewObject()
        {
            System.Reflection.ConstructorInfo Info = typeof(T).GetConstructor(Type.EmptyTypes);
            if (Info != null)
            {
                return (T)Info.Invoke(null);
            }
            else
            {
                throw new TAException("Class Must");
            }
        }
        /// <summary>
        /// Retrives First Instance of an item in the collection by Field & Key Using
        /// EQ as a selection criteria
        /// </summary>
        public T GetFirstItem(string Field, object key)
        {
            return GetFirstItem(Field,SelectionCrit.EQ, key);
        }
        /// <summary>
        /// Retrieves first instance of an item in the collection by Field & key
        /// using specific selection crtieria
        /// </summary>       
        public T GetFirstItem(string Field, SelectionCrit selectType, object key)
        {
            lock (m_MapLocker)
            {
                for (int i = 0; i < this.Count; i++)
                {
                    T item = this[i];
                    // Lookup here ignores case, unlike Exists and RemoveItems, which are
                    // case-sensitive.
                    PropertyDescriptor propDescriptor = m_PropertyCollection.Find(Field, true);
                    if (propDescriptor == null) throw new Exception("Property: " + Field + " Not In Object.");
                    switch (selectType)
                    {
                        case SelectionCrit.EQ:
                            // A null property value throws instead of being skipped.
                            if (propDescriptor.GetValue(item).Equals(key))
                            {
                                return item;
                            }
                            break;
                        case SelectionCrit.NE:
                            if (!propDescriptor.GetValue(item).Equals(key))
                            {
                                return item;
                            }
                            break;
                    }
                }

                return default(T);
            }
        }
        /// <summary>
        /// Checks for existance of an item within a collection
        /// </summary>
        public bool Exists(string Field, object key)
        {
            T found = default(T);

            PropertyDescriptor propDesc = m_PropertyCollection.Find(Field, false);
            if(propDesc == null) throw new Exception("Property: " + Field + " Not In Object.");
            List<T> list;
            lock (m_MapLocker)
            {
                //use the List<T>.Find() function here, return true if found
                list = this.Items as List<T>;
                found = list.Find(s =>
                { object pobj = propDesc.GetValue(s); return pobj.Equals(key); });
            }
            // For a reference type T, a null result means no match; for value types found is never
            // null.
            return found != null;
        }
        /// <summary>
        /// Removes items based on a field/ key combo useful for Aggregate Views
        /// </summary>
        public void RemoveItems(string Field, object key)
        {
            lock (m_MapLocker)
            {
                for (int i = 0; i < this.Count; i++)
                {
                    T item = this[i];
                    PropertyDescriptor propDescriptor = m_PropertyCollection.Find(Field, false);
                    if (propDescriptor == null) throw new TAException("Property: " + Field + " Not In Object");
                    // After each removal the scan restarts recursively, so every matching item is
                    // removed at the cost of one recursion level per match.
                    if (propDescriptor.GetValue(item).Equals(key))
                    {
                        this.Remove(item);
                        RemoveItems(Field, key);

                    }

                }
            }   
        }

        
        /// <summary>
        /// Retrieves collection of items in the binding list selection crit
        /// is EQ
        /// </summary>
        public BindingListView<T> GetItemCollection(string field, object key)
        {
            return GetItemCollection(field, SelectionCrit.EQ, key);
        } 

        public BindingListView<T> GetItemCollection(string field, SelectionCrit selectionCrit, object key)
        {
            lock (m_MapLocker)
            {
                BindingListView<T> listItemView = new BindingListView<T>();
                for (int i = 0; i < this.Count; i++)
                {
                    T item = this[i];
                    PropertyDescriptor propDesc = m_PropertyCollection.Find(field, false);
                    if(propDesc == null) throw new TAException("Property: " + field + " Not In Object");
                    switch (selectionCrit)
                    {
                        case SelectionCrit.EQ:
                            if (propDesc.GetValue(item).Equals(key))
                            {
                                listItemView.Add(item);
                            }
                            break;
                        case SelectionCrit.NE:
                            if (!propDesc.GetValue(item).Equals(key))
                            {
                                listItemView.Add(item);
                            }
                            break;
                    }
                }
                return listItemView;
            }
        }

        /// <summary>
        /// Create Aggregate view and Summargurate it
        /// </summary>
        public BindingListView<T> CreateAggregateView(string field, string sortFields, string summedField)
        {
            BindingListView<T> list = null;
            lock (m_MapLocker)
            {
                // Items are copied into a new grouped list; it shares item references with this
                // list, and its groups are built through InsertItem.
                list = new BindingListView<T>(field, sortFields, summedField);

                for (int i = 0; i < this.Count; i++)
                {
                    list.Add(this[i]);
                }
            }
            return list;
        }
        
        /// <summary>
        /// Creates Aggregate View Without Summing
        /// </summary>
        public BindingListView<T> CreateAggregateView(string field, string sortFields)
        {
            
            lock (m_MapLocker)
            {
                BindingListView<T> list = new BindingListView<T>(field, sortFields);

                for (int i = 0; i < this.Count; i++)
                {
                    list.Add(this[i]);
                }
                return list;
            }
        }
        /// <summary>
        /// Revives Aggregate Collection view with or without sorting
        /// </summary>
        public BindingListView<AggregateView<T>> GetAggregateCollection(bool sorted)
        {
            if (sorted)
            {
                // Setting SortFields sorts the shared group list in place, so the order persists
                // for later callers.
                m_InternalAggrigateView.SortFields = "FieldValue";
            }
            return m_InternalAggrigateView;
        }
                 
        /// <summary>
        /// Retrieves an Agrregate view on the internal Aggregate view
        /// </summary>       

        public BindingListView<AggregateView<T>> GetAggregateCollectionItems(string field, SelectionCrit selCrit, object value)
        {

            if (m_InternalAggrigateView != null)
            {
                PropertyDescriptor property = TypeDescriptor.GetProperties(typeof(AggregateView<T>))[field];
                if (property == null)
                    throw new TAException("Property: " + field + " Not In Object");

                // The filtered copy groups the groups by the chosen field, so the field must exist
                // on AggregateView<T> or the constructor throws.
                BindingListView<AggregateView<T>> list = new BindingListView<AggregateView<T>>(field, field);
                
                foreach (AggregateView<T> item in m_InternalAggrigateView)
                {
                    switch (selCrit)
                    {
                        case SelectionCrit.EQ:
                            if (property.GetValue(item).Equals(value))
                                list.Add(item);
                            break;
                        case SelectionCrit.NE:
                            if (!property.GetValue(item).Equals(value))
                                list.Add(item);
                            break;
                    }
                }

                list.SortFields = "FieldValue";

                return list;
            }
            else
            {
                throw new TAException("No Internal Aggregate View");
            }
        }
        /// <summary>
        /// Finds Index of items with given field / key 
        /// </summary>
        public int FindIndexOfItem(string field, object key)
        {
            lock (m_MapLocker)
            {
                PropertyDescriptor property = m_PropertyCollection.Find(field, false);
                if (property != null)
                    return FindCore(property, key);
                else
                    throw new TAException("Property: " + field + " Not In Object");
            }
        }

        #endregion

        #region Construction Aid
        /// <summary>
        /// Constructs Collection from binary Array
        /// </summary>
        public static BindingListView<T> DeSerializeList(byte[] source)
        {
            // An empty array yields an empty list without calling the deserializer.
            if(source.Length > 0)
                return new BindingListView<T>((List<T>)Serializers.DeSerialize(source));
            else
                return new BindingListView<T>();
        }
        /// <summary>
        /// Construct Collection from stream
        /// </summary>
        public static BindingListView<T> DeSerializeList(System.IO.Stream stream)
        {
            // A MemoryStream is read whole, any other stream from its position to its end; an
            // empty stream returns an empty list.
            System.IO.MemoryStream memory = stream as System.IO.MemoryStream;
            if (memory == null)
                stream.CopyTo(memory = new System.IO.MemoryStream());
            if (memory.Length > 0)
                return new BindingListView<T>((List<T>)Serializers.DeSerialize(memory.ToArray()));
            else
                return new BindingListView<T>();
        }
        /// <summary>
        /// Constructs aggregate collection from binary array
        /// </summary>
        public static BindingListView<T> DeSerializeList(byte[] source, string aggField, string aggSort,string summedField)
        {
            BindingListView<T> list = new BindingListView<T>(aggField, aggSort, summedField);
            try
            {
                // Items pass through a temporary list and are added one by one so that the grouped
                // list builds its groups.
                BindingListView<T> tempList = new BindingListView<T>((List<T>)Serializers.DeSerialize(source));
                foreach (T item in tempList)
                {
                    list.Add(item);
                }
            }
            catch (Exception ex)
            {
                throw new TAException(ex.Message + ":" + ex.Source);
            }
            return list;

        }
        /// <summary>
        /// Performs a binary serialize on the Class
        /// </summary>
        public byte[] SerializeList()
        {
            List<T> list = null;
            lock (m_MapLocker)
            {
                // An empty list serializes to a zero-length array, which DeSerializeList(byte[])
                // reads back as an empty list.
                if (this.Items.Count > 0)
                {
                    list = (this.Items as List<T>);
                    return Serializers.Serialize(list);
                }
            }
            return new byte[0];
        }
               

        /// <summary>
        /// Serializes to XML/ATOM Representation
        /// </summary>
        public string SerializeToXML()
        {
            List<T> list=null;
            lock (m_MapLocker)
            {
                list = (this.Items as List<T>);
            }
            return Serializers.SerializeToXML(list);
        }

        /// <summary>
        /// DeSerializes Atom/xml feed, shoud return valid XML Result
        /// rooted on the objects type
        /// </summary>
        public static BindingListView<T> DeSerializeXML(string xml)
        {
            List<T> blvList = Serializers.DeSerializeXML(typeof(List<T>), xml) as List<T>;
                                    
            return new BindingListView<T>(blvList);
        }
        /// <summary>
        /// Debugging support fills in a treeview based on aggregate collection
        /// Using (Enumerable) ToString for the item Descriptions
        /// </summary>
        public void CreateAggViewTree(TreeView view)
        {
            lock (m_MapLocker)
            {
                view.Nodes.Clear();
                if (m_InternalAggrigateView != null)
                {
                    foreach (AggregateView<T> item in m_InternalAggrigateView)
                    {
                        // Each top-level node shows the group field and value, for example
                        // Status(Open), and Tag holds the group.
                        TreeNode node = new TreeNode(item.AggregateField + "(" + Convert.ToString(item.FieldValue) + ")");
                        node.Tag = item;
                        foreach (T aggItem in item.AggregatedItems)
                        {
                            string desc = "";
                            foreach (PropertyDescriptor prop in m_PropertyCollection)
                            {
                                // The grouping field is left out of child descriptions because it
                                // already appears in the parent node.
                                if (prop != m_PropertyAggField)
                                {
                                    desc += "-" + prop.DisplayName + "(" + Convert.ToString(prop.GetValue(aggItem)) + ")";
                                }
                            }
                            TreeNode subNode = new TreeNode(desc);
                            subNode.Tag = aggItem;
                            node.Nodes.Add(subNode);
                        }
                        view.Nodes.Add(node);
                    }
                }
            }
            
        }
        public BindingListView<T> CreateAggViewTree(TreeView view, string aggField, string aggSort)
        {
            BindingListView<T> aggView = CreateAggregateView(aggField, aggSort);
            // Setting SortFields below re-sorts at once, and sorted inserts keep later adds in
            // that order.
            aggView.SortedInserts = true;
            aggView.SortFields = aggSort;
            aggView.CreateAggViewTree(view);
            return aggView;
        }
       /// <summary>
        /// Adds all items of another collection to this collection.
        /// </summary>
        /// <param name="copyFrom">collection to copy the items from</param>
        public void AddCollection(BindingListView<T> copyFrom)
        {
            lock (m_MapLocker)
            {
                foreach (T row in copyFrom)
                {
                    this.Add(row);
                }
            }
        }
        /// <summary>
        /// Adds a item and returns it
        /// </summary>
        /// <param name="newItem">item to be added</param>
        /// <returns>the added item</returns>
        public T ReferencedAdd(T newItem) 
        {
            lock (m_MapLocker)
            {
                this.Add(newItem);
            }
            return newItem;
        }
        /// <summary>
        /// Adds a item and returns its position
        /// </summary>
        /// <param name="newItem">item to be added</param>
        /// <returns>position in collection</returns>
        public int IndexedAdd(T newItem)
        {
            lock (m_MapLocker)
            {
                this.Add(newItem);
            }
            // The position is looked up after the add because a sorted insert can move the item.
            return this.IndexOf(newItem);
        }       
        
        #endregion
       
    }
    /// <summary>
    /// Sorting Types for List View
    /// </summary>
    public enum SelectionCrit { EQ, NE }
}
