// Stand-in for SharePoint's Web and ListCollection: lists are found by title.
namespace Microsoft.SharePoint.Client
{
    public class Web
    {
        public ListCollection Lists { get; } = new ListCollection();
    }

    public class ListCollection
    {
        public List GetByTitle(string title) { return new List(title); }
    }
}
