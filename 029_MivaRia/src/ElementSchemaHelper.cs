/*
 * Supplies the extensible-storage schema that stores a list of element ids, reusing one already
 * registered under its fixed GUID and building it only when the lookup returns null. It also
 * exposes a list holding a second GUID and a snapshot of the schemas loaded in the session.
 */
using System.Collections.Generic;

namespace MivaRia
{

  public static class ElementSchemaHelper
  {
    /// <summary>
    /// Get Schema
    /// </summary>
    /// <returns>Schema</returns>
    public static Autodesk.Revit.DB.ExtensibleStorage.Schema GetElementSchema()
    {
      Autodesk.Revit.DB.ExtensibleStorage.Schema schema =
        Autodesk.Revit.DB.ExtensibleStorage.Schema.Lookup(GetElementSchemaId());

      // Looking up first avoids building a second schema under a GUID that Revit already has.
      if (null == schema)
        schema = CreateElementSchema();

      return schema;
    }

    /// <summary>
    /// Create Schema
    /// </summary>
    /// <returns>Schema</returns>
    private static Autodesk.Revit.DB.ExtensibleStorage.Schema CreateElementSchema()
    {
      Autodesk.Revit.DB.ExtensibleStorage.SchemaBuilder schemaBuilder =
        new Autodesk.Revit.DB.ExtensibleStorage.SchemaBuilder(GetElementSchemaId());

      schemaBuilder.SetReadAccessLevel(
        Autodesk.Revit.DB.ExtensibleStorage.AccessLevel.Public);

      schemaBuilder.SetWriteAccessLevel(
        Autodesk.Revit.DB.ExtensibleStorage.AccessLevel.Vendor);

      schemaBuilder.SetVendorId("ADSK");
      schemaBuilder.SetSchemaName("ListOfElementIdsSchema");
      schemaBuilder.SetDocumentation("A stored location value representing an interfering elementId list.");
      schemaBuilder.AddArrayField("ElementIdList", typeof(Autodesk.Revit.DB.ElementId));
      return schemaBuilder.Finish();
    }

    private static System.Guid GetElementSchemaId() => new System.Guid("88165C50-5C75-4AC7-ADE3-B12F41AE0700");


    public static List<System.Guid> OldSchemaIds { get; private set; } = new List<System.Guid>
    {
      new System.Guid("34E74344-122A-4FAC-B51E-1D6ED528ECF7")
    };

    /// <summary>
    /// Read from Revit once, when the static fields are initialised; nothing here reassigns it, so
    /// schemas registered later do not appear.
    /// </summary>
    public static IList<Autodesk.Revit.DB.ExtensibleStorage.Schema> SchemaList { get; private set; } =
      Autodesk.Revit.DB.ExtensibleStorage.Schema.ListSchemas();

  }
}
