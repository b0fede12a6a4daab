// Stand-in for the host's layer filters (Autodesk.AutoCAD.LayerManager): a drawing's tree of
// named, nested filters. Database.LayerFilters hands out a copy, so changes apply only once the
// tree is assigned back. Called members only.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.AutoCAD.LayerManager
{
    public class LayerFilterTree
    {
        public LayerFilterTree() { Root = new LayerFilter { Name = "All", AllowDelete = false }; }
        public LayerFilter Root { get; private set; }

        internal LayerFilterTree Copy() => new LayerFilterTree { Root = Root.Copy() };
    }

    public class LayerFilter
    {
        public LayerFilter() { NestedFilters = new LayerFilterCollection(); }

        public string Name { get; set; } = "";
        /// <summary>The rule a layer must meet to be shown, e.g. NAME=="C-*".</summary>
        public string FilterExpression { get; set; } = "";
        public bool AllowDelete { get; set; } = true;
        public LayerFilterCollection NestedFilters { get; }

        internal LayerFilter Copy()
        {
            var copy = new LayerFilter { Name = Name, FilterExpression = FilterExpression, AllowDelete = AllowDelete };
            foreach (LayerFilter nested in NestedFilters) copy.NestedFilters.Add(nested.Copy());
            return copy;
        }
    }

    public class LayerFilterCollection : IEnumerable
    {
        private readonly List<LayerFilter> filters = new List<LayerFilter>();
        internal LayerFilterCollection() { }

        public void Add(LayerFilter value) { filters.Add(value); }
        public void Remove(LayerFilter value) { filters.Remove(value); }
        public IEnumerator GetEnumerator() => filters.ToList().GetEnumerator();
    }

    /// <summary>Stand-in: a filter as a drawing file holds it; Path names its parents, e.g.
    /// "Civil/Roads" is the filter Roads nested in Civil (which comes earlier in the file).</summary>
    internal class LayerFilterRecord : DBObject
    {
        public string Path { get; set; } = "";
        public string FilterExpression { get; set; } = "";

        internal protected override void OnRead()
        {
            LayerFilter parent = Database.Filters.Root;
            string[] names = Path.Split('/');
            foreach (string name in names.Take(names.Length - 1))
                parent = parent.NestedFilters.Cast<LayerFilter>().First(f => f.Name == name);
            parent.NestedFilters.Add(new LayerFilter { Name = names.Last(), FilterExpression = FilterExpression });
            Erase();
        }
    }
}

namespace Autodesk.AutoCAD.DatabaseServices
{
    using Autodesk.AutoCAD.LayerManager;

    public partial class Database
    {
        internal LayerFilterTree Filters { get; private set; } = new LayerFilterTree();

        public LayerFilterTree LayerFilters
        {
            get => Filters.Copy();
            set => Filters = value.Copy();
        }
    }
}
