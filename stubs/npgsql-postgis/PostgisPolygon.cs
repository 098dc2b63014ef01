// Stand-in for NpgsqlTypes.PostgisPolygon, the PostGIS polygon type of Npgsql 3.2 (Npgsql 4.1.2,
// which is served here, moved it to a plugin that is not). PostgresHandler names it only as the
// parameter type of AddAttributeInsidePolygonGeom, which nothing calls: the type alone is held.
namespace NpgsqlTypes
{
    public class PostgisPolygon
    {
    }
}
