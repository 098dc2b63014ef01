-- The PostgreSQL objects PostgresHandler's SQL uses: schema kglobal with the three asset tables and
-- the json helper functions, and schema archived holding the same tables for ArchiveIsDeleted.
-- Needs PostGIS (create extension postgis as a superuser first). It may be loaded again.
create schema if not exists kglobal;
create schema if not exists archived;

create table if not exists kglobal.tblasset (
    gid serial primary key,
    foid text,
    featclass text,
    geom geometry,
    fielduser text,
    lastedit timestamp,
    json text,
    company text,
    jobname text,
    inspectjson text,
    syncstatus integer,
    allowdeletion boolean,
    kcapdate timestamp,
    created timestamp default now(),
    modified timestamp default now(),
    project text,
    editable boolean,
    deletable boolean,
    isdeleted boolean default false,
    lastinspectionid text,
    color text
);
-- The line and area tables take their gid from tblasset's sequence.
create table if not exists kglobal.tblasset_line (like kglobal.tblasset including all);
create table if not exists kglobal.tblasset_area (like kglobal.tblasset including all);

create table if not exists archived.tblasset (like kglobal.tblasset);
create table if not exists archived.tblasset_line (like kglobal.tblasset);
create table if not exists archived.tblasset_area (like kglobal.tblasset);

-- The value of a json text's key, the key matched without regard to case.
create or replace function kglobal.jsonvalue(json text, key text) returns text language sql stable as
$$ select value from jsonb_each_text(coalesce(json, '{}')::jsonb) where lower(jsonb_each_text.key) = lower(jsonvalue.key) limit 1 $$;

-- The json text with the key set to the value.
create or replace function kglobal.jsonaddkey(json text, key text, value text) returns text language sql stable as
$$ select (coalesce(json, '{}')::jsonb || jsonb_build_object(key, value))::text $$;

-- The json text with every top-level key lowercased.
create or replace function kglobal.lowerjsonkeys(json text) returns text language sql stable as
$$ select coalesce(jsonb_object_agg(lower(key), value), '{}')::text from jsonb_each(coalesce(json, '{}')::jsonb) $$;

-- PostGIS 3 dropped this older name that PostgresHandler.AddAttributeMiddleInsidePolygon calls.
create or replace function public.st_line_interpolate_point(geometry, float8) returns geometry language sql immutable as
$$ select ST_LineInterpolatePoint($1, $2) $$;
