-- Stand-in CARTO account's tables (stubs/carto): the three asset tables as CARTO holds them, keyed
-- by cartodb_id with the geometry in the_geom. It may be loaded again.
create table if not exists tblasset (
    cartodb_id serial primary key,
    the_geom geometry(Geometry, 4326),
    foid text,
    featclass text,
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
create table if not exists tblasset_line (like tblasset including all);
create table if not exists tblasset_area (like tblasset including all);
