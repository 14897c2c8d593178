/*
 * Wraps one Revit document so that a caller can pick elements interactively, either in the host
 * model or inside linked models, and can load families from disk. Every pick method first clears
 * the current selection, then asks Revit's selection API for one or more references, then turns
 * each reference into an element through the host document. For linked picks, that host element is
 * the link instance, and the real element is then looked up in the linked document. The list
 * pickers rethrow cancellation and turn any other failure into an empty list. LoadFamily reports
 * its errors in a dialog and never throws them.
 */
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.Exceptions;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using Referenced_Element_Planer.SelectionFilters;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ObjectType = Autodesk.Revit.UI.Selection.ObjectType;

namespace Referenced_Element_Planer
{
	public class RevitOperations
	{
		/// <summary>
		/// uiApp and uiDoc are null when the document-only constructor is used, so selection
		/// methods need one of the other two constructors.
		/// </summary>
		private UIApplication uiApp;
		private UIDocument uiDoc;
		private Autodesk.Revit.ApplicationServices.Application app;
		private Autodesk.Revit.DB.Document doc;


		public RevitOperations(ExternalCommandData commandData)
		{
			uiApp = commandData.Application;
			uiDoc = uiApp.ActiveUIDocument;
			app = uiApp.Application;
			doc = uiDoc.Document;
		}
		public RevitOperations(UIApplication uiApp)
		{
			this.uiApp = uiApp;
			this.uiDoc = uiApp.ActiveUIDocument;
			this.app = uiApp.Application;
			this.doc = uiDoc.Document;
		}
		/// <summary>
		/// Sets no UI objects, so ClearSelection and every Pick method fail on an instance built
		/// here; only the document lookups and LoadFamily work.
		/// </summary>
		public RevitOperations(Autodesk.Revit.DB.Document doc)
		{
			this.uiApp = null;
			this.uiDoc = null;
			this.app = doc.Application;
			this.doc = doc;
		}

		#region Base Methods
		public string FileName => doc.Title;

		///
		/// Ongoing: This is a function that Activates Volume Calculation; the logic within it should not be used elsewhere; thus this is a private function!
		///
		private void ActivateVolumeCalculation()
		{
			// Opens its own transaction, so it cannot run while another transaction on the same
			// document is already open.
			using (Transaction t = new Transaction(doc, "Activating Volume Calculation"))
			{
				t.Start();
				AreaVolumeSettings r = AreaVolumeSettings.GetAreaVolumeSettings(doc);
				r.ComputeVolumes = true;
				t.Commit();
			}
		}
		
		/// <summary>
		/// Both lookups resolve against the host document only; linked elements need the link
		/// document instead.
		/// </summary>
		public Element GetElementbyElementId(ElementId elementId) => doc.GetElement(elementId);
		public Element GetElementbyReference(Reference reference) => doc.GetElement(reference);

		/// <summary>
		/// Clears the selection with an empty id list, so elements selected beforehand are not
		/// carried into the next pick prompt.
		/// </summary>
		public void ClearSelection() => uiDoc.Selection.SetElementIds(new List<ElementId>());

		public Element PickElement(string statusPropmt)
		{
			ClearSelection();
			// PickObject throws OperationCanceledException when the user escapes, and this method
			// lets it reach the caller.
			Reference reference = uiDoc.Selection.PickObject(ObjectType.Element, statusPropmt);
			return GetElementbyReference(reference);
		}

		public Element PickElementFromRevitLink(string statusPropmt)
		{
			ClearSelection();
			Reference reference = uiDoc.Selection.PickObject(ObjectType.LinkedElement, statusPropmt);
			// The reference names the RevitLinkInstance in the host; its LinkedElementId is only
			// meaningful inside that link's document, hence the two-step lookup.
			return (GetElementbyReference(reference) as RevitLinkInstance).GetLinkDocument().GetElement(reference.LinkedElementId);
		}

		public List<Element> PickElements(string statusPropmt)
		{
			ClearSelection();
			try
			{
				// DefaultIfEmpty means an empty pick returns a list holding one null element
				// rather than an empty list, so callers must check for null entries.
				return uiDoc.Selection.PickObjects(ObjectType.Element, statusPropmt).Select(x => GetElementbyReference(x)).DefaultIfEmpty().ToList();
			}
			catch (Autodesk.Revit.Exceptions.OperationCanceledException ex)
			{
				// Cancellation is rethrown so callers can tell an aborted pick apart from a failed
				// one, which returns an empty list below.
				throw ex;
			}
			catch (Exception)
			{
				return new List<Element>();
			}
		}
		public List<Element> PickElementsFromRevitLinks(string statusPropmt)
		{
			ClearSelection();
			try
			{
				// The first pass records each picked reference together with the link instance it
				// came from; a reference whose host element is not a link maps to null.
				Dictionary<Reference, RevitLinkInstance> referenceElements = new Dictionary<Reference, RevitLinkInstance>();
				foreach (Reference reference in uiDoc.Selection.PickObjects(ObjectType.LinkedElement, statusPropmt))
				{
					referenceElements.Add(reference, GetElementbyReference(reference) as RevitLinkInstance);
				}
				List<Element> elements = new List<Element>();
				// The second pass skips references whose link instance is null and elements that
				// cannot be found, so unlike PickElements this result can truly be empty.
				foreach (Reference reference in referenceElements.Keys)
				{
					if (referenceElements[reference] != null)
					{
						Element e = referenceElements[reference].GetLinkDocument().GetElement(reference.LinkedElementId);
						if (e != null)
						{ elements.Add(e); }
					}
				}
				return elements;
			}
			catch (Autodesk.Revit.Exceptions.OperationCanceledException ex)
			{
				throw ex;
			}
			catch (Exception)
			{
				return new List<Element>();
			}
		}
		public FamilyInstance PickFamilyInstance(string statusPropmt)
		{
			ClearSelection();
			// The SelectionFilter limits what can be picked; the as cast still gives null if the
			// element is not a FamilyInstance.
			Reference reference = uiDoc.Selection.PickObject(ObjectType.Element, new SelectionFilter(typeof(FamilyInstance)), statusPropmt);
			return GetElementbyReference(reference) as FamilyInstance;
		}

		public FamilyInstance PickFamilyInstance(FamilyInstance unallowableElement, string statusPropmt)
		{
			ClearSelection();
			// The element to exclude is passed to the filter together with the type; how it is
			// used there decides what stays pickable.
			Reference reference = uiDoc.Selection.PickObject(ObjectType.Element, new SelectionFilter(typeof(FamilyInstance), unallowableElement), statusPropmt);
			return GetElementbyReference(reference) as FamilyInstance;
		}

		public FamilyInstance PickFamilyInstanceHaving(Family allowableFamily, string statusPropmt)
		{
			ClearSelection();
			// Here the filter is built from a family instead of a type.
			Reference reference = uiDoc.Selection.PickObject(ObjectType.Element, new SelectionFilter(allowableFamily), statusPropmt);
			return GetElementbyReference(reference) as FamilyInstance;
		}

		public FamilyInstance PickFamilyInstanceHaving(Family allowableFamily, FamilyInstance unallowableElement, string statusPropmt)
		{
			ClearSelection();
			Reference reference = uiDoc.Selection.PickObject(ObjectType.Element, new SelectionFilter(allowableFamily, unallowableElement), statusPropmt);
			return GetElementbyReference(reference) as FamilyInstance;
		}

		public FamilyInstance PickFamilyInstanceFromRevitLink(string statusPropmt)
		{
			ClearSelection();
			Reference reference = uiDoc.Selection.PickObject(ObjectType.LinkedElement, new LinkSelectionFilter(typeof(FamilyInstance)), statusPropmt);
			// If the resolved linked element is not a FamilyInstance, the as cast returns null
			// rather than throwing.
			return (GetElementbyReference(reference) as RevitLinkInstance).GetLinkDocument().GetElement(reference.LinkedElementId) as FamilyInstance;
		}

		public FamilyInstance PickFamilyInstanceFromRevitLink(FamilyInstance unallowableElement, string statusPropmt)
		{
			ClearSelection();
			Reference reference = uiDoc.Selection.PickObject(ObjectType.LinkedElement, new LinkSelectionFilter(typeof(FamilyInstance), unallowableElement), statusPropmt);
			return (GetElementbyReference(reference) as RevitLinkInstance).GetLinkDocument().GetElement(reference.LinkedElementId) as FamilyInstance;
		}

		public FamilyInstance PickFamilyInstanceFromRevitLinkHaving(Family allowableFamily, string statusPropmt)
		{
			ClearSelection();
			Reference reference = uiDoc.Selection.PickObject(ObjectType.LinkedElement, new LinkSelectionFilter(allowableFamily), statusPropmt);
			return (GetElementbyReference(reference) as RevitLinkInstance).GetLinkDocument().GetElement(reference.LinkedElementId) as FamilyInstance;
		}

		public FamilyInstance PickFamilyInstanceFromRevitLinkHaving(Family allowableFamily, FamilyInstance unallowableElement, string statusPropmt)
		{
			ClearSelection();
			Reference reference = uiDoc.Selection.PickObject(ObjectType.LinkedElement, new LinkSelectionFilter(allowableFamily, unallowableElement), statusPropmt);
			return (GetElementbyReference(reference) as RevitLinkInstance).GetLinkDocument().GetElement(reference.LinkedElementId) as FamilyInstance;
		}

		public List<FamilyInstance> PickFamilyInstances(string statusPropmt)
		{
			ClearSelection();
			try
			{
				// The Where drops nulls first and DefaultIfEmpty then adds a single null back if
				// nothing is left. For example, three picks that all fail the cast give the list
				// [null] of count 1, not an empty list.
				return uiDoc.Selection.PickObjects(ObjectType.Element, new SelectionFilter(typeof(FamilyInstance)), statusPropmt).Select(x => GetElementbyReference(x) as FamilyInstance).Where(x => x != null).DefaultIfEmpty().ToList();
			}
			catch (Autodesk.Revit.Exceptions.OperationCanceledException ex)
			{
				throw ex;
			}
			catch (Exception)
			{
				return new List<FamilyInstance>();
			}
		}
		public List<FamilyInstance> PickFamilyInstances(FamilyInstance unallowableElement, string statusPropmt)
		{
			ClearSelection();
			try
			{
				// Same pattern as above, so a pick that leaves nothing after filtering also
				// returns [null].
				return uiDoc.Selection.PickObjects(ObjectType.Element, new SelectionFilter(typeof(FamilyInstance), unallowableElement), statusPropmt).Select(x => GetElementbyReference(x) as FamilyInstance).Where(x => x != null).DefaultIfEmpty().ToList();
			}
			catch (Autodesk.Revit.Exceptions.OperationCanceledException ex)
			{
				throw ex;
			}
			catch (Exception)
			{
				return new List<FamilyInstance>();
			}
		}

		public List<FamilyInstance> PickFamilyInstancesHaving(Family allowableFamily, string statusPropmt)
		{
			ClearSelection();
			try
			{
				return uiDoc.Selection.PickObjects(ObjectType.Element, new SelectionFilter(allowableFamily), statusPropmt).Select(x => GetElementbyReference(x) as FamilyInstance).Where(x => x != null).DefaultIfEmpty().ToList();
			}
			catch (Autodesk.Revit.Exceptions.OperationCanceledException ex)
			{
				throw ex;
			}
			catch (Exception)
			{
				return new List<FamilyInstance>();
			}
		}
		public List<FamilyInstance> PickFamilyInstancesHaving(Family allowableFamily, FamilyInstance unallowableElement, string statusPropmt)
		{
			ClearSelection();
			try
			{
				return uiDoc.Selection.PickObjects(ObjectType.Element, new SelectionFilter(allowableFamily, unallowableElement), statusPropmt).Select(x => GetElementbyReference(x) as FamilyInstance).Where(x => x != null).DefaultIfEmpty().ToList();
			}
			catch (Autodesk.Revit.Exceptions.OperationCanceledException ex)
			{
				throw ex;
			}
			catch (Exception)
			{
				return new List<FamilyInstance>();
			}
		}
		public List<FamilyInstance> PickFamilyInstancesFromRevitLinks(string statusPropmt)
		{
			ClearSelection();
			try
			{
				Dictionary<Reference, RevitLinkInstance> referenceElements = new Dictionary<Reference, RevitLinkInstance>();
				// Same two-pass lookup as PickElementsFromRevitLinks, with the link filter applied
				// during picking.
				foreach (Reference reference in uiDoc.Selection.PickObjects(ObjectType.LinkedElement, new LinkSelectionFilter(typeof(FamilyInstance)), statusPropmt))
				{
					referenceElements.Add(reference, GetElementbyReference(reference) as RevitLinkInstance);
				}
				List<FamilyInstance> elements = new List<FamilyInstance>();
				foreach (Reference reference in referenceElements.Keys)
				{
					if (referenceElements[reference] != null)
					{
						// The is pattern both type-checks and skips nulls, so this list holds only
						// real FamilyInstances and may be empty.
						if (referenceElements[reference].GetLinkDocument().GetElement(reference.LinkedElementId) is FamilyInstance element)
						{ elements.Add(element); }
					}
				}
				return elements;
			}
			catch (Autodesk.Revit.Exceptions.OperationCanceledException ex)
			{
				throw ex;
			}
			catch (Exception)
			{
				return new List<FamilyInstance>();
			}
		}
		public List<FamilyInstance> PickFamilyInstancesFromRevitLinks(FamilyInstance unallowableElement, string statusPropmt)
		{
			ClearSelection();
			try
			{
				Dictionary<Reference, RevitLinkInstance> referenceElements = new Dictionary<Reference, RevitLinkInstance>();
				foreach (Reference reference in uiDoc.Selection.PickObjects(ObjectType.LinkedElement, new LinkSelectionFilter(typeof(FamilyInstance), unallowableElement), statusPropmt))
				{
					referenceElements.Add(reference, GetElementbyReference(reference) as RevitLinkInstance);
				}
				List<FamilyInstance> elements = new List<FamilyInstance>();
				foreach (Reference reference in referenceElements.Keys)
				{
					if (referenceElements[reference] != null)
					{
						if (referenceElements[reference].GetLinkDocument().GetElement(reference.LinkedElementId) is FamilyInstance element)
						{ elements.Add(element); }
					}
				}
				return elements;
			}
			catch (Autodesk.Revit.Exceptions.OperationCanceledException ex)
			{
				throw ex;
			}
			catch (Exception)
			{
				return new List<FamilyInstance>();
			}
		}
		public List<FamilyInstance> PickFamilyInstancesFromRevitLinksHaving(Family allowableFamily, string statusPropmt)
		{
			ClearSelection();
			try
			{
				Dictionary<Reference, RevitLinkInstance> referenceElements = new Dictionary<Reference, RevitLinkInstance>();
				// The family-based link filter replaces the type-based one; the resolution passes
				// are identical.
				foreach (Reference reference in uiDoc.Selection.PickObjects(ObjectType.LinkedElement, new LinkSelectionFilter(allowableFamily), statusPropmt))
				{
					referenceElements.Add(reference, GetElementbyReference(reference) as RevitLinkInstance);
				}
				List<FamilyInstance> elements = new List<FamilyInstance>();
				foreach (Reference reference in referenceElements.Keys)
				{
					if (referenceElements[reference] != null)
					{
						if (referenceElements[reference].GetLinkDocument().GetElement(reference.LinkedElementId) is FamilyInstance element)
						{ elements.Add(element); }
					}
				}
				return elements;
			}
			catch (Autodesk.Revit.Exceptions.OperationCanceledException ex)
			{
				throw ex;
			}
			catch (Exception)
			{
				return new List<FamilyInstance>();
			}
		}
		public List<FamilyInstance> PickFamilyInstancesFromRevitLinksHaving(Family allowableFamily, FamilyInstance unallowableElement, string statusPropmt)
		{
			ClearSelection();
			try
			{
				Dictionary<Reference, RevitLinkInstance> referenceElements = new Dictionary<Reference, RevitLinkInstance>();
				// Combines the family and the excluded element in one link filter; elements that
				// do not resolve are still skipped below.
				foreach (Reference reference in uiDoc.Selection.PickObjects(ObjectType.LinkedElement, new LinkSelectionFilter(allowableFamily, unallowableElement), statusPropmt))
				{
					referenceElements.Add(reference, GetElementbyReference(reference) as RevitLinkInstance);
				}
				List<FamilyInstance> elements = new List<FamilyInstance>();
				foreach (Reference reference in referenceElements.Keys)
				{
					if (referenceElements[reference] != null)
					{
						if (referenceElements[reference].GetLinkDocument().GetElement(reference.LinkedElementId) is FamilyInstance element)
						{ elements.Add(element); }
					}
				}
				return elements;
			}
			catch (Autodesk.Revit.Exceptions.OperationCanceledException ex)
			{
				throw ex;
			}
			catch (Exception)
			{
				return new List<FamilyInstance>();
			}
		}

		public Family LoadFamily(string familyPath)
		{
			Family family = null;
			try
			{
				// The path is checked before a transaction opens; a missing file goes straight to
				// the error dialog and returns null.
				if (File.Exists(familyPath))
				{
					using (Transaction t = new Transaction(doc, "Loading Family from file"))
					{
						t.Start();
						// Document.LoadFamily returns false when no family is loaded, for example
						// when the same family is already in the document, and the out value is
						// then null.
						if (!doc.LoadFamily(familyPath, out family))
						{
							// The transaction is committed before throwing, so the using block
							// disposes a transaction that is already finished.
							t.Commit();
							throw new Exception("Error loading Family from: \n\n" + familyPath);
						}
						else
						{
							t.Commit();
						}
					}
				}
				else
				{
					throw new Exception("Error loading Family: \n\nThe file path \"" + familyPath + "\" does not exists!");
				}
			}
			catch (Exception ex)
			{
				// Every error, including ones raised by the Revit API, ends up in this dialog, so
				// callers never see an exception from this method.
				TaskDialog.Show("Load Family", ex.Message);
			}
			// Returns null whenever the load did not succeed, so callers must null-check rather
			// than catch.
			return family;
		}
		#endregion
	}
}
