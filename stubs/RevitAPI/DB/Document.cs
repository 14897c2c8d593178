// Stand-in for Revit's Document: the in-memory model (elements by id), loaded from and saved to the plain XML model file; changes need an open transaction and are logged per committed transaction.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Autodesk.Revit.ApplicationServices;

namespace Autodesk.Revit.DB
{
    /// <summary>
    /// Revit's regeneration is not modelled here. Regenerate returns at once, and an element
    /// changes only where code sets its values, whereas Revit recomputes geometry and dependent
    /// values.
    /// </summary>
    public class Document : IDisposable
    {
        internal readonly SortedDictionary<int, Element> elements = new SortedDictionary<int, Element>();
        internal int nextId = 1;
        internal Transaction transaction;
        internal readonly List<int> added = new List<int>(), modified = new List<int>(), deleted = new List<int>();
        internal readonly Dictionary<int, string> deletedNames = new Dictionary<int, string>();
        internal readonly List<string> familyChanges = new List<string>();
        private bool loading;
        private Units units = new Units(UnitSystem.Metric);
        private readonly Dictionary<string, InternalDefinition> definitions = new Dictionary<string, InternalDefinition>();

        /// <summary>Stand-in only: one line per committed transaction and its changes, for the host to print.</summary>
        public List<string> ChangeLog { get; } = new List<string>();

        internal Document(Application application)
        {
            Application = application;
            Settings = new Settings();
            ParameterBindings = new BindingMap(this);
            FamilyManager = new FamilyManager(this);
            Create = new Autodesk.Revit.Creation.Document(this);
            Title = "Project1";
            PathName = "";
        }

        public Application Application { get; private set; }
        public string Title { get; private set; }
        public string PathName { get; private set; }
        public bool IsFamilyDocument { get; private set; }
        /// <summary>The family parameters of a family document.</summary>
        public FamilyManager FamilyManager { get; private set; }
        /// <summary>Models here are never workshared and are opened for writing.</summary>
        public bool IsWorkshared { get { return false; } }
        public bool IsReadOnly { get { return false; } }
        public bool IsLinked { get; internal set; }
        public bool IsModifiable { get { return transaction != null; } }
        public bool IsModified { get; private set; }
        public Settings Settings { get; private set; }
        public BindingMap ParameterBindings { get; private set; }
        public Autodesk.Revit.Creation.Document Create { get; private set; }

        public ProjectInfo ProjectInformation
        {
            get { return elements.Values.OfType<ProjectInfo>().FirstOrDefault(); }
        }

        public View ActiveView
        {
            // Because the elements are sorted by id, this picks the non-template view with the
            // lowest id. Revit instead gives the view that is active in its user interface.
            get { return elements.Values.OfType<View>().FirstOrDefault(v => !v.IsTemplate); }
        }

        // ---- elements ----

        internal Element Lookup(int id)
        {
            Element e;
            return elements.TryGetValue(id, out e) ? e : null;
        }

        public Element GetElement(ElementId id) { return id == null ? null : Lookup(id.IntegerValue); }
        public Element GetElement(string uniqueId) { return uniqueId == null ? null : elements.Values.FirstOrDefault(e => e.uniqueId == uniqueId); }
        public Element GetElement(Reference reference) { return reference == null ? null : GetElement(reference.ElementId); }

        /// <summary>Adds a new element (a creation method's work); it needs an open transaction.</summary>
        internal T Add<T>(T e) where T : Element
        {
            e.doc = this;
            e.id = nextId++;
            if (e.uniqueId == null) e.uniqueId = Guid.NewGuid().ToString() + "-" + e.id.ToString("x8");
            if (e.categoryId == -1) e.categoryId = e.DefaultCategory;
            elements[e.id] = e;
            if (!loading)
            {
                RequireTransaction();
                added.Add(e.id);
            }
            return e;
        }

        internal void Modified(Element e)
        {
            if (loading || e.doc != this) return;
            RequireTransaction();
            if (!added.Contains(e.id) && !modified.Contains(e.id)) modified.Add(e.id);
        }

        internal void RequireTransaction()
        {
            if (transaction == null) throw new Autodesk.Revit.Exceptions.ModificationOutsideTransactionException();
        }

        public ICollection<ElementId> Delete(ElementId elementId) { return Delete(new List<ElementId> { elementId }); }

        /// <summary>Deletes the elements and what depends on them: hosted elements, elements of a deleted type, types of a deleted family.</summary>
        public ICollection<ElementId> Delete(ICollection<ElementId> elementIds)
        {
            // Dependents are found only through host, type and family links here. Revit also
            // deletes other elements that depend on the deleted ones, such as their tags and
            // dimensions.
            RequireTransaction();
            var gone = new List<int>();
            var todo = new Queue<int>(elementIds.Select(i => i.IntegerValue));
            while (todo.Count > 0)
            {
                int i = todo.Dequeue();
                if (gone.Contains(i) || !elements.ContainsKey(i)) continue;
                gone.Add(i);
                foreach (var e in elements.Values)
                    if (!gone.Contains(e.id) && (e.hostId == i || e.typeId == i || (e is FamilySymbol fs && fs.familyId == i)))
                        todo.Enqueue(e.id);
            }
            foreach (var e in elements.Values) foreach (var en in e.entities.Values) en.Forget(gone);
            foreach (int i in gone)
            {
                var e = elements[i];
                elements.Remove(i);
                e.doc = null;
                if (added.Remove(i)) continue;
                modified.Remove(i);
                deleted.Add(i);
                deletedNames[i] = e.GetType().Name + " \"" + e.name + "\"";
            }
            return gone.Select(i => new ElementId(i)).ToList();
        }

        public void Regenerate() { }

        public Units GetUnits() { return units; }
        public void SetUnits(Units units) { RequireTransaction(); this.units = units; }
        public ProjectLocation ActiveProjectLocation { get { return new ProjectLocation(); } }

        // ---- shared definitions of the parameters that bindings give elements ----

        internal InternalDefinition DefinitionFor(string name, Guid guid, ParameterType type)
        {
            string key = name + "|" + guid;
            InternalDefinition d;
            if (!definitions.TryGetValue(key, out d)) definitions[key] = d = new InternalDefinition(name, BuiltInParameter.INVALID, type);
            return d;
        }

        // ---- transactions ----

        internal void Begin(Transaction t)
        {
            if (transaction != null) throw new Autodesk.Revit.Exceptions.InvalidOperationException("Starting a new transaction is not permitted: another transaction is open.");
            transaction = t;
            t.snapshot = ToXElement();
            added.Clear(); modified.Clear(); deleted.Clear(); deletedNames.Clear(); familyChanges.Clear();
        }

        internal void End(Transaction t, bool commit)
        {
            if (commit)
            {
                UpdaterRegistry.Run(this);
                if (Application != null) Application.ProcessFailures(FailuresAccessor.Duplicates(this, added));
                if (added.Count + modified.Count + deleted.Count + familyChanges.Count > 0)
                {
                    IsModified = true;
                    ChangeLog.Add("Transaction \"" + t.GetName() + "\": " + Describe());
                    if (Application != null) Application.Changed(new Autodesk.Revit.DB.Events.DocumentChangedEventArgs(this, added.Select(i => new ElementId(i)), modified.Select(i => new ElementId(i)), deleted.Select(i => new ElementId(i))));
                }
            }
            else Restore(t.snapshot);
            transaction = null;
        }

        private string Describe()
        {
            Func<int, string> show = i => { var e = Lookup(i); return e == null ? i.ToString() : e.ToString(); };
            var parts = new List<string>();
            if (added.Count > 0) parts.Add("added " + string.Join(", ", added.Select(show)));
            if (modified.Count > 0) parts.Add("modified " + string.Join(", ", modified.Select(show)));
            if (deleted.Count > 0) parts.Add("deleted " + string.Join(", ", deleted.Select(i => i + " " + deletedNames[i])));
            parts.AddRange(familyChanges);
            return string.Join("; ", parts);
        }

        // ---- the model file ----

        /// <summary>Stand-in only: builds a document from the text of a model file.</summary>
        public static Document FromXml(string xml, Application application = null)
        {
            var d = new Document(application ?? new Application());
            d.Read(XElement.Parse(xml));
            return d;
        }

        /// <summary>Stand-in only: the document as the text of a model file.</summary>
        public string ToXml() { return ToXElement().ToString(); }

        internal static Document Open(string path, Application application)
        {
            if (!File.Exists(path)) throw new Autodesk.Revit.Exceptions.FileNotFoundException("The file " + path + " does not exist.");
            var d = new Document(application);
            d.Read(XElement.Load(path));
            d.PathName = Path.GetFullPath(path);
            d.Title = Path.GetFileNameWithoutExtension(path);
            return d;
        }

        public bool Save()
        {
            if (string.IsNullOrEmpty(PathName)) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The document has not been saved yet: use SaveAs.");
            ToXElement().Save(PathName);
            IsModified = false;
            if (Application != null) Application.Saved(this, false);
            return true;
        }

        public void SaveAs(string filepath)
        {
            PathName = Path.GetFullPath(filepath);
            Title = Path.GetFileNameWithoutExtension(filepath);
            Save();
        }

        public void SaveAs(string filepath, SaveAsOptions options)
        {
            if (File.Exists(filepath) && (options == null || !options.OverwriteExistingFile))
                throw new Autodesk.Revit.Exceptions.InvalidOperationException("The file " + filepath + " already exists.");
            SaveAs(filepath);
        }

        /// <summary>Opens the family of a project as a family document: the family and its symbols.</summary>
        public Document EditFamily(Family loadedFamily)
        {
            // The family document built here holds only the family element, its symbols and their
            // user parameters. Revit's EditFamily opens the family's full content, geometry
            // included.
            if (IsFamilyDocument) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The document is a family document.");
            var x = new XElement("RevitModel", new XAttribute("title", loadedFamily.Name), new XAttribute("family", "true"));
            foreach (var e in elements.Values.Where(e => e == loadedFamily || (e is FamilySymbol s && s.familyId == loadedFamily.id)))
            {
                var ex = new XElement("Element");
                e.Save(ex);
                x.Add(ex);
            }
            var d = new Document(Application);
            d.Read(x);
            // Its parameters: the user parameters that the family's symbols (type) and instances carry here.
            foreach (var e in elements.Values.Where(e => (e is FamilySymbol s && s.familyId == loadedFamily.id) || (e is FamilyInstance i && i.Symbol != null && i.Symbol.familyId == loadedFamily.id)))
                foreach (var p in e.parameters.Where(p => p.BuiltIn == BuiltInParameter.INVALID && d.FamilyManager.parameters.All(f => f.Definition.Name != p.Definition.Name)))
                    d.FamilyManager.parameters.Add(new FamilyParameter(p.Definition.Name, p.Definition.ParameterGroup, p.Definition.ParameterType, e is FamilyInstance, p.guid) { Value = p.value });
            return d;
        }

        /// <summary>
        /// Loads this family document into a project, over the family of that name that the options let it replace:
        /// the family's instances and symbols get the instance and type parameters that they lack (type values when
        /// the options overwrite them).
        /// </summary>
        public Family LoadFamily(Document targetDocument, IFamilyLoadOptions familyLoadOptions)
        {
            if (!IsFamilyDocument) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The document is not a family document.");
            if (targetDocument.IsModifiable) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The target document is modifiable (a transaction is open).");
            var source = elements.Values.OfType<Family>().FirstOrDefault();
            string name = source == null ? Title : source.Name;
            var family = targetDocument.elements.Values.OfType<Family>().FirstOrDefault(f => f.Name == name);
            if (family == null) throw new Autodesk.Revit.Exceptions.InvalidOperationException("This stand-in reloads only a family that the project holds: " + name + ".");
            var members = targetDocument.elements.Values.Where(e => (e is FamilySymbol s && s.familyId == family.id) || (e is FamilyInstance i && i.Symbol != null && i.Symbol.familyId == family.id)).ToList();
            bool overwrite;
            if (!familyLoadOptions.OnFamilyFound(members.OfType<FamilyInstance>().Any(), out overwrite)) return family;
            using (var t = new Transaction(targetDocument, "Load Family " + name))
            {
                t.Start();
                // Only parameters are merged into the project here. Types that exist only in the
                // family document are not added as new symbols, as Revit's family loading would
                // add them.
                foreach (var fp in FamilyManager.parameters)
                    foreach (var e in members.Where(e => (e is FamilyInstance) == fp.IsInstance))
                    {
                        var p = e.parameters.FirstOrDefault(q => q.Definition.Name == fp.Definition.Name);
                        if (p != null && (fp.IsInstance || !overwrite || fp.Value == null)) continue;
                        e.Touch();
                        if (p == null) e.parameters.Add(p = new Parameter(e, targetDocument.DefinitionFor(fp.Definition.Name, fp.GUID, fp.Definition.ParameterType), fp.StorageType, fp.Value) { guid = fp.GUID });
                        else p.value = fp.Value;
                    }
                t.Commit();
            }
            return family;
        }

        public bool Close() { return Close(true); }

        public bool Close(bool saveModified)
        {
            if (Application != null) Application.Closing(this);
            if (saveModified && IsModified && !string.IsNullOrEmpty(PathName)) Save();
            return true;
        }

        public void Dispose() { }

        internal XElement ToXElement()
        {
            var x = new XElement("RevitModel");
            x.SetAttributeValue("title", Title);
            if (IsFamilyDocument) x.SetAttributeValue("family", "true");
            x.Add(units.Save());
            foreach (var c in Settings.Categories.byId.Values.Where(c => !Enum.IsDefined(typeof(BuiltInCategory), c.Id.IntegerValue)))
                x.Add(new XElement("Category", new XAttribute("id", c.Id.IntegerValue), new XAttribute("name", c.Name)));
            foreach (var e in elements.Values)
            {
                var ex = new XElement("Element");
                e.Save(ex);
                x.Add(ex);
            }
            ParameterBindings.Save(x);
            foreach (var p in FamilyManager.parameters) x.Add(p.Save());
            return x;
        }

        internal void Read(XElement x)
        {
            loading = true;
            try
            {
                Title = (string)x.Attribute("title") ?? Title;
                IsFamilyDocument = (bool?)x.Attribute("family") ?? false;
                units = Units.Load(x.Element("Units"));
                foreach (var c in x.Elements("Category"))
                {
                    int cid = (int)c.Attribute("id");
                    Settings.Categories.byId[cid] = new Category(cid, (string)c.Attribute("name"));
                }
                var old = new Dictionary<int, Element>(elements);
                elements.Clear();
                foreach (var ex in x.Elements("Element"))
                {
                    int eid = (int)ex.Attribute("id");
                    Element e;
                    if (!old.TryGetValue(eid, out e) || e.GetType().Name != (string)ex.Attribute("class")) e = NewElement(ex);
                    e.doc = this;
                    e.Load(ex);
                    elements[e.id] = e;
                }
                foreach (var e in old.Values) if (!elements.ContainsKey(e.id)) e.doc = null;
                nextId = elements.Count == 0 ? 1 : elements.Keys.Max() + 1;
                if (nextId < 1000 && !IsFamilyDocument) nextId = Math.Max(nextId, 1000);
                ParameterBindings.Load(x);
                FamilyManager.parameters.Clear();
                foreach (var p in x.Elements("FamilyParameter")) FamilyManager.parameters.Add(FamilyParameter.Load(p));
                if (!IsFamilyDocument && ProjectInformation == null)
                    Add(new ProjectInfo { name = "Project Information" });
            }
            finally { loading = false; }
        }

        private void Restore(XElement snapshot) { Read(snapshot); }

        private static Element NewElement(XElement ex)
        {
            string cls = (string)ex.Attribute("class") ?? "Element";
            var type = typeof(Element).Assembly.GetTypes().FirstOrDefault(t => t.Name == cls && typeof(Element).IsAssignableFrom(t));
            if (type == null) throw new InvalidDataException("The model file names an unknown element class: " + cls);
            return (Element)Activator.CreateInstance(type, true);
        }

        // ---- families ----

        public bool LoadFamily(string filename) { Family f; return LoadFamily(filename, out f); }

        /// <summary>Loads the Family and its FamilySymbols from a family file (a model file with family="true"), named after the file.</summary>
        public bool LoadFamily(string filename, out Family family)
        {
            RequireTransaction();
            family = null;
            if (!File.Exists(filename)) return false;
            var x = XElement.Load(filename);
            var fx = x.Elements("Element").FirstOrDefault(e => (string)e.Attribute("class") == "Family");
            string fname = Path.GetFileNameWithoutExtension(filename); // as Revit: the family takes the file's name
            if (elements.Values.OfType<Family>().Any(f => f.Name == fname)) return false;
            family = Add(new Family());
            if (fx != null) { var keep = family.id; family.Load(fx); family.id = keep; }
            family.name = fname;
            foreach (var sx in x.Elements("Element").Where(e => (string)e.Attribute("class") == "FamilySymbol"))
            {
                var s = new FamilySymbol();
                s.doc = this;
                s.Load(sx);
                s.uniqueId = null;
                s.familyId = family.id;
                if (s.categoryId == -1) s.categoryId = family.categoryId;
                Add(s);
            }
            return true;
        }
    }
}
