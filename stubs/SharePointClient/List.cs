// Stand-in for SharePoint's List, ListItem, ListItemCollection, ListItemCreationInformation and CamlQuery:
// items held in memory until a query would send them (which the runtime context refuses).
using System.Collections;
using System.Collections.Generic;

namespace Microsoft.SharePoint.Client
{
    public class List
    {
        readonly ListItemCollection items = new ListItemCollection();

        public List(string title) { Title = title; }

        public string Title { get; }

        /// <summary>
        /// Ignores the query and returns every item added, where SharePoint fills only matching
        /// items after ExecuteQuery.
        /// </summary>
        public ListItemCollection GetItems(CamlQuery query) { return items; }

        public ListItem AddItem(ListItemCreationInformation parameters)
        {
            var item = new ListItem();
            items.Add(item);
            return item;
        }
    }

    public class ListItem
    {
        readonly Dictionary<string, object> values = new Dictionary<string, object>();

        public object this[string fieldName]
        {
            get { object v; return values.TryGetValue(fieldName, out v) ? v : null; }
            set { values[fieldName] = value; }
        }

        /// <summary>
        /// Empty here; SharePoint queues the save for ExecuteQuery.
        /// </summary>
        public void Update() { }
    }

    public class ListItemCollection : IEnumerable<ListItem>
    {
        readonly List<ListItem> items = new List<ListItem>();

        internal void Add(ListItem item) { items.Add(item); }

        public IEnumerator<ListItem> GetEnumerator() { return items.GetEnumerator(); }

        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    public class ListItemCreationInformation { }

    public class CamlQuery
    {
        public string ViewXml { get; set; }

        public static CamlQuery CreateAllItemsQuery(int rowLimit)
        {
            return new CamlQuery { ViewXml = "<View Scope=\"RecursiveAll\"><RowLimit>" + rowLimit + "</RowLimit></View>" };
        }
    }
}
