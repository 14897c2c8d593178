using System;
using System.Security.Cryptography;
using System.Text;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;

namespace DalroMex
{
    /// <summary>
    /// Keeps a named GUID in the document's extensible storage, on the project information
    /// element, e.g. "GUID_project_identifier", the key of a project's MagicWall settings.
    /// </summary>
    public static class NamedGuidStorage
    {
        const string FieldName = "Guid";

        /// <summary>
        /// True and the stored GUID when the document holds one under this name. Otherwise, with
        /// create, a new GUID is stored in its own transaction and true returned; false when
        /// nothing is stored (or storing failed), guid then being Guid.Empty.
        /// </summary>
        public static bool Get(Document doc, string name, out Guid guid, bool create)
        {
            guid = Guid.Empty;
            // One schema per name; its GUID is derived from the name so that it is the same in
            // every session.
            Guid schemaGuid;
            using (MD5 md5 = MD5.Create())
            {
                schemaGuid = new Guid(md5.ComputeHash(Encoding.UTF8.GetBytes("DalroMex.NamedGuidStorage." + name)));
            }
            Element owner = doc.ProjectInformation;
            Schema schema = Schema.Lookup(schemaGuid);
            if (schema != null)
            {
                Entity entity = owner.GetEntity(schema);
                if (entity != null && entity.IsValid())
                {
                    guid = entity.Get<Guid>(FieldName);
                    return true;
                }
            }
            if (!create)
                return false;
            try
            {
                if (schema == null)
                {
                    SchemaBuilder builder = new SchemaBuilder(schemaGuid);
                    builder.SetSchemaName(name);
                    builder.AddSimpleField(FieldName, typeof(Guid));
                    schema = builder.Finish();
                }
                Entity entity = new Entity(schema);
                Guid newGuid = Guid.NewGuid();
                entity.Set<Guid>(FieldName, newGuid);
                using (Transaction t = new Transaction(doc, "Store " + name))
                {
                    t.Start();
                    owner.SetEntity(entity);
                    t.Commit();
                }
                guid = newGuid;
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
