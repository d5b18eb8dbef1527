/*
 * A BindingList that can be sorted by any property and searched by property value. Sorting uses a
 * custom comparison registered for the property name if there is one, otherwise IComparable,
 * otherwise the ToString text. It rewrites the items in place and then raises a single Reset. The
 * chosen property and direction are kept so that a row committed after AddNew can be sorted into
 * place. RemoveSort clears only the property, which is what IsSortedCore checks.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Reflection;

namespace LoRa_IND_DeviceImporter
{
    public class SortableList<T> : BindingList<T>
    {
        ListSortDirection sortDirectionValue;
        PropertyDescriptor sortPropertyValue;
        Dictionary<string, Comparison<T>> _customComparisons = new Dictionary<string, Comparison<T>>();

        public SortableList()
        { }

        public SortableList(IList<T> list) : base(list)
        { }

        int addNewIndex = -1;   // the row AddNew made; Mono's CurrencyManager calls EndNew for every row it leaves

        protected override object AddNewCore()
        {
            object item = base.AddNewCore();
            // The base adds the new item at the end, so its index is Count - 1.
            addNewIndex = Count - 1;
            return item;
        }

        public override void EndNew(int itemIndex)
        {
            // Re-sort only when the tracked new row is committed and a sort is active; index 0
            // means the new row is the only row, so there is nothing to reorder.
            if (sortPropertyValue != null && itemIndex > 0 && itemIndex == addNewIndex)
            {
                ApplySortCore(sortPropertyValue, sortDirectionValue);
            }
            // Clearing the tracker turns later EndNew calls for other rows into plain base
            // commits.
            if (itemIndex == addNewIndex) addNewIndex = -1;
            base.EndNew(itemIndex);
        }

        protected override PropertyDescriptor SortPropertyCore
        {
            get { return sortPropertyValue; }
        }

        protected override ListSortDirection SortDirectionCore
        {
            get { return sortDirectionValue; }
        }

        protected override bool SupportsSortingCore
        {
            get { return true; }
        }

        protected override bool IsSortedCore
        {
            get { return (sortPropertyValue != null); }
        }

        public void RemoveSort()
        {
            RemoveSortCore();
        }

        protected override void RemoveSortCore()
        {
            sortPropertyValue = null;
        }

        /// <summary>
        /// Dictionary.Add throws on a duplicate name, so each property can have only one custom
        /// comparison.
        /// </summary>
        protected void AddCustomCompare(string propertyName, Comparison<T> comparison)
        {
            _customComparisons.Add(propertyName, comparison);
        }

        #region Sort methods
        protected override void ApplySortCore(System.ComponentModel.PropertyDescriptor prop, ListSortDirection direction)
        {
            //Check the customer comparison first, if we've got one, use it instead
            Comparison<T> comparison;
            // A registered comparison for this property name overrides both default strategies.
            if (!_customComparisons.TryGetValue(prop.Name, out comparison))
            {
                //If we don't have a custom Comparison compesr object, we default to using IComparable. If this property does not surport IComparable, 
                //simply use the ToString representation and perform string comparison
                if (prop.PropertyType.GetInterface("IComparable") != null)
                {
                    comparison = (t1, t2) =>
                    {
                        // Null property values are replaced by an empty string before comparing.
                        IComparable t1Compare = (IComparable)prop.GetValue(t1) ?? "";
                        IComparable t2Compare = (IComparable)prop.GetValue(t2) ?? "";
                        return t1Compare.CompareTo(t2Compare);
                    };
                }
                else
                {
                    comparison = (t1, t2) =>
                    {
                        // Null values become empty text, and the strings are compared with the
                        // culture-sensitive string.CompareTo.
                        string t1Compare = (prop.GetValue(t1) ?? "").ToString();
                        string t2Compare = (prop.GetValue(t2) ?? "").ToString();
                        return t1Compare.CompareTo(t2Compare);
                    };
                }
            }

            //If we have a comparison... 
            if (comparison != null)
            {
                sortPropertyValue = prop;
                sortDirectionValue = direction;

                //Sort the list based on the comparison which was found above. If the desired sort order is descending, 
                //simply reverse the list
                var itemsList = new List<T>(this);
                // List.Sort is not stable, so items with equal keys may change their relative
                // order. Descending order comes from reversing the ascending result, so 3,1,2
                // sorts to 1,2,3 and then becomes 3,2,1.
                itemsList.Sort(comparison);
                if (direction == ListSortDirection.Descending)
                { itemsList.Reverse(); }

                // Copying back through the base indexer keeps the same list instance, and the
                // Reset below tells bound controls to reread every row.
                for (int i = 0, count = Count; i < count; i++)
                    base[i] = itemsList[i];

                //Notify the BindingList that the set has been reset.
                OnListChanged(new ListChangedEventArgs(ListChangedType.Reset, -1));
            }
        }
        #endregion

        #region Search Methods
        protected override bool SupportsSearchingCore
        { get { return true; } }

        protected override int FindCore(PropertyDescriptor prop, object key)
        {
            // The property is read by reflection, and Equals compares boxed values, so the key
            // must have the same type as the value; an int key never matches a long value. A null
            // key or a null value never matches, and the index of the first match is returned, or
            // -1 if there is none.
            PropertyInfo propInfo = typeof(T).GetProperty(prop.Name);
            if (key != null)
            {
                for (int i = 0; i < this.Count; i++)
                {
                    T item = this.Items[i];
                    object value = propInfo.GetValue(item, null);
                    if (value != null && value.Equals(key))
                        return i;
                }
            }
            return -1;
        }

        public int Find(string property, object key)
        {
            // The name lookup ignores case, and an unknown property name returns -1 instead of
            // throwing.
            var prop = TypeDescriptor.GetProperties(typeof(T)).Find(property, true);
            if (prop == null)
                return -1;

            return FindCore(prop, key);
        }
        #endregion
    }

}
