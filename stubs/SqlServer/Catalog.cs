// Stands in for SQL Server: what PostgreSQL needs to answer as SQL Server does — the T-SQL
// functions, the catalog views, and the stand-in's own tables (declared names, procedures).
using System.Collections.Concurrent;
using Npgsql;

namespace SqlServerStandIn;

/// <summary>
/// Keeps the declared spelling of table and column names, because PostgreSQL folds unquoted names
/// to lower case. The spellings live both in memory and in tsql.names. Declared answers a single
/// name, and Column tries each table the statement names before falling back to the first table in
/// any table that declared that column. Init runs Bootstrap under an advisory lock so concurrent
/// starts do not collide, then reloads the stored spellings. Declare writes new or changed
/// spellings to memory and the table, while Forget clears only the in-memory entries of a schema.
/// </summary>
public static class Catalog
{
    /// <summary>Declared spelling of table and column names, per schema (PostgreSQL folds them to lower case).</summary>
    public static readonly ConcurrentDictionary<(string schema, string lname), string> Names = new();

    static readonly Dictionary<string, string> BuiltinNames = new[] {
        "TABLE_CATALOG", "TABLE_SCHEMA", "TABLE_NAME", "TABLE_TYPE", "COLUMN_NAME", "ORDINAL_POSITION", "DATA_TYPE",
        "IS_NULLABLE", "CHARACTER_MAXIMUM_LENGTH", "COLUMN_DEFAULT", "ROUTINE_NAME", "ROUTINE_TYPE", "ROUTINE_SCHEMA" }
        .ToDictionary(x => x.ToLowerInvariant(), x => x);

    /// <summary>Column names declared in any table (first declaration wins), for columns whose table is unknown.</summary>
    static readonly ConcurrentDictionary<(string schema, string lname), string> AnyColumn = new();

    public static string Declared(string schema, string lname)
        => Names.TryGetValue((schema, lname), out var n) ? n : BuiltinNames.TryGetValue(lname, out n) ? n : null;

    /// <summary>Declared spelling of a result column: from the first table the statement names that has it.</summary>
    public static string Column(string schema, IEnumerable<string> tokens, string col)
    {
        foreach (var t in tokens)
            if (Names.TryGetValue((schema, t + "." + col), out var n)) return n;
        return AnyColumn.TryGetValue((schema, col), out var a) ? a : null;
    }

    public static void Forget(string schema)
    {
        foreach (var k in Names.Keys.Where(k => k.schema == schema).ToList()) Names.TryRemove(k, out _);
        foreach (var k in AnyColumn.Keys.Where(k => k.schema == schema).ToList()) AnyColumn.TryRemove(k, out _);
    }

    static void Add(string schema, string lname, string name)
    {
        Names[(schema, lname)] = name;
        int dot = lname.IndexOf('.');
        if (dot > 0) AnyColumn.TryAdd((schema, lname[(dot + 1)..]), name);
    }

    /// <summary>
    /// Unlike SQL Server, these differ: SCOPE_IDENTITY gives lastval(), the session's last sequence
    /// value from any scope; procedures get negative object ids from hashtext, so two names can
    /// share one; catalog views always report schema dbo; sys_indexes numbers index_id by oid, not
    /// 1 for the clustered index; DATEDIFF with an unknown part gives NULL and DATEADD adds days,
    /// where SQL Server raises an error; ISNUMERIC accepts only plain decimal or exponent numbers.
    /// </summary>
    public const string Bootstrap = """
CREATE EXTENSION IF NOT EXISTS citext SCHEMA public;
CREATE SCHEMA IF NOT EXISTS tsql;
CREATE TABLE IF NOT EXISTS tsql.names (schema_name text, lname text, name text, PRIMARY KEY (schema_name, lname));
CREATE TABLE IF NOT EXISTS tsql.procs (schema_name text, lname text, name text, definition text, PRIMARY KEY (schema_name, lname));

CREATE OR REPLACE FUNCTION tsql.getdate() RETURNS timestamp(3) LANGUAGE sql VOLATILE AS 'SELECT localtimestamp(3)';
CREATE OR REPLACE FUNCTION tsql.getutcdate() RETURNS timestamp(3) LANGUAGE sql VOLATILE AS $$SELECT (now() AT TIME ZONE 'UTC')::timestamp(3)$$;
CREATE OR REPLACE FUNCTION tsql.sysdatetime() RETURNS timestamp LANGUAGE sql VOLATILE AS 'SELECT localtimestamp';
CREATE OR REPLACE FUNCTION tsql.newid() RETURNS uuid LANGUAGE sql VOLATILE AS 'SELECT gen_random_uuid()';
CREATE OR REPLACE FUNCTION tsql.len(text) RETURNS int LANGUAGE sql IMMUTABLE AS $$SELECT length(rtrim($1, ' '))$$;
CREATE OR REPLACE FUNCTION tsql.len(bigint) RETURNS int LANGUAGE sql IMMUTABLE AS 'SELECT length($1::text)';
CREATE OR REPLACE FUNCTION tsql.len(numeric) RETURNS int LANGUAGE sql IMMUTABLE AS 'SELECT length($1::text)';
CREATE OR REPLACE FUNCTION tsql.left(bigint, int) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT left($1::text, $2)';
CREATE OR REPLACE FUNCTION tsql.right(bigint, int) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT right($1::text, $2)';
CREATE OR REPLACE FUNCTION tsql.ltrim(bigint) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT $1::text';
CREATE OR REPLACE FUNCTION tsql.rtrim(bigint) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT $1::text';
CREATE OR REPLACE FUNCTION tsql.charindex(text, text, int DEFAULT 1) RETURNS int LANGUAGE sql IMMUTABLE AS
  'SELECT CASE WHEN $1 IS NULL OR $2 IS NULL THEN NULL ELSE coalesce(nullif(strpos(substr(lower($2), greatest($3,1)), lower($1)), 0) + greatest($3,1) - 1, 0) END';
CREATE OR REPLACE FUNCTION tsql.replicate(text, int) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT repeat($1, $2)';
CREATE OR REPLACE FUNCTION tsql.space(int) RETURNS text LANGUAGE sql IMMUTABLE AS $$SELECT repeat(' ', $1)$$;
CREATE OR REPLACE FUNCTION tsql.isnumeric(text) RETURNS int LANGUAGE sql IMMUTABLE AS
  $$SELECT CASE WHEN $1 ~ '^\s*[-+]?([0-9]+\.?[0-9]*|\.[0-9]+)([eE][-+]?[0-9]+)?\s*$' THEN 1 ELSE 0 END$$;
CREATE OR REPLACE FUNCTION tsql.year(timestamp) RETURNS int LANGUAGE sql IMMUTABLE AS 'SELECT extract(year FROM $1)::int';
CREATE OR REPLACE FUNCTION tsql.month(timestamp) RETURNS int LANGUAGE sql IMMUTABLE AS 'SELECT extract(month FROM $1)::int';
CREATE OR REPLACE FUNCTION tsql.day(timestamp) RETURNS int LANGUAGE sql IMMUTABLE AS 'SELECT extract(day FROM $1)::int';
CREATE OR REPLACE FUNCTION tsql.datepart(text, timestamp) RETURNS int LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE $1
    WHEN 'weekday' THEN extract(dow FROM $2)::int + 1
    WHEN 'dayofyear' THEN extract(doy FROM $2)::int
    WHEN 'week' THEN ((extract(doy FROM $2)::int - 1 + extract(dow FROM date_trunc('year', $2))::int) / 7) + 1
    WHEN 'millisecond' THEN (extract(milliseconds FROM $2)::int % 1000)
    WHEN 'second' THEN floor(extract(second FROM $2))::int
    ELSE date_part($1, $2)::int END $$;
CREATE OR REPLACE FUNCTION tsql.datename(text, timestamp) RETURNS text LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE $1 WHEN 'month' THEN trim(to_char($2, 'Month')) WHEN 'weekday' THEN trim(to_char($2, 'Day'))
    ELSE tsql.datepart($1, $2)::text END $$;
CREATE OR REPLACE FUNCTION tsql.datediff(text, timestamp, timestamp) RETURNS int LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE $1
    WHEN 'year' THEN extract(year FROM $3)::int - extract(year FROM $2)::int
    WHEN 'quarter' THEN (extract(year FROM $3)::int * 4 + extract(quarter FROM $3)::int) - (extract(year FROM $2)::int * 4 + extract(quarter FROM $2)::int)
    WHEN 'month' THEN (extract(year FROM $3)::int * 12 + extract(month FROM $3)::int) - (extract(year FROM $2)::int * 12 + extract(month FROM $2)::int)
    WHEN 'dayofyear' THEN ($3::date - $2::date)
    WHEN 'day' THEN ($3::date - $2::date)
    WHEN 'week' THEN (($3::date - extract(dow FROM $3)::int) - ($2::date - extract(dow FROM $2)::int)) / 7
    WHEN 'hour' THEN ((extract(epoch FROM date_trunc('hour', $3)) - extract(epoch FROM date_trunc('hour', $2))) / 3600)::int
    WHEN 'minute' THEN ((extract(epoch FROM date_trunc('minute', $3)) - extract(epoch FROM date_trunc('minute', $2))) / 60)::int
    WHEN 'second' THEN (extract(epoch FROM date_trunc('second', $3)) - extract(epoch FROM date_trunc('second', $2)))::int
    WHEN 'millisecond' THEN ((extract(epoch FROM date_trunc('milliseconds', $3)) - extract(epoch FROM date_trunc('milliseconds', $2))) * 1000)::int
  END $$;
CREATE OR REPLACE FUNCTION tsql.dateadd(text, double precision, timestamp) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE $1
    WHEN 'year' THEN $3 + make_interval(years => trunc($2)::int)
    WHEN 'quarter' THEN $3 + make_interval(months => 3 * trunc($2)::int)
    WHEN 'month' THEN $3 + make_interval(months => trunc($2)::int)
    WHEN 'week' THEN $3 + make_interval(days => 7 * trunc($2)::int)
    WHEN 'hour' THEN $3 + make_interval(hours => trunc($2)::int)
    WHEN 'minute' THEN $3 + make_interval(mins => trunc($2)::int)
    WHEN 'second' THEN $3 + make_interval(secs => trunc($2))
    WHEN 'millisecond' THEN $3 + make_interval(secs => trunc($2) / 1000.0)
    ELSE $3 + make_interval(days => trunc($2)::int) END $$;
CREATE OR REPLACE FUNCTION tsql.convert_text(timestamp, int) RETURNS text LANGUAGE sql IMMUTABLE AS $$
  SELECT to_char($1, CASE $2
    WHEN 101 THEN 'MM/DD/YYYY' WHEN 1 THEN 'MM/DD/YY' WHEN 103 THEN 'DD/MM/YYYY' WHEN 3 THEN 'DD/MM/YY'
    WHEN 102 THEN 'YYYY.MM.DD' WHEN 104 THEN 'DD.MM.YYYY' WHEN 105 THEN 'DD-MM-YYYY' WHEN 110 THEN 'MM-DD-YYYY'
    WHEN 111 THEN 'YYYY/MM/DD' WHEN 112 THEN 'YYYYMMDD' WHEN 108 THEN 'HH24:MI:SS' WHEN 8 THEN 'HH24:MI:SS'
    WHEN 114 THEN 'HH24:MI:SS:MS' WHEN 120 THEN 'YYYY-MM-DD HH24:MI:SS' WHEN 20 THEN 'YYYY-MM-DD HH24:MI:SS'
    WHEN 121 THEN 'YYYY-MM-DD HH24:MI:SS.MS' WHEN 126 THEN 'YYYY-MM-DD"T"HH24:MI:SS.MS' WHEN 23 THEN 'YYYY-MM-DD'
    ELSE 'Mon DD YYYY HH12:MIAM' END) $$;
CREATE OR REPLACE FUNCTION tsql.convert_text(text, int) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT $1';
CREATE OR REPLACE FUNCTION tsql.convert_text(numeric, int) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT $1::text';
CREATE OR REPLACE FUNCTION tsql.convert_datetime(text, int) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE WHEN $2 IN (103, 3) THEN to_timestamp($1, 'DD/MM/YYYY HH24:MI:SS')::timestamp
              WHEN $2 IN (104, 4) THEN to_timestamp($1, 'DD.MM.YYYY HH24:MI:SS')::timestamp
              WHEN $2 IN (105, 5) THEN to_timestamp($1, 'DD-MM-YYYY HH24:MI:SS')::timestamp
              WHEN $2 IN (101, 1) THEN to_timestamp($1, 'MM/DD/YYYY HH24:MI:SS')::timestamp
              WHEN $2 = 112 THEN to_timestamp($1, 'YYYYMMDD')::timestamp
              ELSE $1::timestamp END $$;
CREATE OR REPLACE FUNCTION tsql.scope_identity() RETURNS numeric LANGUAGE plpgsql VOLATILE AS $$
  BEGIN RETURN lastval(); EXCEPTION WHEN others THEN RETURN NULL; END $$;
CREATE OR REPLACE FUNCTION tsql.db_name() RETURNS text LANGUAGE sql STABLE AS 'SELECT current_schema()';
CREATE OR REPLACE FUNCTION tsql.object_id(text) RETURNS int LANGUAGE sql STABLE AS $$
  SELECT coalesce(
    (SELECT c.oid::int FROM pg_class c JOIN pg_namespace n ON n.oid = c.relnamespace
      WHERE n.nspname = current_schema() AND c.relname = lower(regexp_replace(regexp_replace($1, '[\[\]"]', '', 'g'), '^.*\.', ''))),
    (SELECT -abs(hashtext(lname)) FROM tsql.procs WHERE schema_name = current_schema()
      AND lname = lower(regexp_replace(regexp_replace($1, '[\[\]"]', '', 'g'), '^.*\.', ''))) ) $$;
CREATE OR REPLACE FUNCTION tsql.version() RETURNS text LANGUAGE sql STABLE AS
  $$SELECT 'Microsoft SQL Server 2019 (stand-in on ' || version() || ')'$$;

-- T-SQL's + between strings
DO $$ BEGIN
  IF EXISTS (SELECT 1 FROM pg_proc WHERE proname = 'concat_plus' AND prorettype = 'text'::regtype) THEN
    DROP OPERATOR IF EXISTS tsql.+ (text, text); DROP FUNCTION tsql.concat_plus(text, text);
  END IF;
END $$;
CREATE OR REPLACE FUNCTION tsql.concat_plus(text, text) RETURNS public.citext LANGUAGE sql IMMUTABLE STRICT AS 'SELECT ($1 || $2)::public.citext';
DO $$ BEGIN
  IF NOT EXISTS (SELECT 1 FROM pg_operator o JOIN pg_namespace n ON n.oid = o.oprnamespace WHERE n.nspname = 'tsql' AND o.oprname = '+') THEN
    CREATE OPERATOR tsql.+ (LEFTARG = text, RIGHTARG = text, FUNCTION = tsql.concat_plus);
  END IF;
END $$;
-- bit columns (boolean here) compared with and given integers
CREATE OR REPLACE FUNCTION tsql.bool_eq_int(boolean, int) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1 = ($2 <> 0)';
CREATE OR REPLACE FUNCTION tsql.int_eq_bool(int, boolean) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT ($1 <> 0) = $2';
CREATE OR REPLACE FUNCTION tsql.bool_ne_int(boolean, int) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1 <> ($2 <> 0)';
DO $$ BEGIN
  IF NOT EXISTS (SELECT 1 FROM pg_operator o JOIN pg_namespace n ON n.oid = o.oprnamespace WHERE n.nspname = 'tsql' AND o.oprname = '=') THEN
    CREATE OPERATOR tsql.= (LEFTARG = boolean, RIGHTARG = int, FUNCTION = tsql.bool_eq_int);
    CREATE OPERATOR tsql.= (LEFTARG = int, RIGHTARG = boolean, FUNCTION = tsql.int_eq_bool);
    CREATE OPERATOR tsql.<> (LEFTARG = boolean, RIGHTARG = int, FUNCTION = tsql.bool_ne_int);
  END IF;
END $$;
-- a string column compared with a number: SQL Server converts the string to the number's type
DO $$ DECLARE ty text; op text; fn text; BEGIN
  FOREACH ty IN ARRAY ARRAY['integer', 'bigint', 'smallint', 'numeric'] LOOP
    FOREACH op IN ARRAY ARRAY['=', '<>'] LOOP
      fn := CASE op WHEN '=' THEN 'eq' ELSE 'ne' END || '_' || ty;
      EXECUTE format('CREATE OR REPLACE FUNCTION tsql.txt_%s(public.citext, %s) RETURNS boolean LANGUAGE sql IMMUTABLE AS ''SELECT $1::text::numeric %s $2''', fn, ty, op);
      EXECUTE format('CREATE OR REPLACE FUNCTION tsql.num_%s(%s, public.citext) RETURNS boolean LANGUAGE sql IMMUTABLE AS ''SELECT $1 %s $2::text::numeric''', fn, ty, op);
      IF NOT EXISTS (SELECT 1 FROM pg_operator o JOIN pg_namespace n ON n.oid = o.oprnamespace
                     WHERE n.nspname = 'tsql' AND o.oprname = op AND o.oprleft = 'public.citext'::regtype AND o.oprright = ty::regtype) THEN
        EXECUTE format('CREATE OPERATOR tsql.%s (LEFTARG = public.citext, RIGHTARG = %s, FUNCTION = tsql.txt_%s)', op, ty, fn);
        EXECUTE format('CREATE OPERATOR tsql.%s (LEFTARG = %s, RIGHTARG = public.citext, FUNCTION = tsql.num_%s)', op, ty, fn);
      END IF;
    END LOOP;
  END LOOP;
END $$;
UPDATE pg_cast SET castcontext = 'a' WHERE castsource = 'int4'::regtype AND casttarget = 'bool'::regtype AND castcontext <> 'a';

-- SUM and AVG of integers give integers, as in SQL Server
CREATE OR REPLACE FUNCTION tsql.sum_i2(int, smallint) RETURNS int LANGUAGE sql IMMUTABLE AS 'SELECT CASE WHEN $2 IS NULL THEN $1 ELSE coalesce($1, 0) + $2 END';
CREATE OR REPLACE FUNCTION tsql.avg_acc(bigint[], int) RETURNS bigint[] LANGUAGE sql IMMUTABLE STRICT AS 'SELECT ARRAY[$1[1] + 1, $1[2] + $2]';
CREATE OR REPLACE FUNCTION tsql.avg_acc(bigint[], smallint) RETURNS bigint[] LANGUAGE sql IMMUTABLE STRICT AS 'SELECT ARRAY[$1[1] + 1, $1[2] + $2]';
CREATE OR REPLACE FUNCTION tsql.avg_acc(bigint[], bigint) RETURNS bigint[] LANGUAGE sql IMMUTABLE STRICT AS 'SELECT ARRAY[$1[1] + 1, $1[2] + $2]';
CREATE OR REPLACE FUNCTION tsql.avg_int(bigint[]) RETURNS int LANGUAGE sql IMMUTABLE AS 'SELECT CASE WHEN $1[1] = 0 THEN NULL ELSE ($1[2] / $1[1])::int END';
CREATE OR REPLACE FUNCTION tsql.avg_bigint(bigint[]) RETURNS bigint LANGUAGE sql IMMUTABLE AS 'SELECT CASE WHEN $1[1] = 0 THEN NULL ELSE $1[2] / $1[1] END';
DO $$ BEGIN
  IF NOT EXISTS (SELECT 1 FROM pg_proc p JOIN pg_namespace n ON n.oid = p.pronamespace WHERE n.nspname = 'tsql' AND p.proname = 'sum') THEN
    CREATE AGGREGATE tsql.sum(int) (SFUNC = int4pl, STYPE = int);
    CREATE AGGREGATE tsql.sum(smallint) (SFUNC = tsql.sum_i2, STYPE = int);
    CREATE AGGREGATE tsql.sum(bigint) (SFUNC = int8pl, STYPE = bigint);
    CREATE AGGREGATE tsql.sum(numeric) (SFUNC = numeric_add, STYPE = numeric);
    CREATE AGGREGATE tsql.sum(double precision) (SFUNC = float8pl, STYPE = double precision);
    CREATE AGGREGATE tsql.sum(real) (SFUNC = float4pl, STYPE = real);
    CREATE AGGREGATE tsql.sum(interval) (SFUNC = interval_pl, STYPE = interval);
    CREATE AGGREGATE tsql.avg(int) (SFUNC = tsql.avg_acc, STYPE = bigint[], INITCOND = '{0,0}', FINALFUNC = tsql.avg_int);
    CREATE AGGREGATE tsql.avg(smallint) (SFUNC = tsql.avg_acc, STYPE = bigint[], INITCOND = '{0,0}', FINALFUNC = tsql.avg_int);
    CREATE AGGREGATE tsql.avg(bigint) (SFUNC = tsql.avg_acc, STYPE = bigint[], INITCOND = '{0,0}', FINALFUNC = tsql.avg_bigint);
  END IF;
END $$;
CREATE OR REPLACE FUNCTION tsql.avg_num_acc(numeric[], numeric) RETURNS numeric[] LANGUAGE sql IMMUTABLE STRICT AS 'SELECT ARRAY[$1[1] + 1, $1[2] + $2]';
CREATE OR REPLACE FUNCTION tsql.avg_num(numeric[]) RETURNS numeric LANGUAGE sql IMMUTABLE AS 'SELECT CASE WHEN $1[1] = 0 THEN NULL ELSE round($1[2] / $1[1], greatest(scale($1[2]), 6)) END';
CREATE OR REPLACE FUNCTION tsql.avg_dbl_acc(double precision[], double precision) RETURNS double precision[] LANGUAGE sql IMMUTABLE STRICT AS 'SELECT ARRAY[$1[1] + 1, $1[2] + $2]';
CREATE OR REPLACE FUNCTION tsql.avg_dbl(double precision[]) RETURNS double precision LANGUAGE sql IMMUTABLE AS 'SELECT CASE WHEN $1[1] = 0 THEN NULL ELSE $1[2] / $1[1] END';
DO $$ BEGIN
  IF NOT EXISTS (SELECT 1 FROM pg_proc p JOIN pg_namespace n ON n.oid = p.pronamespace JOIN pg_type t ON t.oid = p.proargtypes[0]
                 WHERE n.nspname = 'tsql' AND p.proname = 'avg' AND t.typname = 'numeric') THEN
    CREATE AGGREGATE tsql.avg(numeric) (SFUNC = tsql.avg_num_acc, STYPE = numeric[], INITCOND = '{0,0}', FINALFUNC = tsql.avg_num);
    CREATE AGGREGATE tsql.avg(double precision) (SFUNC = tsql.avg_dbl_acc, STYPE = double precision[], INITCOND = '{0,0}', FINALFUNC = tsql.avg_dbl);
  END IF;
END $$;

-- catalog views, as SQL Server shows them for the login's database (current_schema)
CREATE OR REPLACE VIEW tsql.information_schema_tables AS
  SELECT n.nspname::citext AS table_catalog, 'dbo'::citext AS table_schema, coalesce(nm.name, c.relname)::citext AS table_name,
         (CASE c.relkind WHEN 'v' THEN 'VIEW' ELSE 'BASE TABLE' END)::citext AS table_type
  FROM pg_class c JOIN pg_namespace n ON n.oid = c.relnamespace
  LEFT JOIN tsql.names nm ON nm.schema_name = n.nspname AND nm.lname = c.relname
  WHERE n.nspname = current_schema() AND c.relkind IN ('r', 'v', 'p');
CREATE OR REPLACE VIEW tsql.information_schema_columns AS
  SELECT n.nspname::citext AS table_catalog, 'dbo'::citext AS table_schema, coalesce(nt.name, c.relname)::citext AS table_name,
         coalesce(na.name, a.attname)::citext AS column_name, a.attnum::int AS ordinal_position,
         (CASE WHEN a.attnotnull THEN 'NO' ELSE 'YES' END)::citext AS is_nullable, format_type(a.atttypid, a.atttypmod)::citext AS data_type
  FROM pg_attribute a JOIN pg_class c ON c.oid = a.attrelid JOIN pg_namespace n ON n.oid = c.relnamespace
  LEFT JOIN tsql.names nt ON nt.schema_name = n.nspname AND nt.lname = c.relname
  LEFT JOIN tsql.names na ON na.schema_name = n.nspname AND na.lname = c.relname || '.' || a.attname
  WHERE n.nspname = current_schema() AND c.relkind IN ('r', 'v', 'p') AND a.attnum > 0 AND NOT a.attisdropped;
CREATE OR REPLACE VIEW tsql.sys_columns AS
  SELECT a.attrelid::int AS object_id, coalesce(na.name, a.attname)::citext AS name, a.attnum::int AS column_id,
         (NOT a.attnotnull) AS is_nullable, (a.attidentity <> '') AS is_identity
  FROM pg_attribute a JOIN pg_class c ON c.oid = a.attrelid JOIN pg_namespace n ON n.oid = c.relnamespace
  LEFT JOIN tsql.names na ON na.schema_name = n.nspname AND na.lname = c.relname || '.' || a.attname
  WHERE n.nspname = current_schema() AND c.relkind IN ('r', 'v', 'p') AND a.attnum > 0 AND NOT a.attisdropped;
CREATE OR REPLACE VIEW tsql.sys_objects AS
  SELECT c.oid::int AS object_id, coalesce(nm.name, c.relname)::citext AS name, 1 AS schema_id,
         (CASE c.relkind WHEN 'v' THEN 'V ' ELSE 'U ' END)::citext AS type,
         (CASE c.relkind WHEN 'v' THEN 'VIEW' ELSE 'USER_TABLE' END)::citext AS type_desc
  FROM pg_class c JOIN pg_namespace n ON n.oid = c.relnamespace
  LEFT JOIN tsql.names nm ON nm.schema_name = n.nspname AND nm.lname = c.relname
  WHERE n.nspname = current_schema() AND c.relkind IN ('r', 'v', 'p')
  UNION ALL
  SELECT -abs(hashtext(lname)), name::citext, 1, 'P '::citext, 'SQL_STORED_PROCEDURE'::citext FROM tsql.procs WHERE schema_name = current_schema();
CREATE OR REPLACE VIEW tsql.sys_tables AS SELECT object_id, name, schema_id FROM tsql.sys_objects WHERE type = 'U';
CREATE OR REPLACE VIEW tsql.sys_views AS SELECT object_id, name, schema_id FROM tsql.sys_objects WHERE type = 'V';
CREATE OR REPLACE VIEW tsql.sys_procedures AS SELECT object_id, name, schema_id FROM tsql.sys_objects WHERE type = 'P';
CREATE OR REPLACE VIEW tsql.information_schema_routines AS
  SELECT schema_name::citext AS routine_catalog, 'dbo'::citext AS routine_schema, name::citext AS routine_name, 'PROCEDURE'::citext AS routine_type
  FROM tsql.procs WHERE schema_name = current_schema();
CREATE OR REPLACE VIEW tsql.sys_indexes AS
  SELECT i.indrelid::int AS object_id, c.relname::citext AS name, row_number() OVER (PARTITION BY i.indrelid ORDER BY c.oid)::int AS index_id,
         i.indisunique AS is_unique, i.indisprimary AS is_primary_key
  FROM pg_index i JOIN pg_class c ON c.oid = i.indexrelid JOIN pg_namespace n ON n.oid = c.relnamespace
  WHERE n.nspname = current_schema();
""";

    public static void Init(NpgsqlConnection pg)
    {
        using (var lk = new NpgsqlCommand("SELECT pg_advisory_lock(14330)", pg)) lk.ExecuteNonQuery();
        try
        {
            using (var c = new NpgsqlCommand(Bootstrap, pg)) c.ExecuteNonQuery();
            using (var c = new NpgsqlCommand($"ALTER DATABASE \"{pg.Database}\" SET enable_hashagg = off; ALTER DATABASE \"{pg.Database}\" SET datestyle = 'ISO, MDY'", pg)) c.ExecuteNonQuery();
        }
        finally { using var ul = new NpgsqlCommand("SELECT pg_advisory_unlock(14330)", pg); ul.ExecuteNonQuery(); }
        using var q = new NpgsqlCommand("SELECT schema_name, lname, name FROM tsql.names", pg);
        using var r = q.ExecuteReader();
        while (r.Read()) Add(r.GetString(0), r.GetString(1), r.GetString(2));
    }

    public static void Declare(NpgsqlConnection pg, string schema, IEnumerable<(string lname, string name)> names)
    {
        foreach (var (l, n) in names)
        {
            if (Names.TryGetValue((schema, l), out var old) && old == n) continue;
            Add(schema, l, n);
            using var c = new NpgsqlCommand("INSERT INTO tsql.names VALUES ($1, $2, $3) ON CONFLICT (schema_name, lname) DO UPDATE SET name = EXCLUDED.name", pg);
            c.Parameters.Add(new NpgsqlParameter { Value = schema }); c.Parameters.Add(new NpgsqlParameter { Value = l }); c.Parameters.Add(new NpgsqlParameter { Value = n });
            c.ExecuteNonQuery();
        }
    }
}
