/*
 * Supplies the extensible-storage schema for stored database data: a file name, a folder and the
 * file's raw bytes. GetDocumentSchema reuses a schema already registered under the fixed GUID and
 * builds one only when the lookup finds none.
 */
namespace MivaRia
{
  public static class DocumentSchemaHelper
  {
    /// <summary>
    /// Get Schema
    /// </summary>
    /// <returns>Schema</returns>
    public static Autodesk.Revit.DB.ExtensibleStorage.Schema GetDocumentSchema()
    {
      Autodesk.Revit.DB.ExtensibleStorage.Schema schema =
        Autodesk.Revit.DB.ExtensibleStorage.Schema.Lookup(GetDocumentSchemaId());

      if (null != schema)
        return schema;

      return CreateDocumentSchema();
    }

    /// <summary>
    /// Create Schema
    /// </summary>
    /// <returns>Schema</returns>
    private static Autodesk.Revit.DB.ExtensibleStorage.Schema CreateDocumentSchema()
    {
      Autodesk.Revit.DB.ExtensibleStorage.SchemaBuilder schemaBuilder =
        new Autodesk.Revit.DB.ExtensibleStorage.SchemaBuilder(GetDocumentSchemaId());

      // Anyone may read entities of this schema, while writing is limited to add-ins whose vendor
      // id matches the one set below.
      schemaBuilder.SetReadAccessLevel(
        Autodesk.Revit.DB.ExtensibleStorage.AccessLevel.Public);

      schemaBuilder.SetWriteAccessLevel(
        Autodesk.Revit.DB.ExtensibleStorage.AccessLevel.Vendor);
      schemaBuilder.SetVendorId("ADSK");
      schemaBuilder.SetSchemaName("DatabaseFileSchema");
      schemaBuilder.AddSimpleField("DatabaseFilename", typeof(string)).SetDocumentation("Database file name");
      schemaBuilder.AddSimpleField("Folder", typeof(string)).SetDocumentation("Database file folder name");
      schemaBuilder.AddArrayField("DbData", typeof(byte)).SetDocumentation("Database data");

      // Finish registers the schema, and from then on its fields are fixed under this GUID.
      return schemaBuilder.Finish();
    }

    private static System.Guid GetDocumentSchemaId() => new System.Guid("2928DB5E-A26C-4015-ABE9-BE9509001B79");
  }
}
