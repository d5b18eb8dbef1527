-- T-SQL functions and operators PostgreSQL lacks, for the SQL Server stand-in (stubs/sqlserver).
-- Loaded first into talvitradata and talvitradata_arch. The stand-in's rewriter quotes the date part of
-- DATEADD (DATEADD(second, -5, x) -> dateadd('second', -5, x)), turns ISNULL into COALESCE and CONVERT into CAST/to_char.
CREATE FUNCTION getdate() RETURNS timestamp LANGUAGE sql VOLATILE AS $$ SELECT clock_timestamp()::timestamp(3) $$;
CREATE FUNCTION getutcdate() RETURNS timestamp LANGUAGE sql VOLATILE AS $$ SELECT (clock_timestamp() AT TIME ZONE 'UTC')::timestamp(3) $$;
CREATE FUNCTION dateadd(part text, n double precision, d timestamp) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$
  SELECT d + trunc(n) * CASE lower(part)
    WHEN 'year' THEN interval '1 year' WHEN 'yy' THEN interval '1 year' WHEN 'yyyy' THEN interval '1 year'
    WHEN 'quarter' THEN interval '3 months' WHEN 'qq' THEN interval '3 months'
    WHEN 'month' THEN interval '1 month' WHEN 'mm' THEN interval '1 month' WHEN 'm' THEN interval '1 month'
    WHEN 'week' THEN interval '7 days' WHEN 'wk' THEN interval '7 days' WHEN 'ww' THEN interval '7 days'
    WHEN 'hour' THEN interval '1 hour' WHEN 'hh' THEN interval '1 hour'
    WHEN 'minute' THEN interval '1 minute' WHEN 'mi' THEN interval '1 minute' WHEN 'n' THEN interval '1 minute'
    WHEN 'second' THEN interval '1 second' WHEN 'ss' THEN interval '1 second' WHEN 's' THEN interval '1 second'
    WHEN 'millisecond' THEN interval '1 millisecond' WHEN 'ms' THEN interval '1 millisecond'
    ELSE interval '1 day' END $$;
CREATE FUNCTION charindex(find text, s text) RETURNS int LANGUAGE sql IMMUTABLE AS $$ SELECT strpos(lower(s), lower(find)) $$;
CREATE FUNCTION charindex(find text, s text, start int) RETURNS int LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE WHEN strpos(lower(substr(s, greatest(start, 1))), lower(find)) = 0 THEN 0
    ELSE strpos(lower(substr(s, greatest(start, 1))), lower(find)) + greatest(start, 1) - 1 END $$;
CREATE FUNCTION len(s text) RETURNS int LANGUAGE sql IMMUTABLE AS $$ SELECT length(rtrim(s)) $$;
CREATE FUNCTION serverproperty(name text) RETURNS int LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE WHEN lower(name) = 'engineedition' THEN 3 END $$;
-- string + string
CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);
-- bit columns are boolean: SMSAlarm = 1, SET LCL_Tripped = 0 and INSERT ... VALUES (1) work as in T-SQL
CREATE FUNCTION bit_eq(a boolean, b int) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT a = (b <> 0) $$;
CREATE FUNCTION bit_eq(a int, b boolean) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT (a <> 0) = b $$;
CREATE FUNCTION bit_ne(a boolean, b int) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT a <> (b <> 0) $$;
CREATE FUNCTION bit_ne(a int, b boolean) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT (a <> 0) <> b $$;
CREATE OPERATOR = (LEFTARG = boolean, RIGHTARG = int, FUNCTION = bit_eq, COMMUTATOR = =, NEGATOR = <>);
CREATE OPERATOR = (LEFTARG = int, RIGHTARG = boolean, FUNCTION = bit_eq, COMMUTATOR = =, NEGATOR = <>);
CREATE OPERATOR <> (LEFTARG = boolean, RIGHTARG = int, FUNCTION = bit_ne, COMMUTATOR = <>, NEGATOR = =);
CREATE OPERATOR <> (LEFTARG = int, RIGHTARG = boolean, FUNCTION = bit_ne, COMMUTATOR = <>, NEGATOR = =);
UPDATE pg_cast SET castcontext = 'a' WHERE castsource = 'int'::regtype AND casttarget = 'boolean'::regtype;
UPDATE pg_cast SET castcontext = 'a' WHERE castsource = 'boolean'::regtype AND casttarget = 'int'::regtype;
-- T-SQL tinyint: the stand-in sends a column of this domain as tinyint (clients read it with GetByte)
CREATE DOMAIN tinyint AS smallint;
-- MAX and MIN of a tinyint column are tinyint as in T-SQL: they return this domain, which the stand-in sends as tinyint
CREATE DOMAIN tinyint_agg AS numeric(3,0);
CREATE FUNCTION tinyint_agg(smallint) RETURNS tinyint_agg LANGUAGE sql IMMUTABLE STRICT AS $$ SELECT $1 $$;
CREATE AGGREGATE max(tinyint) (SFUNC = int2larger, STYPE = smallint, FINALFUNC = tinyint_agg);
CREATE AGGREGATE min(tinyint) (SFUNC = int2smaller, STYPE = smallint, FINALFUNC = tinyint_agg);
-- real to numeric keeps the real's value as in T-SQL (PostgreSQL rounds it to 6 digits: 16751636 became 16751600)
CREATE FUNCTION real_numeric(real) RETURNS numeric LANGUAGE sql IMMUTABLE STRICT AS $$ SELECT $1::text::numeric $$;
UPDATE pg_cast SET castfunc = 'real_numeric'::regproc WHERE castsource = 'real'::regtype AND casttarget = 'numeric'::regtype;
-- the server's own names, which sp_dropserver / sp_addserver change when the machine is renamed (003 RenameServer.SQL)
CREATE TABLE sysservers (srvname text PRIMARY KEY, islocal boolean);
CREATE FUNCTION sp_dropserver(server text, droplogins text DEFAULT NULL) RETURNS void LANGUAGE sql AS $$
  DELETE FROM sysservers WHERE lower(srvname) = lower($1) $$;
CREATE FUNCTION sp_addserver(server text, local text DEFAULT NULL, duplicate_ok text DEFAULT NULL) RETURNS void LANGUAGE sql AS $$
  INSERT INTO sysservers VALUES ($1, lower($2) = 'local') $$;
