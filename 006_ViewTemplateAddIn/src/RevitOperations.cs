/*
 * Wraps one Revit document for view-template work: it lists views, view templates and filter
 * elements, edits a view's filters and filter overrides, copies elements in from other documents
 * and settles name clashes. The document is fixed when the object is constructed, either from the
 * active UI document or from a given Document, and every query and edit runs against it. Each
 * editing method starts and commits its own transaction, so its change is committed by the time it
 * returns. Overrides taken from another document go through ImportGraphicSettings, which swaps
 * each pattern id for a matching local element found by id, by name or by copying. The name-based
 * lookups swallow exceptions and return null, while AddFilter, ApplyOverrideGraphicSettings, the
 * copy methods and RenameElement let them propagate.
 */
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

namespace ViewTemplate_Add_In
{
    #region RevitOperations
    /// <summary>
    /// Holds handles to one document; nothing here refreshes them, so an instance keeps working on
    /// the document it was built for even if the user later switches documents.
    /// </summary>
    public class RevitOperations
    {
        /// <summary>
        /// uiApp and uiDoc stay null when the instance is built from a bare Document, and no method
        /// below reads them.
        /// </summary>
        private UIApplication uiApp;
        private UIDocument uiDoc;
        private Autodesk.Revit.ApplicationServices.Application app;
        private Autodesk.Revit.DB.Document doc;

        #region Create new RevitOperations-instances
        /// <summary>
        /// Binds to whichever document is active in the UI when the command runs.
        /// </summary>
        public RevitOperations(ExternalCommandData commandData)
        {
            this.uiApp = commandData.Application;
            this.uiDoc = this.uiApp.ActiveUIDocument;
            this.app = this.uiApp.Application;
            this.doc = this.uiDoc.Document;
        }

        /// <summary>
        /// Same binding as the command-data constructor, starting from the UIApplication directly.
        /// </summary>
        public RevitOperations(UIApplication uiApp)
        {
            this.uiApp = uiApp;
            this.uiDoc = this.uiApp.ActiveUIDocument;
            this.app = this.uiApp.Application;
            this.doc = this.uiDoc.Document;
        }

        /// <summary>
        /// Needs no UI, so it also works for documents opened in the background; app is taken from
        /// the document, which keeps OpenExternalDocumentForm usable here.
        /// </summary>
        public RevitOperations(Autodesk.Revit.DB.Document doc)
        {
            this.uiApp = null;
            this.uiDoc = null;
            this.app = doc.Application;
            this.doc = doc;
        }
        #endregion
        #region get all Views ...
        /// <summary>
        /// Collects every View element in the document, view templates included, in collector
        /// order.
        /// </summary>
        public List<View> GetAllViews()
        {
            List<View> views = new List<View>();
            foreach (View view in new FilteredElementCollector(this.doc).OfClass(typeof(View)))
            {
                if (view != null && view is View)
                    views.Add(view);
            }

            return views;
        }

        /// <summary>
        /// Returns every filter element in the document, whether or not any view uses it.
        /// </summary>
        public List<FilterElement> GetAllFilterElements()
        {
            List<FilterElement> filterElements = new List<FilterElement>();
            foreach (FilterElement view in new FilteredElementCollector(this.doc).OfClass(typeof(FilterElement)))
            {
                if (view != null && view is FilterElement)
                    filterElements.Add(view);
            }

            return filterElements;
        }

        /// <summary>
        /// Keeps only the views flagged IsTemplate from the full view list.
        /// </summary>
        public List<View> GetAllViewTemplates()
        {
            List<View> templates = new List<View>();
            List<View> allViews = GetAllViews();

            foreach (View view in allViews)
                if (view.IsTemplate)
                    templates.Add(view);

            // Distinct drops repeated entries under the element type's default equality before the
            // list is returned.
            return templates.Distinct().ToList();
        }

        /// <summary>
        /// A view is kept only if GetFilters returns without throwing; the returned ids are
        /// discarded, so this just marks views that can carry filters.
        /// </summary>
        private List<View> GetAllViewsContainigFilters()
        {
            List<View> filterContainer = new List<View>();

            foreach (View view in new FilteredElementCollector(this.doc).OfClass(typeof(View)))
            {
                if (view != null && view is View && view.Id != null)
                {
                    try
                    {
                        // Any exception here skips the view silently instead of aborting the whole
                        // scan.
                        ICollection<ElementId> filters = view.GetFilters();
                        filterContainer.Add(view);
                    }
                    catch (Exception)
                    {
                        // nothing
                    }
                }
            }

            return filterContainer;
        }

        /// <summary>
        /// Resolves the filter ids applied to one view into FilterElement objects, dropping null
        /// ids and ids that resolve to something else.
        /// </summary>
        public List<FilterElement> GetAllFiltersOf(View view)
        {
            List<FilterElement> filters = new List<FilterElement>();

            try
            {
                // An exception anywhere ends the loop, and the list gathered up to that point is
                // returned, possibly empty.
                ICollection<ElementId> filterIds = view.GetFilters();
                foreach (ElementId id in filterIds)
                {
                    Element e = null;
                    if (id != null)
                    {
                        e = this.GetElementbyElementId(id);
                    }

                    if (e != null && e is FilterElement)
                    {
                        FilterElement filter = e as FilterElement;
                        filters.Add(filter);
                    }
                }
            }
            catch (Exception)
            {
                // nothing
            }
            return filters;
        }

        /// <summary>
        /// Builds the union of filters applied across all views that support filters.
        /// </summary>
        public List<FilterElement> GetAllViewFilters()
        {
            List<View> allViewsContainigFilters = GetAllViewsContainigFilters();
            List<FilterElement> viewFilters = new List<FilterElement>();
            foreach (View view in allViewsContainigFilters)
            {
                // Not guarded here because every view in the list already survived a GetFilters
                // call in the helper.
                ICollection<ElementId> filterIds = view.GetFilters();
                foreach (ElementId id in filterIds)
                {
                    Element e = null;
                    if (id != null)
                    {
                        e = this.GetElementbyElementId(id);
                    }

                    if (e != null && e is FilterElement)
                    {
                        FilterElement filter = e as FilterElement;
                        viewFilters.Add(filter);
                    }
                }
            }

            // A filter used by several views is collected once per view, so Distinct collapses
            // those repeats.
            return viewFilters.Distinct().ToList();
        }
        #endregion

        #region Add / Remove ...
        /// <summary>
        /// Applies an existing filter to the view inside its own transaction, because the document
        /// may only be modified while a transaction is open.
        /// </summary>
        public void AddFilter(View view, FilterElement filter)
        {
            using (Transaction addFilterTransaction = new Transaction(doc, "Adding new Filter"))
            {
                addFilterTransaction.Start();
                view.AddFilter(filter.Id);
                addFilterTransaction.Commit();
            }
        }

        /// <summary>
        /// Removes every filter from the view in one transaction, so the whole removal commits as a
        /// single change.
        /// </summary>
        public void RemoveAllFiltersOf(View view)
        {
            using (Transaction removeAllFiltersTransaction = new Transaction(doc, "Removing all filters of this view template"))
            {
                removeAllFiltersTransaction.Start();

                foreach (ElementId id in view.GetFilters())
                {
                    try
                    {
                        // A failure on one id is ignored so the remaining filters are still
                        // removed before the commit.
                        view.RemoveFilter(id);
                    }
                    catch (Exception)
                    {

                    }
                }

                removeAllFiltersTransaction.Commit();
            }
        }
        #endregion

        #region Apply OverrideGraphicSettings
        /// <summary>
        /// Sets a filter's graphic overrides and its visibility on the target view.
        /// </summary>
        public void ApplyOverrideGraphicSettings(View targetView, FilterElement filter, bool filterVisibility, OverrideGraphicSettings referenceSettings)
        {

            using (Transaction applyingSettingsTransaction = new Transaction(doc, "Appling new OverrideGraphicSettings"))
            {
                applyingSettingsTransaction.Start();


                // Both calls share one transaction, so the overrides and the visibility commit
                // together.
                targetView.SetFilterOverrides(filter.Id, referenceSettings);
                targetView.SetFilterVisibility(filter.Id, filterVisibility);
                applyingSettingsTransaction.Commit();
            }



        }
        #endregion

        #region Element-related methods
        /// <summary>
        /// Thin wrapper over Document.GetElement on this document, used by the lookups and import
        /// helpers.
        /// </summary>
        public Element GetElementbyElementId(ElementId elementId)
        {
            return this.doc.GetElement(elementId);
        }

        /// <summary>
        /// Creates a new RevitLink from a selected Path. Saves the new Link in this RevitFile.
        /// </summary>
        public void CreateRevitLinkFrom(string filePath)
        {
            // Converts the user-visible path into the ModelPath form that RevitLinkType.Create
            // takes.
            ModelPath modelPath = ModelPathUtils.ConvertUserVisiblePathToModelPath(filePath);

            RevitLinkLoadResult linkResult;
            using (Transaction newTransaction = new Transaction(doc, "Creating new RevitLinkType and RevitLinkInstance"))
            {
                newTransaction.Start();

                linkResult = RevitLinkType.Create(this.doc, modelPath, new RevitLinkOptions(false));

                // On success the link type is placed as an instance in the same transaction before
                // committing.
                if (linkResult != null)
                {
                    RevitLinkInstance.Create(this.doc, linkResult.ElementId);
                    newTransaction.Commit();

                    this.GetElementbyElementId(linkResult.ElementId);
                }

                else
                {
                    // The transaction is committed before throwing, so the exception does not
                    // leave it open.
                    newTransaction.Commit();
                    throw new Exception("RevitLinkType konnte nicht erstellt werden.");
                }
            }
        }
        #endregion

        #region (RevitLink-) Document-related methods
        /// <summary>
        /// Opens another file through the application and returns it; the caller owns the returned
        /// document.
        /// </summary>
        public Document OpenExternalDocumentForm(string filePath)
        {
            return this.app.OpenDocumentFile(filePath);
        }

        /// <summary>
        /// Exposes the document's Title as its display name.
        /// </summary>
        public string FileName
        {
            get { return this.doc.Title; }
        }
        #endregion

        #region Copy-functions
        /// <summary>
        /// Copies one element from its own document into this one with no transform and default
        /// paste options.
        /// </summary>
        public Element CopyElementInThisDocument(Element element)
        {
            //Copy Via Transactions

            ICollection<ElementId> templateCopyIds = new List<ElementId>() { element.Id };
            ElementId templateId = null;

            using (Transaction copyTransaction = new Transaction(doc, "Copying element into this document"))
            {
                copyTransaction.Start();
                // CopyElements returns the ids of the new elements; FirstOrDefault yields null
                // when nothing was copied, which leads to the null return below.
                templateId = ElementTransformUtils.CopyElements(
                     element.Document,
                     templateCopyIds,
                     this.doc,
                     null,
                     new CopyPasteOptions()
                     ).FirstOrDefault(); // there should always be only one ElementID in the return value.

                copyTransaction.Commit();
            }
            // Looks the new element up in this document, since the returned id belongs here and
            // not to the source.
            if (templateId != null)
                return this.doc.GetElement(templateId);
            else
                return null;
        }

        /// <summary>
        /// View-to-view overload for view-specific elements: it copies from sourceView into
        /// targetView rather than between whole documents.
        /// </summary>
        public Element CopyElementInThisDocument(View sourceView, ElementId elementId, View targetView)
        {
            //Copy Via Transactions

            ICollection<ElementId> templateCopyIds = new List<ElementId> { elementId };
            ICollection<ElementId> templateId = null;

            using (Transaction copyTransaction = new Transaction(doc, "Copying element into this document"))
            {
                copyTransaction.Start();
                // This overload of CopyElements takes views, so the copy is placed in the target
                // view's context.
                templateId = ElementTransformUtils.CopyElements(
                    sourceView,
                    templateCopyIds,
                    targetView,
                    null,
                    new CopyPasteOptions());

                copyTransaction.Commit();
            }
            if (templateId != null)
                return this.doc.GetElement(templateId.FirstOrDefault());
            else
                return null;
        }

        /// <summary>
        /// Copies by id from any source document, letting callers such as the pattern import copy
        /// without holding the source Element.
        /// </summary>
        public Element CopyElementInThisDocument(Document sourceDocument, ElementId elementId)
        {
            //Copy Via Transactions
            ICollection<ElementId> templateCopyIds = new List<ElementId> { elementId };
            ElementId templateId = null;

            using (Transaction copyTransaction = new Transaction(doc, "Copying element into this document"))
            {
                copyTransaction.Start();
                // Copies from the given source document into this one without a transform.
                templateId = ElementTransformUtils.CopyElements(sourceDocument,
                                                                    templateCopyIds,
                                                                   this.doc,
                                                                   null,
                                                                   new CopyPasteOptions()
                                                                   ).FirstOrDefault(); // exactly one element should be copied



                copyTransaction.Commit();
            }
            if (templateId != null)
                return this.doc.GetElement(templateId);
            else
                return null;
        }
        #endregion

        #region OverrideGraphicSettings

        /// <summary>
        /// Returns a copy of the overrides whose pattern ids are valid in this document, so
        /// settings read in another file can be applied here.
        /// </summary>
        public OverrideGraphicSettings ImportGraphicSettings(OverrideGraphicSettings overrideGraphicSettings,
                                                             Document externalSourceDocument)
        {
            // Without a source document the ids cannot be resolved, so the settings are returned
            // unchanged.
            if (externalSourceDocument == null)
                return overrideGraphicSettings;

            // The copy constructor keeps the caller's settings untouched; only the copy is
            // altered.
            OverrideGraphicSettings settings = new OverrideGraphicSettings(overrideGraphicSettings);
            // An id of -1 means no pattern is set, so that field is skipped. Example:
            // CutFillPatternId 5 is resolved and replaced with the local element's id, while
            // ProjectionLinePatternId -1 is left as is.
            if (overrideGraphicSettings.CutFillPatternId.IntegerValue > -1)
            {

                string exceptionMessage = "Das FillPatternElement der Schnittlinien kann nicht zu dieser Datei hinzugefügt werden.";
                FillPatternElement thisCutElement = this.ImportFillPatternElement(externalSourceDocument, overrideGraphicSettings.CutFillPatternId, exceptionMessage);

                // The four pattern ids are handled one after another; if a later one throws,
                // copies already made for earlier ones stay committed in this document.
                settings.SetCutFillPatternId(thisCutElement.Id);
            }
            if (overrideGraphicSettings.CutLinePatternId.IntegerValue > -1)
            {

                string exceptionMessage = "Das LinePatternElement der Schnittlinien kann nicht zu dieser Datei hinzugefügt werden.";
                LinePatternElement thisCutElement = this.ImportLinePatternElement(externalSourceDocument, overrideGraphicSettings.CutLinePatternId, exceptionMessage);

                settings.SetCutLinePatternId(thisCutElement.Id);
            }

            if (overrideGraphicSettings.ProjectionFillPatternId.IntegerValue > -1)
            {
                string exceptionMessage = "Das FillPatternElement der Projektion kann nicht zu dieser Datei hinzugefügt werden.";
                FillPatternElement thisProjectionElement = this.ImportFillPatternElement(externalSourceDocument, overrideGraphicSettings.ProjectionFillPatternId, exceptionMessage);

                settings.SetProjectionFillPatternId(thisProjectionElement.Id);
            }
            if (overrideGraphicSettings.ProjectionLinePatternId.IntegerValue > -1)
            {
                string exceptionMessage = "Das LinePatternElement der Projektion kann nicht zu dieser Datei hinzugefügt werden.";
                LinePatternElement thisProjectionElement = this.ImportLinePatternElement(externalSourceDocument, overrideGraphicSettings.ProjectionLinePatternId, exceptionMessage);

                settings.SetProjectionLinePatternId(thisProjectionElement.Id);
            }
            // Every field that was set now refers to an element in this document.
            return settings;
        }

        /// <summary>
        /// Resolves a fill pattern in three steps, cheapest first: the same id if the source is this document,
        /// then an element with the same name, then a copy from the source. It throws with the
        /// given message if all three fail.
        /// </summary>
        private FillPatternElement ImportFillPatternElement(Document externalSourceDocument,
                                                            ElementId elementId,
                                                            string exceptionMessage)
        {
            // The same integer id can belong to an unrelated element here, so the id is only used
            // directly when the source is this document.
            FillPatternElement returnValue = externalSourceDocument.Equals(this.doc) ? this.GetElementbyElementId(elementId) as FillPatternElement : null;
            if (returnValue != null)
                return returnValue;

            // Stays empty when the source element cannot be read, and an empty name makes the name
            // lookup return null at once, so the method falls through to copying.
            string fillPatternName = string.Empty;
            try
            {
                fillPatternName = externalSourceDocument.GetElement(elementId).Name;
            }
            catch (Exception)
            {
                // do nothing
            }

            // Matching by name reuses an existing local pattern instead of copying a duplicate in.
            returnValue = this.GetFillPatternElement(fillPatternName);
            if (returnValue != null)
                return returnValue;

            // The copy runs in its own committed transaction; the cast gives null if the copied
            // element is not a fill pattern, which leads to the throw.
            returnValue = this.CopyElementInThisDocument(externalSourceDocument, elementId) as FillPatternElement;
            if (returnValue != null)
                return returnValue;

            // Reached only when the id, the name and the copy all failed; the caller's message is
            // thrown unchanged.
            throw new Exception(exceptionMessage);
        }

        /// <summary>
        /// Same three-step resolution as ImportFillPatternElement, but for line patterns.
        /// </summary>
        private LinePatternElement ImportLinePatternElement(Document externalSourceDocument,
                                                            ElementId elementId,
                                                            string exceptionMessage)
        {
            // The id is used directly only when the source is this document, since the same
            // integer can name an unrelated element elsewhere.
            LinePatternElement returnValue = externalSourceDocument.Equals(this.doc) ? this.GetElementbyElementId(elementId) as LinePatternElement : null;
            if (returnValue != null)
                return returnValue;

            // If the source element cannot be read, the name stays empty and the name lookup below
            // is skipped in effect.
            string linePatternElementName = string.Empty;
            try
            {
                linePatternElementName = externalSourceDocument.GetElement(elementId).Name;
            }
            catch (Exception)
            {
                // do nothing
            }

            returnValue = this.GetLinePatternElement(linePatternElementName);
            if (returnValue != null)
                return returnValue;

            // Falls back to copying from the source, then checks that the result really is a line
            // pattern.
            returnValue = this.CopyElementInThisDocument(externalSourceDocument, elementId) as LinePatternElement;
            if (returnValue != null)
                return returnValue;

            throw new Exception(exceptionMessage);

        }

        /// <summary>
        /// Finds a local fill pattern by exact, case-sensitive name; an empty name or any exception
        /// gives null.
        /// </summary>
        private FillPatternElement GetFillPatternElement(string name)
        {
            if (string.IsNullOrEmpty(name))
                return null;

            try
            {
                // With several patterns of the same name, the first in collector order wins.
                return new FilteredElementCollector(this.doc)
                                     .OfClass(typeof(FillPatternElement))
                                     .Where(x => x.Name.Equals(name)).FirstOrDefault() as FillPatternElement;
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Line-pattern counterpart of GetFillPatternElement, with the same exact match and
        /// first-wins rule.
        /// </summary>
        private LinePatternElement GetLinePatternElement(string name)
        {
            if (string.IsNullOrEmpty(name))
                return null;

            try
            {
                return new FilteredElementCollector(this.doc)
                                     .OfClass(typeof(LinePatternElement))
                                     .Where(x => x.Name.Equals(name)).FirstOrDefault() as LinePatternElement;
            }
            catch (Exception)
            {
                return null;
            }
        }

        #endregion

        #region Select elements
        /// <summary>
        /// Finds a filter anywhere in the document by exact name, returning null for an empty name
        /// or on any exception.
        /// </summary>
        public FilterElement GetFilterElement(string name)
        {
            if (string.IsNullOrEmpty(name))
                return null;

            try
            {
                return new FilteredElementCollector(this.doc)
                                     .OfClass(typeof(FilterElement))
                                     .Where(x => x.Name.Equals(name)).FirstOrDefault() as FilterElement;
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Searches only the filters applied to the given view, not the whole document.
        /// </summary>
        public FilterElement GetFilterElement(View view, string filterName)
        {
            if (string.IsNullOrEmpty(filterName))
                return null;

            try
            {
                // Each matching id is looked up twice, once to compare its name and once to cast
                // it; a view that cannot hold filters throws here and yields null.
                return view.GetFilters()
                           .Where(x => this.GetElementbyElementId(x).Name.Equals(filterName))
                           .Select(x => this.GetElementbyElementId(x) as FilterElement).FirstOrDefault();
            }
            catch (Exception)
            {
                return null;
            }
        }
        #endregion

        #region Renaming and Duplicate-Control
        /// <summary>
        /// Matches a template only when both Name and ViewName equal the given view's; it can
        /// return the view itself if that view is a template in this document.
        /// </summary>
        public View GetViewTemplateHavingTheSameNameAs(View view)
        {
            try
            {
                // Rebuilds the template list on every call, so a name check scans every view in
                // the document.
                return this.GetAllViewTemplates().Where(x => x.Name.Equals(view.Name) && x.ViewName.Equals(view.ViewName)).FirstOrDefault();
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Returns the first filter with the same name, which may be the given filter itself when
        /// it already lives in this document.
        /// </summary>
        public FilterElement GetFilterElementHavingTheSameNameAs(FilterElement filter)
        {
            try
            {
                return this.GetAllFilterElements().Where(x => x.Name.Equals(filter.Name)).FirstOrDefault();
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// String form of the same name check, used by AutoRenameFilterElement to test candidate
        /// names.
        /// </summary>
        public FilterElement GetFilterElementHavingTheSameNameAs(string name)
        {
            try
            {
                return this.GetAllFilterElements().Where(x => x.Name.Equals(name)).FirstOrDefault();
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Renames inside a transaction; if setting Name throws, the exception escapes the using
        /// block and the uncommitted transaction is rolled back when disposed.
        /// </summary>
        public void RenameElement(Element element, string newName)
        {
            using (Transaction renameTransaction = new Transaction(doc, "Renaming the element"))
            {
                renameTransaction.Start();
                // Setting Name is the change the transaction commits.
                element.Name = newName;
                renameTransaction.Commit();
            }
        }

        /// <summary>
        /// Appends the smallest number that gives a free name. Example: for a filter "Walls" where
        /// "Walls1" exists and "Walls2" does not, the loop stops at 2 and the filter becomes
        /// "Walls2".
        /// </summary>
        public FilterElement AutoRenameFilterElement(FilterElement filterElement)
        {
            int count = 1;

            // The suffix is appended to the current name, so a filter already called "Walls1" is
            // tested as "Walls11", "Walls12" and so on.
            while (this.GetFilterElementHavingTheSameNameAs(filterElement.Name + count) != null)
            {
                count++;
            }

            // Renames the given object in place and returns that same instance, not a copy.
            this.RenameElement(filterElement, filterElement.Name + count);

            return filterElement;
        }
        #endregion
    } 
    #endregion
}
