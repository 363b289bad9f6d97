-- DB2 stand-in: gives PostgreSQL the two DB2 names that Db2DataSourceItem's SQL uses.
-- IDENTITY_VAL_LOCAL(): the last identity value generated on this connection.
CREATE OR REPLACE FUNCTION public.identity_val_local() RETURNS bigint LANGUAGE sql STABLE AS 'SELECT lastval()';
-- DOUBLE: the type that OptimisticAllFields casts Double columns to.
CREATE DOMAIN public.double AS double precision;
