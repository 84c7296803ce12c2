-- Stand-in for SQL Server on PostgreSQL: the T-SQL pieces that the program's statements and the
-- schemas use, loaded into each stand-in database before its tables. The search path that the
-- SqlClient stand-in sets (dbo, then public) reaches them.
CREATE SCHEMA dbo;
CREATE DOMAIN datetime AS timestamp;
CREATE FUNCTION getdate() RETURNS timestamp LANGUAGE sql STABLE AS 'SELECT localtimestamp';
CREATE FUNCTION year(timestamp) RETURNS int LANGUAGE sql IMMUTABLE AS 'SELECT extract(year FROM $1)::int';
CREATE FUNCTION month(timestamp) RETURNS int LANGUAGE sql IMMUTABLE AS 'SELECT extract(month FROM $1)::int';
