/*
 * Checks BindingListView's sorting, filtering, lookups, aggregate views, change events and
 * serialization on a four-item list. Items adds d, a, c, b with groups B, A, B, A and quantities
 * 2, 5, 1, 3, and Names joins the names in list order, so each expected string spells out an order
 * traced from those values.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Transact.Collections;
using Transact.Utilities.Exceptions;
using Xunit;

namespace Transact.Tests
{
    [Serializable]
    public class Item
    {
        private int qty;
        public Item() { }
        public Item(string name, string group, int qty) { Name = name; Group = group; this.qty = qty; }
        public string Name { get; set; }
        public string Group { get; set; }
        public int Qty
        {
            get { return qty; }
            // Raising QtyChanged on each set is what the ItemChanged test watches the list react
            // to.
            set { qty = value; if (QtyChanged != null) QtyChanged(this, EventArgs.Empty); }
        }
        /// <summary>
        /// Keeps the event's delegate field, and with it any subscribers, out of binary
        /// serialization.
        /// </summary>
        [field: NonSerialized]
        public event EventHandler QtyChanged;
    }

    public class CollectionTests
    {
        static BindingListView<Item> Items()
        {
            BindingListView<Item> list = new BindingListView<Item>();
            list.Add(new Item("d", "B", 2));
            list.Add(new Item("a", "A", 5));
            list.Add(new Item("c", "B", 1));
            list.Add(new Item("b", "A", 3));
            return list;
        }

        static string Names(System.Collections.Generic.IEnumerable<Item> list)
        {
            return string.Concat(list.Select(i => i.Name));
        }

        static PropertyDescriptor Property(string name)
        {
            return TypeDescriptor.GetProperties(typeof(Item))[name];
        }

        [Fact]
        public void SortsByFieldsDirectionAndColumnHeader()
        {
            BindingListView<Item> list = Items();
            list.SortFields = "Group, Qty";
            // Group then Qty: A gives b (3), a (5), and B gives c (1), d (2).
            Assert.Equal("bacd", Names(list));
            list.SortDirection = ListSortDirection.Descending;
            // Descending applies to both fields: B before A, and the higher Qty first within each.
            Assert.Equal("dcab", Names(list));
            ((IBindingList)list).ApplySort(Property("Name"), ListSortDirection.Ascending);
            Assert.Equal("abcd", Names(list));
            ((IBindingList)list).RemoveSort();
            // Removing the sort restores the order the items were added in.
            Assert.Equal("dacb", Names(list));

            list.SortDirection = ListSortDirection.Ascending;
            list.SortFields = "Qty";
            list.SortedInserts = true;
            list.Add(new Item("e", "A", 4));
            // With SortedInserts on and the list sorted by Qty, e (4) goes between b (3) and a (5)
            // rather than at the end.
            Assert.Equal("cdbea", Names(list));
            Assert.Throws<TAException>(() => list.SortFields = "Qty, Colour");
            // A sort naming an unknown field throws and leaves the current order.
            Assert.Equal("cdbea", Names(list));
            list.SortedInserts = false;
            ((IBindingList)list).RemoveSort();
            // Removing the sort now puts e last, where it was added.
            Assert.Equal("dacbe", Names(list));
        }

        [Fact]
        public void FilterKeepsMatchesUntilRemoved()
        {
            BindingListView<Item> list = Items();
            ((IBindingListView)list).Filter = "Group = \"A\"";
            Assert.Equal("ab", Names(list));
            Assert.False(((IBindingList)list).AllowNew);
            ((IBindingListView)list).Filter = "Group = \"B\"";
            // The second filter works on the whole list, not on the items the first one kept.
            Assert.Equal("dc", Names(list));
            ((IBindingListView)list).RemoveFilter();
            Assert.Equal("dacb", Names(list));
        }

        [Fact]
        public void LooksUpAndRemovesByField()
        {
            BindingListView<Item> list = Items();
            // Find returns the position in insertion order d, a, c, b.
            Assert.Equal(2, ((IBindingList)list).Find(Property("Name"), "c"));
            Assert.True(list.Exists("Name", "b"));
            Assert.False(list.Exists("Name", "z"));
            Assert.Equal("a", list.GetFirstItem("Group", "A").Name);
            Assert.Equal("a", list.GetFirstItem("Group", SelectionCrit.NE, "B").Name);
            Assert.Null(list.GetFirstItem("Name", "z"));
            Assert.Equal("dc", Names(list.GetItemCollection("Group", "B")));
            Assert.Equal("ab", Names(list.GetItemCollection("Group", SelectionCrit.NE, "B")));
            // 3 is b's position; an absent value gives -1, while an unknown field throws.
            Assert.Equal(3, list.FindIndexOfItem("Name", "b"));
            Assert.Equal(-1, list.FindIndexOfItem("Name", "z"));
            Assert.Throws<TAException>(() => list.FindIndexOfItem("Colour", "red"));
            list.RemoveItems("Group", "B");
            Assert.Equal("ab", Names(list));
        }

        [Fact]
        public void AggregateViewGroupsAndSums()
        {
            BindingListView<Item> view = Items().CreateAggregateView("Group", "Qty", "Qty");
            BindingListView<AggregateView<Item>> groups = view.GetAggregateCollection(true);
            Assert.Equal(new object[] { "A", "B" }, groups.Select(g => g.FieldValue));
            // A sums 5 + 3 = 8 and B sums 2 + 1 = 3.
            Assert.Equal(new[] { 8.0, 3.0 }, groups.Select(g => g.SummedField));
            // The A group lists b before a, matching their Qty of 3 and 5.
            Assert.Equal("ba", Names(groups[0].AggregatedItems));
            view.SortFields = "Name";
            ((IBindingList)view).RemoveSort();
            Assert.Equal(new[] { 8.0, 3.0 }, groups.Select(g => g.SummedField));

            Assert.Equal("B", view.GetAggregateCollectionItems("FieldValue", SelectionCrit.EQ, "B").Single().FieldValue);
            Assert.Equal("A", view.GetAggregateCollectionItems("FieldValue", SelectionCrit.NE, "B").Single().FieldValue);

            TreeView tree = new TreeView();
            view.CreateAggViewTree(tree);
            Assert.Equal("Group(A)", tree.Nodes[0].Text);
            // The B group node holds c and d, with c, the lower Qty, first.
            Assert.Equal(2, tree.Nodes[1].Nodes.Count);
            Assert.Contains("-Name(c)", tree.Nodes[1].Nodes[0].Text);

            view.Remove(view.GetFirstItem("Name", "a"));
            // Removing a drops 5 from group A's sum, leaving 3.
            Assert.Equal(3.0, groups[0].SummedField);
            view.Remove(view.GetFirstItem("Name", "b"));
            // Removing b empties group A, and the empty group is gone.
            Assert.Equal("B", groups.Single().FieldValue);
            // Naming a field Item lacks throws in the constructor as well.
            Assert.Throws<TAException>(() => new BindingListView<Item>("Group", "", "Colour"));
        }

        [Fact]
        public void ItemChangeRaisesItemChangedWithIndex()
        {
            BindingListView<Item> list = Items();
            ListChangedEventArgs seen = null;
            list.ListChanged += (s, e) => seen = e;
            list[2].Qty = 9;
            Assert.Equal(ListChangedType.ItemChanged, seen.ListChangedType);
            // NewIndex is the changed item's position, 2 for c.
            Assert.Equal(2, seen.NewIndex);

            // An item a filter drops is no longer watched, and one put back is watched once.
            Item d = list[0];
            ((IBindingListView)list).Filter = "Group = \"A\"";
            int changes = 0;
            list.ListChanged += (s, e) => changes++;
            // d is filtered out, so its change raises nothing.
            d.Qty = 7;
            Assert.Equal(0, changes);
            ((IBindingListView)list).RemoveFilter();
            changes = 0;
            d.Qty = 8;
            // After the filter is removed, one change raises exactly one event, so d is not
            // watched twice.
            Assert.Equal(1, changes);
        }

        [Fact]
        public void SerializedListsComeBack()
        {
            BindingListView<Item> list = Items();
            byte[] bytes = list.SerializeList();
            Assert.Equal("dacb", Names(BindingListView<Item>.DeSerializeList(bytes)));
            Assert.Equal("dacb", Names(BindingListView<Item>.DeSerializeList(new MemoryStream(bytes))));
            string file = Path.GetTempFileName();
            File.WriteAllBytes(file, bytes);
            using (FileStream stream = File.OpenRead(file))
                Assert.Equal("dacb", Names(BindingListView<Item>.DeSerializeList(stream)));
            BindingListView<Item> fromXml = BindingListView<Item>.DeSerializeXML(list.SerializeToXML());
            Assert.Equal("dacb", Names(fromXml));
            // Qty survives the XML round trip; a is second in the list, with 5.
            Assert.Equal(5, fromXml[1].Qty);

            byte[] empty = new BindingListView<Item>().SerializeList();
            // An empty list comes back empty through both binary and XML.
            Assert.Empty(BindingListView<Item>.DeSerializeList(empty));
            Assert.Empty(BindingListView<Item>.DeSerializeXML(new BindingListView<Item>().SerializeToXML()));
        }
    }
}
