/*
 * Provides a Revit extensible-storage schema with two length fields for opening offsets, reusing
 * the registered schema when found and building it otherwise.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using System;
using System.Collections.Generic;

namespace MivaRia;

public static class OpeningOffsetSchemaHelper
{
    private static Guid GetElementSchemaId()
    {
        // A fixed id lets Lookup find the same schema in every session and document.
        return new Guid("84F09090-44D5-453A-B391-D53323F74697");
    }

    public static List<Guid> OldSchemaIds { get; private set; } = new List<Guid>();

    public static Schema GetElementSchema()
    {
        // Lookup returns null when no schema with this id is registered yet, which leads to
        // creation.
        Schema schema = Schema.Lookup(GetElementSchemaId());
        if (schema != null) return schema;

        // Create the schema
        return CreateElementSchema();
    }

    private static Schema CreateElementSchema()
    {
        var builder = new SchemaBuilder(GetElementSchemaId());
        
        builder.SetReadAccessLevel(AccessLevel.Public);
        // Any add-in may read these fields, but only the vendor set below may write them.
        builder.SetWriteAccessLevel(AccessLevel.Vendor);
        builder.SetVendorId("ADSK");
        builder.SetSchemaName("OpeningOffsetsSchema");
        builder.SetDocumentation("Stored values representing opening offsets.");

        // Tagging the field as a length unit means its values are stored in Revit's internal
        // length units.
        builder.AddSimpleField("OpeningOffsetX", typeof(double)).SetUnitType(UnitType.UT_Length);
        builder.AddSimpleField("OpeningOffsetY", typeof(double)).SetUnitType(UnitType.UT_Length);

        return builder.Finish();
    }
}
