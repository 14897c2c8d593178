namespace PositionNumbers
{
    using System.Linq;
    using Autodesk.Revit.DB;

    public partial class ManagePosNumbers
    {
        /// <summary>
        /// Gives an element without a system abbreviation one made from its system name: the first
        /// four letters or digits, upper case (e.g. "Steinzeugmanifold" gives "STEI"). Runs in its
        /// own transaction, inside the caller's transaction group.
        /// </summary>
        private static void createAbbreviationFromName(Document doc, Element element, string sysName)
        {
            Parameter abbrevParam = element.get_Parameter(BuiltInParameter.RBS_DUCT_PIPE_SYSTEM_ABBREVIATION_PARAM);
            if (abbrevParam == null || abbrevParam.IsReadOnly)
            {
                return;
            }
            string abbrev = new string(sysName.Where(char.IsLetterOrDigit).Take(4).ToArray()).ToUpperInvariant();
            using (Transaction trans = new Transaction(doc))
            {
                trans.Start("set DUCT_PIPE_SYSTEM_ABBREVIATION");
                abbrevParam.Set(abbrev);
                trans.Commit();
            }
        }
    }
}
