// Stand-in for the EntityFramework6.Npgsql package (not served here): the provider manifest, i.e.
// the PostgreSQL store types and how EF's primitive types map onto them.
using System.Data.Entity.Core.Common;
using System.Data.Entity.Core.Metadata.Edm;
using System.IO;
using System.Xml;

namespace Npgsql
{
    internal sealed class NpgsqlProviderManifest : DbXmlEnabledProviderManifest
    {
        public const string Token = "15";

        private const string Unbounded = "<Unicode DefaultValue='true' Constant='true'/><FixedLength DefaultValue='false' Constant='true'/>";
        private const string P = "<Precision Minimum='0' Maximum='6' DefaultValue='6' Constant='false'/>";
        /// <summary>
        /// Only these ten store types are declared, so any other PostgreSQL type has no mapping in
        /// this stub; the package's manifest declares more, such as date, time and bpchar.
        /// </summary>
        private static readonly string Xml =
            "<ProviderManifest Namespace='Npgsql' xmlns='http://schemas.microsoft.com/ado/2006/04/edm/providermanifest'><Types>" +
            T("bool", "Boolean") + T("int2", "Int16") + T("int4", "Int32") + T("int8", "Int64") +
            T("float4", "Single") + T("float8", "Double") + T("uuid", "Guid") + T("interval", "Time", P) + T("timestamp", "DateTime", P) + T("timestamptz", "DateTimeOffset", P) +
            T("numeric", "Decimal", "<Precision Minimum='1' Maximum='1000' DefaultValue='18' Constant='false'/><Scale Minimum='0' Maximum='1000' DefaultValue='2' Constant='false'/>") +
            T("text", "String", "<MaxLength DefaultValue='1073741823' Constant='true'/>" + Unbounded) +
            T("varchar", "String", "<MaxLength Minimum='1' Maximum='10485760' DefaultValue='10485760' Constant='false'/>" + Unbounded) +
            T("bytea", "Binary", "<MaxLength DefaultValue='2147483647' Constant='true'/><FixedLength DefaultValue='false' Constant='true'/>") +
            "</Types></ProviderManifest>";

        private static string T(string name, string kind, string facets = null)
            => $"<Type Name='{name}' PrimitiveTypeKind='{kind}'>" + (facets == null ? "" : "<FacetDescriptions>" + facets + "</FacetDescriptions>") + "</Type>";

        public static readonly NpgsqlProviderManifest Instance = new NpgsqlProviderManifest(); // after Xml: static fields start in order

        private NpgsqlProviderManifest() : base(XmlReader.Create(new StringReader(Xml))) { }

        public override bool SupportsEscapingLikeArgument(out char escapeCharacter)
        {
            escapeCharacter = '\\';
            return true;
        }

        public override string EscapeLikeArgument(string argument)
            => argument.Replace("\\", "\\\\").Replace("%", "\\%").Replace("_", "\\_");

        /// <summary>
        /// Every information type throws in this stub, whereas the package's manifest returns its
        /// store schema definition and mapping from embedded files.
        /// </summary>
        protected override XmlReader GetDbInformation(string informationType)
            => throw new System.Data.Entity.Core.ProviderIncompatibleException("No " + informationType + " in this provider.");

        public override TypeUsage GetEdmType(TypeUsage storeType)
        {
            var name = storeType.EdmType.Name;
            var kind = ((PrimitiveType)storeType.EdmType).PrimitiveTypeKind;
            var edm = PrimitiveType.GetEdmPrimitiveType(kind);
            switch (name)
            {
                case "text": return TypeUsage.CreateStringTypeUsage(edm, true, false);
                case "varchar":
                    return storeType.Facets.TryGetValue("MaxLength", false, out var m) && !m.IsUnbounded && m.Value != null
                        ? TypeUsage.CreateStringTypeUsage(edm, true, false, (int)m.Value)
                        : TypeUsage.CreateStringTypeUsage(edm, true, false);
                case "bytea": return TypeUsage.CreateBinaryTypeUsage(edm, false);
                case "numeric":
                    return TypeUsage.CreateDecimalTypeUsage(edm, Facet(storeType, "Precision", 18), Facet(storeType, "Scale", 2));
                default: return TypeUsage.CreateDefaultTypeUsage(edm);
            }
        }

        public override TypeUsage GetStoreType(TypeUsage edmType)
        {
            var kind = ((PrimitiveType)edmType.EdmType).PrimitiveTypeKind;
            var types = StoreTypeNameToStorePrimitiveType;
            switch (kind)
            {
                case PrimitiveTypeKind.String:
                    return edmType.Facets.TryGetValue("MaxLength", false, out var m) && !m.IsUnbounded && m.Value != null
                        ? TypeUsage.CreateStringTypeUsage(types["varchar"], true, false, (int)m.Value)
                        : TypeUsage.CreateStringTypeUsage(types["text"], true, false);
                case PrimitiveTypeKind.Binary: return TypeUsage.CreateBinaryTypeUsage(types["bytea"], false);
                case PrimitiveTypeKind.Decimal:
                    return TypeUsage.CreateDecimalTypeUsage(types["numeric"], Facet(edmType, "Precision", 18), Facet(edmType, "Scale", 2));
                default: return TypeUsage.CreateDefaultTypeUsage(types[SqlGenerator.TypeName(kind)]);
            }
        }

        private static byte Facet(TypeUsage t, string name, byte dflt)
            => t.Facets.TryGetValue(name, false, out var f) && f.Value is byte b ? b : dflt;
    }
}
