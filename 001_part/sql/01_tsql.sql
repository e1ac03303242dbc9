-- What the library's T-SQL uses and PostgreSQL lacks: the dbo schema, string + and Str().
CREATE SCHEMA IF NOT EXISTS dbo;

CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);

-- STR(n): n rounded to a whole number, right-aligned in 10 characters.
CREATE FUNCTION str(numeric) RETURNS text LANGUAGE sql IMMUTABLE
AS $$ SELECT lpad(round($1)::text, 10) $$;
