-- Part of the SQL Server stand-in: the T-SQL functions and operators that the library's SQL uses,
-- made in schema tsql of the stand-in's own PostgreSQL database. The stand-in puts tsql on the
-- search path ahead of pg_catalog, so these win over PostgreSQL's own of the same name.
CREATE SCHEMA IF NOT EXISTS tsql;

-- getdate(): the statement's time, at the precision of datetime.
CREATE OR REPLACE FUNCTION tsql.getdate() RETURNS timestamp(3)
    LANGUAGE sql STABLE AS 'SELECT statement_timestamp()::timestamp(3)';

-- datediff(day, a, b): the days between the dates of a and b (the one unit that is sent).
CREATE OR REPLACE FUNCTION tsql.datediff(unit text, a timestamp, b timestamp) RETURNS int
    LANGUAGE sql IMMUTABLE AS $$ SELECT b::date - a::date WHERE unit = 'day' $$;

-- dateadd(unit, n, days): an int date is a count of days since 1900-01-01.
CREATE OR REPLACE FUNCTION tsql.dateadd(unit text, n int, days int) RETURNS timestamp(3)
    LANGUAGE sql IMMUTABLE AS $$
    SELECT (timestamp '1900-01-01' + make_interval(days => days) + make_interval(days => n))::timestamp(3)
    WHERE unit = 'day' $$;

CREATE OR REPLACE FUNCTION tsql.datepart(unit text, d timestamp) RETURNS int
    LANGUAGE sql IMMUTABLE AS 'SELECT date_part(unit, d)::int';

-- 'text' + x concatenates strings.
CREATE OR REPLACE FUNCTION tsql.textplus(a text, b text) RETURNS text
    LANGUAGE sql IMMUTABLE STRICT AS 'SELECT a || b';
DROP OPERATOR IF EXISTS tsql.+ (text, text);
CREATE OPERATOR tsql.+ (LEFTARG = text, RIGHTARG = text, FUNCTION = tsql.textplus);

-- sum of an int column is int, and of a bigint column bigint.
DROP AGGREGATE IF EXISTS tsql.sum(int4);
CREATE AGGREGATE tsql.sum(int4) (SFUNC = int4pl, STYPE = int4);
DROP AGGREGATE IF EXISTS tsql.sum(int8);
CREATE AGGREGATE tsql.sum(int8) (SFUNC = int8pl, STYPE = int8);

-- EXEC sp_rename 'table.column', 'new name', 'COLUMN'
CREATE OR REPLACE PROCEDURE tsql.sp_rename(objname text, newname text, objtype text)
    LANGUAGE plpgsql AS $$
BEGIN
    IF upper(objtype) <> 'COLUMN' THEN
        RAISE EXCEPTION 'sp_rename: object type % is not carried', objtype;
    END IF;
    EXECUTE format('ALTER TABLE %I RENAME COLUMN %I TO %I',
        split_part(objname, '.', 1), split_part(objname, '.', 2), newname);
END $$;
