-- Stand-in for SQL Server: the SQL Server functions that the library's SQL calls, written for
-- PostgreSQL, and the proposal database's own functions as plain stand-ins.
CREATE SCHEMA IF NOT EXISTS dbo;

-- isnull(a, b): b where a is NULL. Like types resolve to one type; an integer with text counts
-- '' as 0, as VMsgDocument.GetSearchResult's RevProposalId needs.
CREATE FUNCTION public.isnull(anycompatible, anycompatible) RETURNS anycompatible
    LANGUAGE sql IMMUTABLE AS 'SELECT coalesce($1, $2)';
CREATE FUNCTION public.isnull(integer, text) RETURNS integer
    LANGUAGE sql IMMUTABLE AS 'SELECT coalesce($1, coalesce(nullif($2, ''''), ''0'')::integer)';

CREATE FUNCTION public.getdate() RETURNS timestamp
    LANGUAGE sql STABLE AS 'SELECT localtimestamp';

-- year(d): as in SQL Server, a date held as text is read as a date.
CREATE FUNCTION public.year(text) RETURNS integer
    LANGUAGE sql IMMUTABLE AS 'SELECT extract(year FROM $1::timestamp)::integer';

-- The proposal system's functions belong to another database; these stand-ins answer NULL,
-- which the calling SQL turns into ''.
CREATE FUNCTION dbo.CheckRevProposalCC(varchar, varchar) RETURNS varchar
    LANGUAGE sql IMMUTABLE AS 'SELECT NULL::varchar';
CREATE FUNCTION dbo.CheckProposalOCC(varchar) RETURNS varchar
    LANGUAGE sql IMMUTABLE AS 'SELECT NULL::varchar';
CREATE FUNCTION dbo.GetReviseProposalId(varchar, varchar) RETURNS integer
    LANGUAGE sql IMMUTABLE AS 'SELECT NULL::integer';
