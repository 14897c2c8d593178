using Autodesk.Revit.DB;

namespace SplitMEPElements
{
    class Convert
    {
        /// <summary>
        /// Rechnet einen Wert aus den internen Einheiten (feet) in die Anzeigeeinheit des Dokuments um
        /// </summary>
        /// <param name="decimalFeet"> Wert in internen Einheiten (feet) </param>
        /// <param name="document"> Revit Dokument </param>
        /// <returns>Der Wert in der Anzeigeeinheit des Dokuments</returns>
        public static double ConvertValueDocumentUnits(double decimalFeet, Document document)

        {
            // Reads the display unit the document uses for this unit type.
            FormatOptions format = document.GetUnits().GetFormatOptions((UnitType)43);
            return UnitUtils.ConvertFromInternalUnits(decimalFeet, format.DisplayUnits);
        }
        /// <summary>
        /// Wandelt Wert in gewaehlter Einheit in feet um, z.B. inches
        /// </summary>
        /// <param name="unitValue"> Zu konvertierende Wert </param>
        /// <param name="document"> Revit Dokument </param>
        /// <returns> Diese Funktion gibt den umgewandelten Wert zurueck </returns>
        public static double ConvertValueToFeet(double unitValue, Document document)
        {
            // Returns early for 0 because the converted value would also be 0, and the division
            // below would give NaN.
            if (unitValue == 0)
                return 0;
            double inch = ConvertValueDocumentUnits(unitValue, document);
            // The result equals unitValue squared divided by the display-unit value. It depends on
            // the document's current display unit.
            double factor = unitValue / inch;
            return unitValue * factor;
        }
    }
}
