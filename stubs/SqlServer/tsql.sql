-- Stand-in for SQL Server: its catalog (tables, procedures, functions) and the T-SQL built-in functions,
-- written for PostgreSQL; the stand-in (re)loads this file each time it starts.
CREATE SCHEMA IF NOT EXISTS tsql;
CREATE TABLE IF NOT EXISTS tsql.objects (id serial PRIMARY KEY, name text NOT NULL, type char(2) NOT NULL,
  definition text, crdate timestamp NOT NULL DEFAULT localtimestamp);
CREATE UNIQUE INDEX IF NOT EXISTS objects_name ON tsql.objects (upper(name));
CREATE TABLE IF NOT EXISTS tsql.columns (object_id int NOT NULL REFERENCES tsql.objects ON DELETE CASCADE,
  ord int NOT NULL, name text NOT NULL, type text NOT NULL, is_identity bool NOT NULL DEFAULT false, PRIMARY KEY (object_id, ord));
CREATE OR REPLACE VIEW public.sysobjects AS
  SELECT name::varchar(128) AS name, id, type::char(2) AS xtype, type::char(2) AS type, 1::smallint AS uid, crdate FROM tsql.objects;

-- Text to datetime as a Spanish session (DATEFORMAT dmy) reads it; style 101/110 read m/d/y.
CREATE OR REPLACE FUNCTION tsql.todt(s text, style int DEFAULT 0) RETURNS timestamp(3) LANGUAGE plpgsql IMMUTABLE AS $$
DECLARE m text[]; t text := btrim(s); y int; mo int; d int; rest text; tm text[]; hh int := 0; mi int := 0; ss numeric := 0; mn int;
BEGIN
  IF t IS NULL THEN RETURN NULL; END IF;
  IF t = '' THEN RETURN '1900-01-01'; END IF;
  m := regexp_match(t, '^(\d{1,2})[/.-](\d{1,2})[/.-](\d{2,4})(.*)$');
  IF m IS NOT NULL THEN
    IF style IN (101, 110) THEN mo := m[1]::int; d := m[2]::int; ELSE d := m[1]::int; mo := m[2]::int; END IF;
    y := m[3]::int; rest := m[4];
    IF y < 100 THEN y := y + CASE WHEN y < 50 THEN 2000 ELSE 1900 END; END IF;
  ELSE
    m := coalesce(regexp_match(t, '^(\d{4})[/.-](\d{1,2})[/.-](\d{1,2})(.*)$'), regexp_match(t, '^(\d{4})(\d{2})(\d{2})(.*)$'));
    IF m IS NOT NULL THEN
      y := m[1]::int; mo := m[2]::int; d := m[3]::int; rest := m[4];
    ELSE
      m := regexp_match(t, '^([A-Za-z]{3})[a-z]*\s+(\d{1,2}),?\s+(\d{4})(.*)$');
      IF m IS NULL THEN RAISE EXCEPTION 'Conversion failed when converting date and/or time from character string.' USING ERRCODE = '22007'; END IF;
      mn := coalesce(array_position(ARRAY['jan','feb','mar','apr','may','jun','jul','aug','sep','oct','nov','dec'], lower(m[1])),
        array_position(ARRAY['ene','feb','mar','abr','may','jun','jul','ago','sep','oct','nov','dic'], lower(m[1])));
      IF mn IS NULL THEN RAISE EXCEPTION 'Conversion failed when converting date and/or time from character string.' USING ERRCODE = '22007'; END IF;
      mo := mn; d := m[2]::int; y := m[3]::int; rest := m[4];
    END IF;
  END IF;
  tm := regexp_match(rest, '^(?:[T\s]+(\d{1,2}):(\d{2})(?::(\d{2})(?:[.,:](\d{1,7}))?)?\s*([aApP])?\.?\s*(?:[mM]\.?)?)?\s*$');
  IF tm IS NULL THEN RAISE EXCEPTION 'Conversion failed when converting date and/or time from character string.' USING ERRCODE = '22007'; END IF;
  IF tm[1] IS NOT NULL THEN
    hh := tm[1]::int; mi := tm[2]::int;
    IF tm[3] IS NOT NULL THEN ss := tm[3]::numeric; END IF;
    IF tm[4] IS NOT NULL THEN ss := ss + ('0.' || tm[4])::numeric; END IF;
    IF tm[5] IS NOT NULL THEN
      IF hh = 12 THEN hh := 0; END IF;
      IF lower(tm[5]) = 'p' THEN hh := hh + 12; END IF;
    END IF;
  END IF;
  RETURN make_timestamp(y, mo, d, hh, mi, round(ss, 3)::double precision);
EXCEPTION WHEN datetime_field_overflow OR invalid_datetime_format OR numeric_value_out_of_range THEN
  RAISE EXCEPTION 'The conversion of a varchar data type to a datetime data type resulted in an out-of-range value.' USING ERRCODE = '22008';
END $$;

CREATE OR REPLACE FUNCTION tsql.todec(s text) RETURNS numeric LANGUAGE plpgsql IMMUTABLE AS $$
BEGIN
  IF s IS NULL THEN RETURN NULL; END IF;
  IF btrim(s) !~ '^[+-]?(\d+\.?\d*|\.\d+)([eE][+-]?\d+)?$' THEN
    RAISE EXCEPTION 'Error converting data type varchar to numeric.' USING ERRCODE = '22018';
  END IF;
  RETURN btrim(s)::numeric;
END $$;

CREATE OR REPLACE FUNCTION tsql.toint(s text) RETURNS bigint LANGUAGE plpgsql IMMUTABLE AS $$
BEGIN
  IF s IS NULL THEN RETURN NULL; END IF;
  IF btrim(s) = '' THEN RETURN 0; END IF;
  IF btrim(s) !~ '^[+-]?\d+$' THEN
    RAISE EXCEPTION 'Conversion failed when converting the varchar value ''%'' to data type int.', s USING ERRCODE = '22018';
  END IF;
  RETURN btrim(s)::bigint;
END $$;

CREATE OR REPLACE FUNCTION tsql.tobit(s text) RETURNS smallint LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE WHEN s IS NULL THEN NULL WHEN upper(btrim(s)) = 'TRUE' THEN 1 WHEN upper(btrim(s)) = 'FALSE' THEN 0
    WHEN tsql.todec(s) <> 0 THEN 1 ELSE 0 END::smallint $$;

-- CONVERT(varchar, datetime, style)
CREATE OR REPLACE FUNCTION tsql.dtstr(d timestamp, style int DEFAULT 0) RETURNS text LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE style
    WHEN 1 THEN to_char(d, 'MM/DD/YY') WHEN 101 THEN to_char(d, 'MM/DD/YYYY')
    WHEN 3 THEN to_char(d, 'DD/MM/YY') WHEN 103 THEN to_char(d, 'DD/MM/YYYY')
    WHEN 4 THEN to_char(d, 'DD.MM.YY') WHEN 104 THEN to_char(d, 'DD.MM.YYYY')
    WHEN 5 THEN to_char(d, 'DD-MM-YY') WHEN 105 THEN to_char(d, 'DD-MM-YYYY')
    WHEN 10 THEN to_char(d, 'MM-DD-YY') WHEN 110 THEN to_char(d, 'MM-DD-YYYY')
    WHEN 11 THEN to_char(d, 'YY/MM/DD') WHEN 111 THEN to_char(d, 'YYYY/MM/DD')
    WHEN 12 THEN to_char(d, 'YYMMDD') WHEN 112 THEN to_char(d, 'YYYYMMDD')
    WHEN 8 THEN to_char(d, 'HH24:MI:SS') WHEN 108 THEN to_char(d, 'HH24:MI:SS')
    WHEN 20 THEN to_char(d, 'YYYY-MM-DD HH24:MI:SS') WHEN 120 THEN to_char(d, 'YYYY-MM-DD HH24:MI:SS')
    WHEN 21 THEN to_char(d, 'YYYY-MM-DD HH24:MI:SS.MS') WHEN 121 THEN to_char(d, 'YYYY-MM-DD HH24:MI:SS.MS')
    WHEN 126 THEN to_char(d, 'YYYY-MM-DD"T"HH24:MI:SS.MS')
    ELSE to_char(d, 'Mon ') || lpad(extract(day FROM d)::int::text, 2) || to_char(d, ' YYYY ')
      || lpad(to_char(d, 'FMHH12'), 2) || to_char(d, ':MIAM') END $$;

-- STR(number, length, decimals)
CREATE OR REPLACE FUNCTION tsql.str(n numeric, len int DEFAULT 10, decs int DEFAULT 0) RETURNS text LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE WHEN n IS NULL THEN NULL WHEN length(round(n, decs)::text) > len THEN repeat('*', len)
    ELSE lpad(round(n, decs)::text, len) END $$;

CREATE OR REPLACE FUNCTION tsql.getdate() RETURNS timestamp(3) LANGUAGE sql VOLATILE AS $$ SELECT clock_timestamp()::timestamp(3) $$;

CREATE OR REPLACE FUNCTION tsql.part(p text) RETURNS text LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE lower(p) WHEN 'yy' THEN 'year' WHEN 'yyyy' THEN 'year' WHEN 'qq' THEN 'quarter' WHEN 'q' THEN 'quarter'
    WHEN 'mm' THEN 'month' WHEN 'm' THEN 'month' WHEN 'dy' THEN 'dayofyear' WHEN 'y' THEN 'dayofyear'
    WHEN 'dd' THEN 'day' WHEN 'd' THEN 'day' WHEN 'wk' THEN 'week' WHEN 'ww' THEN 'week' WHEN 'dw' THEN 'weekday' WHEN 'w' THEN 'weekday'
    WHEN 'hh' THEN 'hour' WHEN 'mi' THEN 'minute' WHEN 'n' THEN 'minute' WHEN 'ss' THEN 'second' WHEN 's' THEN 'second'
    WHEN 'ms' THEN 'millisecond' ELSE lower(p) END $$;

CREATE OR REPLACE FUNCTION tsql.dateadd(p text, n numeric, d timestamp) RETURNS timestamp(3) LANGUAGE sql IMMUTABLE AS $$
  SELECT d + CASE tsql.part(p)
    WHEN 'year' THEN make_interval(years => trunc(n)::int) WHEN 'quarter' THEN make_interval(months => 3 * trunc(n)::int)
    WHEN 'month' THEN make_interval(months => trunc(n)::int) WHEN 'week' THEN make_interval(weeks => trunc(n)::int)
    WHEN 'hour' THEN make_interval(hours => trunc(n)::int) WHEN 'minute' THEN make_interval(mins => trunc(n)::int)
    WHEN 'second' THEN make_interval(secs => trunc(n)) WHEN 'millisecond' THEN make_interval(secs => trunc(n) / 1000)
    ELSE make_interval(days => trunc(n)::int) END $$;

CREATE OR REPLACE FUNCTION tsql.datediff(p text, a timestamp, b timestamp) RETURNS int LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE tsql.part(p)
    WHEN 'year' THEN extract(year FROM b)::int - extract(year FROM a)::int
    WHEN 'quarter' THEN (extract(year FROM b)::int * 4 + extract(quarter FROM b)::int) - (extract(year FROM a)::int * 4 + extract(quarter FROM a)::int)
    WHEN 'month' THEN (extract(year FROM b)::int * 12 + extract(month FROM b)::int) - (extract(year FROM a)::int * 12 + extract(month FROM a)::int)
    WHEN 'week' THEN ((b::date - extract(dow FROM b)::int) - (a::date - extract(dow FROM a)::int)) / 7
    WHEN 'hour' THEN floor(extract(epoch FROM date_trunc('hour', b) - date_trunc('hour', a)) / 3600)::int
    WHEN 'minute' THEN floor(extract(epoch FROM date_trunc('minute', b) - date_trunc('minute', a)) / 60)::int
    WHEN 'second' THEN floor(extract(epoch FROM date_trunc('second', b) - date_trunc('second', a)))::int
    ELSE b::date - a::date END $$;

-- DATEPART with a Spanish session's DATEFIRST (1 = Monday).
CREATE OR REPLACE FUNCTION tsql.datepart(p text, d timestamp) RETURNS int LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE tsql.part(p)
    WHEN 'weekday' THEN extract(isodow FROM d)::int WHEN 'dayofyear' THEN extract(doy FROM d)::int
    WHEN 'millisecond' THEN (extract(milliseconds FROM d)::int % 1000)
    WHEN 'week' THEN extract(week FROM d)::int
    ELSE date_part(tsql.part(p), d)::int END $$;

CREATE OR REPLACE FUNCTION tsql.datename(p text, d timestamp) RETURNS text LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE tsql.part(p)
    WHEN 'month' THEN (ARRAY['Enero','Febrero','Marzo','Abril','Mayo','Junio','Julio','Agosto','Septiembre','Octubre','Noviembre','Diciembre'])[extract(month FROM d)::int]
    WHEN 'weekday' THEN (ARRAY['Lunes','Martes','Miércoles','Jueves','Viernes','Sábado','Domingo'])[extract(isodow FROM d)::int]
    ELSE tsql.datepart(p, d)::text END $$;

CREATE OR REPLACE FUNCTION tsql.charindex(f text, s text, st int DEFAULT 1) RETURNS int LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE WHEN f IS NULL OR s IS NULL THEN NULL WHEN strpos(upper(substr(s, greatest(st, 1))), upper(f)) = 0 THEN 0
    ELSE strpos(upper(substr(s, greatest(st, 1))), upper(f)) + greatest(st, 1) - 1 END $$;

-- REPLACE under a case-insensitive collation.
CREATE OR REPLACE FUNCTION tsql.replace(s text, f text, r text) RETURNS text LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE WHEN f = '' THEN s ELSE regexp_replace(s, regexp_replace(f, '([.^$*+?()\[\]{}|\\-])', '\\\1', 'g'),
    replace(r, '\', '\\'), 'gi') END $$;

CREATE OR REPLACE FUNCTION tsql.object_id(n text) RETURNS int LANGUAGE sql STABLE AS $$
  SELECT id FROM tsql.objects WHERE upper(name) = upper(regexp_replace(regexp_replace(n, '^.*\.', ''), '[\[\]]', '', 'g')) $$;

CREATE OR REPLACE FUNCTION tsql.objectproperty(i int, p text) RETURNS int LANGUAGE sql STABLE AS $$
  SELECT CASE lower(p) WHEN 'isusertable' THEN (type = 'U')::int WHEN 'isprocedure' THEN (type = 'P')::int
    WHEN 'isscalarfunction' THEN (type = 'FN')::int WHEN 'istable' THEN (type = 'U')::int ELSE NULL END
  FROM tsql.objects WHERE id = i $$;
