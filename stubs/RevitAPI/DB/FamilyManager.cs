// Stand-in for Revit's FamilyManager: the parameters of a family document (added, set, driven by formulas); changes need an open transaction.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class FamilyManager
    {
        private readonly Document doc;

        internal FamilyManager(Document doc) { this.doc = doc; }

        public IList<FamilyParameter> Parameters { get { return doc.familyParameters.ToList(); } }

        public FamilyParameter get_Parameter(string name) { return doc.familyParameters.FirstOrDefault(p => p.Definition.Name == name); }

        public FamilyParameter AddParameter(string parameterName, BuiltInParameterGroup parameterGroup, ParameterType parameterType, bool isInstance)
        {
            return Add(new FamilyParameter(parameterName, parameterGroup, parameterType, isInstance, Guid.Empty));
        }

        public FamilyParameter AddParameter(ExternalDefinition familyDefinition, BuiltInParameterGroup parameterGroup, bool isInstance)
        {
            if (familyDefinition == null) throw new Autodesk.Revit.Exceptions.ArgumentNullException("familyDefinition");
            return Add(new FamilyParameter(familyDefinition.Name, parameterGroup, familyDefinition.ParameterType, isInstance, familyDefinition.GUID));
        }

        private FamilyParameter Add(FamilyParameter p)
        {
            doc.RequireTransaction();
            if (get_Parameter(p.Definition.Name) != null)
                throw new Autodesk.Revit.Exceptions.ArgumentException("The parameter name \"" + p.Definition.Name + "\" is already in use.", "parameterName");
            doc.familyParameters.Add(p);
            doc.FamilyChanged("added parameter \"" + p.Definition.Name + "\"");
            return p;
        }

        public void SetFormula(FamilyParameter familyParameter, string formula)
        {
            doc.RequireTransaction();
            if (formula != null && !familyParameter.CanAssignFormula)
                throw new Autodesk.Revit.Exceptions.InvalidOperationException("The parameter \"" + familyParameter.Definition.Name + "\" cannot take a formula.");
            familyParameter.Formula = formula;
            doc.FamilyChanged("formula of \"" + familyParameter.Definition.Name + "\" = " + formula);
        }

        public void Set(FamilyParameter familyParameter, double value) { Put(familyParameter, StorageType.Double, value); }
        public void Set(FamilyParameter familyParameter, int value) { Put(familyParameter, StorageType.Integer, value); }
        public void Set(FamilyParameter familyParameter, string value) { Put(familyParameter, StorageType.String, value); }
        public void Set(FamilyParameter familyParameter, ElementId value) { Put(familyParameter, StorageType.ElementId, value); }

        private void Put(FamilyParameter p, StorageType kind, object value)
        {
            doc.RequireTransaction();
            if (p.StorageType != kind)
                throw new Autodesk.Revit.Exceptions.ArgumentException("The value does not match the storage type of \"" + p.Definition.Name + "\".", "value");
            if (p.IsDeterminedByFormula)
                throw new Autodesk.Revit.Exceptions.InvalidOperationException("The parameter \"" + p.Definition.Name + "\" is determined by a formula.");
            p.value = value;
            doc.FamilyChanged("\"" + p.Definition.Name + "\" = " + Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture));
        }
    }
}
