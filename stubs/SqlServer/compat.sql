-- Stand-in for SQL Server (see README): what PostgreSQL lacks for the T-SQL of the given queries.
-- Loaded by stubs/start.sh after src/BaseDatos/*.sql.

-- information_schema.columns with SQL Server's type names (the stand-in reads it through compat.columns).
create schema if not exists compat;
create or replace view compat.columns as
select table_catalog, table_schema, table_name, column_name, ordinal_position, is_nullable,
       case data_type
           when 'character varying' then 'varchar'
           when 'character' then 'char'
           when 'numeric' then 'decimal'
           when 'integer' then 'int'
           when 'boolean' then 'bit'
           when 'double precision' then 'float'
           when 'timestamp without time zone' then case when datetime_precision = 0 then 'smalldatetime' else 'datetime' end
           else data_type
       end::varchar as data_type,
       character_maximum_length
from information_schema.columns
where table_schema not in ('pg_catalog', 'information_schema', 'compat');

-- '+' joins text.
create or replace function compat.concatena(a text, b text) returns text
    language sql immutable as 'select a || b';
do $$ begin
    create operator + (leftarg = text, rightarg = text, function = compat.concatena);
exception when duplicate_function then null;
end $$;

-- Text compared with a number converts the text, as SQL Server does.
create or replace function compat.texto_igual_numero(a text, b numeric) returns boolean
    language sql immutable as 'select a::numeric = b';
do $$ begin
    create operator = (leftarg = text, rightarg = numeric, function = compat.texto_igual_numero);
exception when duplicate_function then null;
end $$;

-- The collation list that SqlBulkCopy asks for before it writes: one row per column, no collation.
create or replace function sp_tablecollations_100(objeto text)
returns table (colid integer, name text, tds_collation_100 text, collation_name text)
language sql stable as $$
    select a.attnum::integer, a.attname::text, null::text, null::text
    from pg_attribute a
    where a.attrelid = to_regclass(replace(replace(ltrim(objeto, '.'), '[', ''), ']', ''))
      and a.attnum > 0 and not a.attisdropped
    order by a.attnum
$$;
