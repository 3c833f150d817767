' Stands in for the SAP HANA server: PostgreSQL does its work. Shared by the ADODB and SAPbobsCOM
' stand-ins: opens the connection, creates once per database the HANA objects the code uses that
' PostgreSQL lacks, and rewrites the few HANA statement forms PostgreSQL does not accept.
' HANA folds unquoted names to upper case and PostgreSQL to lower case, so the objects reached
' unquoted (SYS.TABLES, DUMMY, TINYINT, HOUR...) are lower case here.
Imports System.Text.RegularExpressions
Imports Npgsql

Public Module HanaOnPostgres

    ' HANA types, the DUMMY table, functions and catalogue views the code uses. Each statement can
    ' run again without harm.
    Private ReadOnly CompatibilityObjects As String() = {
        "CREATE SCHEMA IF NOT EXISTS sys",
        "DO $$ BEGIN
            IF to_regtype('public.tinyint') IS NULL THEN CREATE DOMAIN public.tinyint AS smallint; END IF;
            IF to_regtype('public.ntext') IS NULL THEN CREATE DOMAIN public.ntext AS text; END IF;
            IF to_regtype('public.nclob') IS NULL THEN CREATE DOMAIN public.nclob AS text; END IF;
            IF to_regtype('public.datetime') IS NULL THEN CREATE DOMAIN public.datetime AS timestamp; END IF;
        END $$",
        "CREATE OR REPLACE VIEW public.dummy AS SELECT 'X'::varchar(1) AS dummy",
        "CREATE OR REPLACE FUNCTION public.add_seconds(t timestamp, s numeric) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$ SELECT t + s * interval '1 second' $$",
        "CREATE OR REPLACE FUNCTION public.add_days(t timestamp, d numeric) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$ SELECT t + d * interval '1 day' $$",
        "CREATE OR REPLACE FUNCTION public.hour(t time) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT extract(hour FROM t)::integer $$",
        "CREATE OR REPLACE FUNCTION public.minute(t time) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT extract(minute FROM t)::integer $$",
        "CREATE OR REPLACE VIEW sys.schemas AS SELECT nspname::varchar AS schema_name FROM pg_namespace
            WHERE nspname NOT LIKE 'pg\_%' AND nspname <> 'information_schema'",
        "CREATE OR REPLACE VIEW sys.tables AS SELECT n.nspname::varchar AS schema_name, c.relname::varchar AS table_name
            FROM pg_class c JOIN pg_namespace n ON n.oid = c.relnamespace
            WHERE c.relkind IN ('r', 'p') AND n.nspname NOT LIKE 'pg\_%' AND n.nspname <> 'information_schema'",
        "CREATE OR REPLACE VIEW sys.table_columns AS SELECT table_schema::varchar AS schema_name, table_name::varchar AS table_name,
            column_name::varchar AS column_name,
            upper(coalesce(domain_name, CASE data_type WHEN 'character varying' THEN 'NVARCHAR' WHEN 'text' THEN 'NCLOB'
                WHEN 'timestamp without time zone' THEN 'TIMESTAMP' WHEN 'time without time zone' THEN 'TIME'
                WHEN 'numeric' THEN 'DECIMAL' ELSE data_type END))::varchar AS data_type_name,
            coalesce(character_maximum_length, numeric_precision)::integer AS length, numeric_scale::integer AS scale
            FROM information_schema.columns WHERE table_schema NOT LIKE 'pg\_%' AND table_schema <> 'information_schema'",
        "CREATE OR REPLACE VIEW sys.functions AS SELECT n.nspname::varchar AS schema_name, p.proname::varchar AS function_name,
            pg_get_functiondef(p.oid) AS definition FROM pg_proc p JOIN pg_namespace n ON n.oid = p.pronamespace
            WHERE p.prokind = 'f' AND n.nspname NOT LIKE 'pg\_%' AND n.nspname <> 'information_schema'",
        "CREATE OR REPLACE VIEW sys.procedures AS SELECT n.nspname::varchar AS schema_name, p.proname::varchar AS procedure_name,
            pg_get_functiondef(p.oid) AS definition FROM pg_proc p JOIN pg_namespace n ON n.oid = p.pronamespace
            WHERE p.prokind = 'p' AND n.nspname NOT LIKE 'pg\_%' AND n.nspname <> 'information_schema'",
        "CREATE OR REPLACE VIEW sys.objects AS
            SELECT n.nspname::varchar AS schema_name, c.relname::varchar AS object_name,
                (CASE WHEN c.relkind IN ('v', 'm') THEN 'VIEW' WHEN c.relkind = 'S' THEN 'SEQUENCE' ELSE 'TABLE' END)::varchar AS object_type
            FROM pg_class c JOIN pg_namespace n ON n.oid = c.relnamespace
            WHERE c.relkind IN ('r', 'p', 'v', 'm', 'S') AND n.nspname NOT LIKE 'pg\_%' AND n.nspname <> 'information_schema'
            UNION ALL
            SELECT n.nspname::varchar, p.proname::varchar, (CASE p.prokind WHEN 'p' THEN 'PROCEDURE' ELSE 'FUNCTION' END)::varchar
            FROM pg_proc p JOIN pg_namespace n ON n.oid = p.pronamespace
            WHERE p.prokind IN ('f', 'p') AND n.nspname NOT LIKE 'pg\_%' AND n.nspname <> 'information_schema'",
        "CREATE OR REPLACE VIEW public.tables AS SELECT * FROM sys.tables",
        "CREATE OR REPLACE VIEW public.table_columns AS SELECT * FROM sys.table_columns",
        "CREATE OR REPLACE VIEW public.objects AS SELECT * FROM sys.objects",
        "CREATE SCHEMA IF NOT EXISTS ""SYS""",
        "CREATE OR REPLACE VIEW ""SYS"".""OBJECTS"" AS SELECT schema_name AS ""SCHEMA_NAME"", object_name AS ""OBJECT_NAME"", object_type AS ""OBJECT_TYPE"" FROM sys.objects",
        "CREATE OR REPLACE VIEW sys.views AS SELECT schemaname::varchar AS schema_name, viewname::varchar AS view_name, definition FROM pg_views",
        "CREATE OR REPLACE VIEW sys.function_parameters AS SELECT p.specific_schema::varchar AS schema_name, r.routine_name::varchar AS function_name,
            p.parameter_name::varchar AS parameter_name, p.parameter_mode::varchar AS parameter_type, p.ordinal_position::integer AS position
            FROM information_schema.parameters p JOIN information_schema.routines r ON r.specific_schema = p.specific_schema AND r.specific_name = p.specific_name
            WHERE r.routine_type = 'FUNCTION'",
        "CREATE OR REPLACE VIEW sys.procedure_parameters AS SELECT p.specific_schema::varchar AS schema_name, r.routine_name::varchar AS procedure_name,
            p.parameter_name::varchar AS parameter_name, p.parameter_mode::varchar AS parameter_type, p.ordinal_position::integer AS position
            FROM information_schema.parameters p JOIN information_schema.routines r ON r.specific_schema = p.specific_schema AND r.specific_name = p.specific_name
            WHERE r.routine_type = 'PROCEDURE'"
    }

    ' Hosts whose database already has the objects above, for this process.
    Private ReadOnly Prepared As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Opens database postgres on host:5432 (a HANA ":port" after the host is ignored), makes the
    ''' compatibility objects on first use, and puts schema (if any), then public, on the search path.
    ''' </summary>
    Public Function OpenConnection(host As String, user As String, password As String, schema As String, Optional timeout As Integer = 15) As NpgsqlConnection
        Dim csb As New NpgsqlConnectionStringBuilder With {.Host = host.Split(":"c)(0).Trim(), .Port = 5432, .Database = "postgres",
                                                           .Username = user, .Password = password, .Timeout = timeout}
        Dim cn As New NpgsqlConnection(csb.ConnectionString)
        cn.Open()
        SyncLock Prepared
            If Not Prepared.Contains(csb.Host) Then
                ' The lock lets one process at a time create the objects.
                Using tr = cn.BeginTransaction(), cmd As New NpgsqlCommand("SELECT pg_advisory_xact_lock(hashtext('HanaOnPostgres'))", cn, tr)
                    cmd.ExecuteNonQuery()
                    For Each s As String In CompatibilityObjects
                        cmd.CommandText = s
                        cmd.ExecuteNonQuery()
                    Next
                    tr.Commit()
                End Using
                Prepared.Add(csb.Host)
            End If
        End SyncLock
        Using cmd As New NpgsqlCommand("SELECT set_config('search_path', @path, false)", cn)
            cmd.Parameters.AddWithValue("path", If(String.IsNullOrEmpty(schema), "public", """" & schema.Replace("""", """""") & """, public"))
            cmd.ExecuteNonQuery()
        End Using
        Return cn
    End Function

    ''' <summary>
    ''' Rewrites the HANA statement forms the code sends that PostgreSQL does not accept:
    ''' SET SCHEMA, LOCK TABLE outside a transaction, ALTER TABLE t ADD (...) / DROP (...),
    ''' CREATE COLUMN TABLE, NVARCHAR(n), SQLScript function and procedure bodies and unquoted
    ''' qualifiers of quoted upper-case tables.
    ''' </summary>
    Public Function FixStatement(sql As String) As String
        Dim m As Match = Regex.Match(sql, "^\s*SET\s+SCHEMA\s+(.+?)\s*;?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If m.Success Then Return "SET search_path TO " & m.Groups(1).Value & ", public"
        ' SELECT TOP n ... (sent through the DI Recordset): PostgreSQL wants ... LIMIT n.
        m = Regex.Match(sql, "^\s*SELECT\s+TOP\s+(\d+)\s+(.+?)\s*;?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If m.Success Then sql = "SELECT " & m.Groups(2).Value & " LIMIT " & m.Groups(1).Value
        ' PostgreSQL takes LOCK TABLE only inside a transaction; under HANA's autocommit it is one.
        If Regex.IsMatch(sql, "^\s*LOCK\s+TABLE\b", RegexOptions.IgnoreCase) Then Return "DO $$BEGIN " & sql & "; END$$"
        sql = Regex.Replace(sql, "^(\s*ALTER\s+TABLE\s+(?:""[^""]*""|[^\s""(])+\s+)(ADD|DROP)\s*\((.*)\)\s*$", "$1$2 COLUMN $3",
                            RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        ' CREATE FUNCTION / PROCEDURE ... LANGUAGE SQLSCRIPT ... AS [declarations] BEGIN body END: PostgreSQL
        ' takes the body between $$, as LANGUAGE sql when it only RETURNs a SELECT, otherwise as plpgsql
        ' with the declarations (after AS, or DECLAREs leading the body) before BEGIN; :name (parameter
        ' or variable) loses its colon; a procedure without parameters gets its ().
        m = Regex.Match(sql, "^(\s*CREATE\s+(?:FUNCTION|PROCEDURE)\b.*?)\bLANGUAGE\s+SQLSCRIPT\b.*?\bAS\s+((?:[^;]*;\s*)*?)BEGIN\b(.*)\bEND\s*;?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If m.Success Then
            Dim head As String = Regex.Replace(m.Groups(1).Value, "^(\s*CREATE\s+PROCEDURE\s+(?:""[^""]+""|[\w.]+))\s*$", "$1() ", RegexOptions.IgnoreCase)
            Dim body As String = Regex.Replace(m.Groups(3).Value, "('(?:[^']|'')*')|(?<![:\w]):(?=[A-Za-z_])", Function(x) If(x.Groups(1).Success, x.Value, ""))
            Dim ret As Match = Regex.Match(body, "^\s*RETURN\s+(.*?);?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim decl As Match = Regex.Match(body, "^(?:\s*DECLARE\s+([^;]*;))*", RegexOptions.IgnoreCase)
            Dim decls As String = m.Groups(2).Value & String.Join(" ", decl.Groups(1).Captures.Cast(Of Capture).Select(Function(c) c.Value))
            If ret.Success Then
                sql = head & "LANGUAGE sql AS $$ " & ret.Groups(1).Value & " $$"
            Else
                sql = head & "LANGUAGE plpgsql AS $$ " & If(decls.Trim() <> "", "DECLARE " & decls, "") &
                      " BEGIN " & body.Substring(decl.Length) & " END $$"
            End If
        End If
        ' HANA reads an unquoted name in upper case, so an unquoted qualifier (OINS."insID") names the
        ' upper-case table the statement quotes ("OINS"), which PostgreSQL would read in lower case.
        For Each t As String In Regex.Matches(sql, """([A-Z][A-Z0-9_]*)""").Cast(Of Match).Select(Function(x) x.Groups(1).Value).Distinct().ToList()
            sql = Regex.Replace(sql, "('(?:[^']|'')*')|(?<![\w""@#$.])" & t & "(?=\s*\.)", Function(x) If(x.Groups(1).Success, x.Value, """" & t & """"), RegexOptions.IgnoreCase)
        Next
        ' String literals are matched first and kept as they are.
        Return Regex.Replace(sql, "('(?:[^']|'')*')|\bCREATE\s+COLUMN\s+TABLE\b|\bNVARCHAR\s*\(", AddressOf FixWord, RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' PostgreSQL types the columns of A UNION ALL B UNION ALL C pair by pair from the left, so a
    ''' column that is NULL in A and B becomes text and then clashes with a number in C, where HANA
    ''' looks at every branch. Nested from the right, A UNION ALL (B UNION ALL (C)), each NULL meets
    ''' the typed column first. Meant for a statement that failed that way; any other set operator
    ''' or an ORDER BY / LIMIT outside parentheses leaves it as it is.
    ''' </summary>
    Public Function NestUnions(sql As String) As String
        Dim parts As New List(Of String)
        Dim depth As Integer = 0, start As Integer = 0
        For Each m As Match In Regex.Matches(sql, "'(?:[^']|'')*'|""[^""]*""|(\()|(\))|\b(UNION\s+ALL|UNION|INTERSECT|EXCEPT|ORDER\s+BY|LIMIT)\b", RegexOptions.IgnoreCase)
            If m.Groups(1).Success Then
                depth += 1
            ElseIf m.Groups(2).Success Then
                depth -= 1
            ElseIf m.Groups(3).Success AndAlso depth = 0 Then
                If Not Regex.IsMatch(m.Value, "^UNION\s+ALL$", RegexOptions.IgnoreCase) Then Return sql
                parts.Add(sql.Substring(start, m.Index - start))
                start = m.Index + m.Length
            End If
        Next
        NestUnions = sql.Substring(start)
        For i As Integer = parts.Count - 1 To 0 Step -1
            NestUnions = parts(i) & " UNION ALL (" & NestUnions & ")"
        Next
    End Function

    Private Function FixWord(m As Match) As String
        If m.Groups(1).Success Then Return m.Value
        If m.Value.StartsWith("CREATE", StringComparison.OrdinalIgnoreCase) Then Return "CREATE TABLE"
        Return "VARCHAR("
    End Function

End Module
