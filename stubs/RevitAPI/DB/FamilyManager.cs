// Stand-in for Revit's FamilyManager: the parameters of a family document (FamilyParameter: added, replaced, removed, set,
// driven by formulas). Changes need an open transaction and roll back with it.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class FamilyManager
    {
        private readonly Document doc;
        internal readonly List<FamilyParameter> parameters = new List<FamilyParameter>();

        internal FamilyManager(Document doc) { this.doc = doc; }

        public IList<FamilyParameter> Parameters { get { return parameters.ToList(); } }

        public FamilyParameter get_Parameter(string name) { return parameters.FirstOrDefault(p => p.Definition.Name == name); }

        public FamilyParameter AddParameter(string parameterName, BuiltInParameterGroup parameterGroup, ParameterType parameterType, bool isInstance)
        {
            return Add(new FamilyParameter(parameterName, parameterGroup, parameterType, isInstance, Guid.Empty));
        }

        public FamilyParameter AddParameter(ExternalDefinition familyDefinition, BuiltInParameterGroup parameterGroup, bool isInstance)
        {
            if (familyDefinition == null) throw new Autodesk.Revit.Exceptions.ArgumentNullException("familyDefinition");
            return Add(new FamilyParameter(familyDefinition.Name, parameterGroup, familyDefinition.ParameterType, isInstance, familyDefinition.GUID));
        }

        /// <summary>Puts a family parameter of the new name in the place of the current one (its value goes with it).</summary>
        public FamilyParameter ReplaceParameter(FamilyParameter currentParameter, string parameterName, BuiltInParameterGroup parameterGroup, bool isInstance)
        {
            return Replace(currentParameter, new FamilyParameter(parameterName, parameterGroup, currentParameter.Definition.ParameterType, isInstance, Guid.Empty));
        }

        public FamilyParameter ReplaceParameter(FamilyParameter currentParameter, ExternalDefinition familyDefinition, BuiltInParameterGroup parameterGroup, bool isInstance)
        {
            return Replace(currentParameter, new FamilyParameter(familyDefinition.Name, parameterGroup, familyDefinition.ParameterType, isInstance, familyDefinition.GUID));
        }

        public void RemoveParameter(FamilyParameter familyParameter)
        {
            Changed("removed family parameter " + familyParameter.Definition.Name);
            if (!parameters.Remove(familyParameter)) throw new Autodesk.Revit.Exceptions.ArgumentException("The parameter is not a parameter of this family.", "familyParameter");
        }

        public void Set(FamilyParameter familyParameter, double value) { Put(familyParameter, StorageType.Double, value); }
        public void Set(FamilyParameter familyParameter, int value) { Put(familyParameter, StorageType.Integer, value); }
        public void Set(FamilyParameter familyParameter, string value) { Put(familyParameter, StorageType.String, value); }
        public void Set(FamilyParameter familyParameter, ElementId value) { Put(familyParameter, StorageType.ElementId, value); }

        public void SetFormula(FamilyParameter familyParameter, string formula)
        {
            if (!string.IsNullOrEmpty(formula) && !familyParameter.CanAssignFormula)
                throw new Autodesk.Revit.Exceptions.InvalidOperationException("The parameter \"" + familyParameter.Definition.Name + "\" cannot take a formula.");
            Changed("family parameter " + familyParameter.Definition.Name + " = " + formula);
            // Any non-empty text is stored here without being parsed, and it never computes Value;
            // Revit checks the formula, throws on one it cannot read, and drives the parameter's
            // value from it.
            familyParameter.Formula = string.IsNullOrEmpty(formula) ? null : formula;
        }

        private FamilyParameter Add(FamilyParameter p)
        {
            Changed("added family parameter " + p.Definition.Name);
            if (get_Parameter(p.Definition.Name) != null)
                throw new Autodesk.Revit.Exceptions.InvalidOperationException("The parameter name \"" + p.Definition.Name + "\" is already in use.");
            parameters.Add(p);
            return p;
        }

        private FamilyParameter Replace(FamilyParameter current, FamilyParameter p)
        {
            if (get_Parameter(p.Definition.Name) != null && p.Definition.Name != current.Definition.Name)
                throw new Autodesk.Revit.Exceptions.InvalidOperationException("The parameter name \"" + p.Definition.Name + "\" is already in use.");
            Changed("replaced family parameter " + current.Definition.Name + " by " + p.Definition.Name);
            p.Value = current.Value;
            p.Formula = current.Formula;
            parameters[parameters.IndexOf(current)] = p;
            return p;
        }

        /// <summary>
        /// The stub keeps one value per parameter and has no family types; Revit's Set writes the
        /// value of the family's CurrentType and throws when there is no current type.
        /// </summary>
        private void Put(FamilyParameter p, StorageType kind, object value)
        {
            if (p.StorageType != kind) throw new Autodesk.Revit.Exceptions.ArgumentException("The value does not fit the parameter's storage type " + p.StorageType + ".", "value");
            if (p.IsDeterminedByFormula)
                throw new Autodesk.Revit.Exceptions.InvalidOperationException("The parameter \"" + p.Definition.Name + "\" is determined by a formula.");
            Changed("family parameter " + p.Definition.Name + " = " + Convert.ToString(value, CultureInfo.InvariantCulture));
            p.Value = value;
        }

        private void Changed(string what)
        {
            if (!doc.IsFamilyDocument) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The document is not a family document.");
            doc.RequireTransaction();
            doc.familyChanges.Add(what);
        }
    }
}
