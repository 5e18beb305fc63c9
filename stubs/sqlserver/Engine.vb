' SQL Server stand-in: the engine that runs T-SQL batches on PostgreSQL. Every SQL Server database is a
' schema of the one PostgreSQL database "sqlserver" (public.sqlserver_databases keeps their names as created,
' and master.sysdatabases shows them); each batch is parsed with ScriptDom and run statement by statement,
' each statement translated by Translator.vb. A session is one PostgreSQL connection.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports Microsoft.SqlServer.TransactSql.ScriptDom
Imports Npgsql

''' <summary>
''' Runs T-SQL text on one PostgreSQL connection per EngineSession. Open connects, runs Setup once
''' per process and sets the login database. Execute binds sp_executesql parameters into Vars,
''' parses the text with ScriptDom and passes each statement to Statement. Statement handles USE,
''' CREATE DATABASE, SET DATEFORMAT, transactions and variables itself, and hands the rest to
''' Translator as PgStep lists that Steps runs. A failed statement becomes an error Outcome, with
''' PostgreSQL errors renumbered by Mapped, and the statements after it still run. The tables and
''' databases caches last one Execute call, and tables also empties after DDL.
''' </summary>
Public Class EngineException
    Inherits Exception
    Public Number As Integer   ' SQL Server error number
    Public Sub New(number As Integer, message As String)
        MyBase.New(message)
        Me.Number = number
    End Sub
End Class

Public Class EngineSession
    Public Shared ConnectionString As String = "Host=/var/run/postgresql;Username=root;Database=sqlserver"

    Private Shared ReadOnly InitLock As New Object()
    Private Shared initDone As Boolean

    Private conn As NpgsqlConnection
    Private loginDb As String
    Private currentDb As String
    Private tran As Boolean
    Private dateFormat As String = "MDY"
    Private ReadOnly tables As New Dictionary(Of String, TableInfo)
    Private ReadOnly databases As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Friend ReadOnly Vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Friend LastIdentity As Object
    Friend LastRowCount As Integer

    Private Const Setup As String = "
CREATE EXTENSION IF NOT EXISTS citext;
CREATE TABLE IF NOT EXISTS public.sqlserver_databases (dbid serial, name citext PRIMARY KEY, crdate timestamp(3) DEFAULT localtimestamp);
INSERT INTO public.sqlserver_databases (name) VALUES ('master'), ('tempdb'), ('model'), ('msdb') ON CONFLICT DO NOTHING;
CREATE SCHEMA IF NOT EXISTS master; CREATE SCHEMA IF NOT EXISTS tempdb; CREATE SCHEMA IF NOT EXISTS model; CREATE SCHEMA IF NOT EXISTS msdb;
CREATE OR REPLACE VIEW master.sysdatabases AS SELECT name, CAST(dbid AS smallint) AS dbid, crdate FROM public.sqlserver_databases;
CREATE OR REPLACE FUNCTION public.tsql_num(text) RETURNS numeric LANGUAGE sql IMMUTABLE AS
  $$ SELECT CASE WHEN btrim($1) = '' THEN 0 ELSE CAST(btrim($1) AS numeric) END $$;
CREATE OR REPLACE FUNCTION public.tsql_date(text) RETURNS timestamp(3) LANGUAGE sql STABLE AS
  $$ SELECT CASE WHEN btrim($1) = '' THEN CAST('1900-01-01' AS timestamp(3)) ELSE CAST(btrim($1) AS timestamp(3)) END $$;"

    Public Shared Function Open(database As String) As EngineSession
        Dim s As New EngineSession()
        s.conn = New NpgsqlConnection(ConnectionString)
        s.conn.Open()
        Try
            SyncLock InitLock
                If Not initDone Then
                    s.Run(Setup)
                    initDone = True
                End If
            End SyncLock
            Dim name = If(String.IsNullOrEmpty(database), "master", database)
            Dim real = s.FindDatabase(name)
            If real Is Nothing Then Throw New EngineException(4060, "Cannot open database """ & name & """ requested by the login. The login failed.")
            s.loginDb = real
            s.currentDb = real
            s.Run("SET DateStyle = 'ISO, MDY'")
            Try
                s.Run("SET TimeZone = " & Translator.Quote(TimeZoneInfo.Local.Id))
            Catch ex As PostgresException
            End Try
        Catch
            s.conn.Dispose()
            Throw
        End Try
        Return s
    End Function

    ' The current database, as it was created.
    Public ReadOnly Property Database As String
        Get
            Return currentDb
        End Get
    End Property

    Friend ReadOnly Property InTransaction As Boolean
        Get
            Return tran
        End Get
    End Property

    Public Sub Reset()
        If tran Then
            Run("ROLLBACK")
            tran = False
        End If
        SetDateFormat("MDY")
        currentDb = loginDb
        LastIdentity = Nothing
    End Sub

    Private Sub SetDateFormat(f As String)
        Run("SET DateStyle = 'ISO, " & f & "'")
        dateFormat = f
    End Sub

    Public Sub Close()
        Try
            If tran Then Run("ROLLBACK")
        Catch
        End Try
        conn.Dispose()
    End Sub

    Private Sub Run(sql As String)
        Using cmd As New NpgsqlCommand(sql, conn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' ---------------------------------------------------------------- catalog

    ' The name of a database as created, or Nothing.
    Friend Function FindDatabase(name As String) As String
        Dim real As String = Nothing
        If databases.TryGetValue(name, real) Then Return real
        Using cmd As New NpgsqlCommand("SELECT CAST(name AS text) FROM public.sqlserver_databases WHERE name = CAST(@n AS citext)", conn)
            cmd.Parameters.AddWithValue("n", name)
            real = TryCast(cmd.ExecuteScalar(), String)
        End Using
        If real IsNot Nothing Then databases(name) = real
        Return real
    End Function

    Friend Function LoadTable(schema As String, name As String) As TableInfo
        Dim key = schema & "." & name.ToLowerInvariant()
        Dim t As TableInfo = Nothing
        If tables.TryGetValue(key, t) Then Return t
        Const sql = "SELECT a.attname, format_type(a.atttypid, a.atttypmod), a.attidentity <> '', col_description(c.oid, a.attnum), " &
                    "pg_get_expr(d.adbin, d.adrelid), obj_description(c.oid, 'pg_class'), c.relname " &
                    "FROM pg_class c JOIN pg_namespace n ON n.oid = c.relnamespace " &
                    "JOIN pg_attribute a ON a.attrelid = c.oid AND a.attnum > 0 AND NOT a.attisdropped " &
                    "LEFT JOIN pg_attrdef d ON d.adrelid = c.oid AND d.adnum = a.attnum " &
                    "WHERE n.nspname = @s AND c.relname = @t AND c.relkind IN ('r', 'v', 'p') ORDER BY a.attnum"
        Using cmd As New NpgsqlCommand(sql, conn)
            cmd.Parameters.AddWithValue("s", schema)
            cmd.Parameters.AddWithValue("t", name.ToLowerInvariant())
            Using r = cmd.ExecuteReader()
                While r.Read()
                    If t Is Nothing Then
                        t = New TableInfo With {.Schema = schema, .Pg = r.GetString(6), .Name = If(r.IsDBNull(5), name, r.GetString(5))}
                    End If
                    Dim comment = If(r.IsDBNull(3), r.GetString(0), r.GetString(3))
                    Dim parts = comment.Split(vbTab(0))
                    Dim pgType = r.GetString(1)
                    t.Cols.Add(New SCol With {
                        .Name = parts(0), .Pg = r.GetString(0), .PgType = pgType, .Kind = Translator.KindOfPg(pgType),
                        .Citext = pgType = "citext", .Identity = r.GetBoolean(2),
                        .DefaultSql = If(r.IsDBNull(4), Nothing, r.GetString(4)),
                        .DefaultName = If(parts.Length > 1, parts(1), Nothing)})
                End While
            End Using
        End Using
        If t IsNot Nothing Then tables(key) = t
        Return t
    End Function

    ' A table, view or named constraint of this name in the database.
    Friend Function ObjectExists(schema As String, name As String) As Boolean
        Const sql = "SELECT EXISTS (SELECT 1 FROM pg_class c JOIN pg_namespace n ON n.oid = c.relnamespace WHERE n.nspname = @s AND c.relname = @t AND c.relkind IN ('r', 'v', 'p')) " &
                    "OR EXISTS (SELECT 1 FROM pg_description d JOIN pg_class c ON c.oid = d.objoid JOIN pg_namespace n ON n.oid = c.relnamespace " &
                    "WHERE n.nspname = @s AND d.objsubid > 0 AND lower(split_part(d.description, E'\t', 2)) = @t)"
        Using cmd As New NpgsqlCommand(sql, conn)
            cmd.Parameters.AddWithValue("s", schema)
            cmd.Parameters.AddWithValue("t", name.ToLowerInvariant())
            Return CBool(cmd.ExecuteScalar())
        End Using
    End Function

    ' ---------------------------------------------------------------- batches

    Public Function Execute(sql As String, params As List(Of SqlParam), isRpc As Boolean) As List(Of Outcome)
        Dim outs As New List(Of Outcome)
        ' Variables are cleared once per call, not per batch, so a DECLARE before GO is still
        ' visible after it; in SQL Server a variable's scope ends at GO.
        Vars.Clear()
        tables.Clear()
        databases.Clear()
        If params IsNot Nothing Then
            For Each p In params
                Vars(If(p.Name.StartsWith("@"), p.Name, "@" & p.Name)) = p.Value
            Next
        End If
        Dim saved = currentDb, savedFormat = dateFormat
        Dim errs As IList(Of ParseError) = Nothing
        Dim script = TryCast(New TSql160Parser(True).Parse(New StringReader(sql), errs), TSqlScript)
        ' Any parse error rejects the whole text as error 102 with only the first message; SQL
        ' Server reports each syntax error, some under other numbers such as 156.
        If errs.Count > 0 OrElse script Is Nothing Then
            Dim msg = If(errs.Count > 0, errs(0).Message, "Incorrect syntax.")
            outs.Add(New Outcome With {.ErrorNumber = 102, .ErrorMessage = msg})
            Return outs
        End If
        Try
            For Each b In script.Batches
                For Each st In b.Statements
                    Try
                        Statement(st, outs)
                    Catch ex As EngineException
                        ' An error here ends only its own statement and the batch goes on, whereas
                        ' SQL Server aborts the whole batch on some errors, such as a failed
                        ' conversion.
                        outs.Add(New Outcome With {.ErrorNumber = ex.Number, .ErrorMessage = ex.Message})
                    Catch ex As PostgresException
                        outs.Add(Mapped(ex))
                    Catch ex As Exception When conn.State = Data.ConnectionState.Open
                        outs.Add(New Outcome With {.ErrorNumber = 50000, .ErrorMessage = "SQL Server stand-in: " & ex.Message})
                    End Try
                Next
            Next
        Finally
            ' USE and SET inside sp_executesql last only for that call
            If isRpc Then
                currentDb = saved
                If dateFormat <> savedFormat AndAlso conn.State = Data.ConnectionState.Open Then SetDateFormat(savedFormat)
            End If
        End Try
        Return outs
    End Function

    Private Sub Statement(st As TSqlStatement, outs As List(Of Outcome))
        Select Case True
            Case TypeOf st Is UseStatement
                Dim n = CType(st, UseStatement).DatabaseName.Value
                Dim real = FindDatabase(n)
                If real Is Nothing Then Throw New EngineException(911, "Database '" & n & "' does not exist. Make sure that the name is entered correctly.")
                currentDb = real
            Case TypeOf st Is CreateDatabaseStatement
                Dim n = CType(st, CreateDatabaseStatement).DatabaseName.Value
                If FindDatabase(n) IsNot Nothing Then Throw New EngineException(1801, "Database '" & n & "' already exists. Choose a different database name.")
                Steps(New List(Of PgStep) From {New PgStep("CREATE SCHEMA " & Translator.Q(n) & "; INSERT INTO public.sqlserver_databases (name) VALUES (" & Translator.Quote(n) & ")", StepKind.Silent)}, outs)
                databases.Clear()
            Case TypeOf st Is SetCommandStatement
                For Each c In CType(st, SetCommandStatement).Commands
                    Dim g = TryCast(c, GeneralSetCommand)
                    ' Only DATEFORMAT dmy, mdy or ymd is accepted here. SQL Server also takes ydm,
                    ' myd and dym and many other SET commands, which fail here as unsupported.
                    If g Is Nothing OrElse g.CommandType <> GeneralSetCommandType.DateFormat Then Throw Translator.Unsupported(c)
                    Dim v = If(TypeOf g.Parameter Is Literal, CType(g.Parameter, Literal).Value, Translator.FragmentText(g.Parameter)).ToLowerInvariant()
                    If v <> "dmy" AndAlso v <> "mdy" AndAlso v <> "ymd" Then Throw Translator.Unsupported(c)
                    SetDateFormat(v.ToUpperInvariant())
                Next
            Case TypeOf st Is SetTransactionIsolationLevelStatement, TypeOf st Is SetOnOffStatement
                ' PostgreSQL's READ COMMITTED; SET NOCOUNT, ANSI_* and IDENTITY_INSERT change nothing here
            Case TypeOf st Is BeginTransactionStatement
                ' A nested BEGIN does nothing, and the first COMMIT or ROLLBACK ends the whole
                ' transaction. SQL Server counts nesting in @@TRANCOUNT, so there an inner COMMIT
                ' only lowers that count.
                If Not tran Then
                    Run("BEGIN")
                    tran = True
                End If
            Case TypeOf st Is CommitTransactionStatement
                If Not tran Then Throw New EngineException(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.")
                tran = False
                Run("COMMIT")
            Case TypeOf st Is RollbackTransactionStatement
                If Not tran Then Throw New EngineException(3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.")
                tran = False
                Run("ROLLBACK")
                SetDateFormat(dateFormat)   ' SQL Server keeps SET options through a rollback
            Case TypeOf st Is DeclareVariableStatement
                For Each d In CType(st, DeclareVariableStatement).Declarations
                    Dim pgType = Translator.MapType(d.DataType)
                    Vars(d.VariableName.Value) = Nothing
                    If d.Value IsNot Nothing Then Vars(d.VariableName.Value) = Evaluate(d.Value, pgType)
                Next
            Case TypeOf st Is SetVariableStatement
                Dim sv = CType(st, SetVariableStatement)
                If sv.AssignmentKind <> AssignmentKind.Equals OrElse sv.Expression Is Nothing Then Throw Translator.Unsupported(st)
                If Not Vars.ContainsKey(sv.Variable.Name) Then Throw New EngineException(137, "Must declare the scalar variable """ & sv.Variable.Name & """.")
                Vars(sv.Variable.Name) = Evaluate(sv.Expression, Nothing)
            Case Else
                Steps(New Translator(Me).Translate(st), outs)
        End Select
    End Sub

    ' The value of an expression, for DECLARE @v type = expr and SET @v = expr.
    Private Function Evaluate(e As ScalarExpression, pgType As String) As Object
        Dim tr As New Translator(Me)
        Dim x = tr.Expr(e, New Scope())
        Dim sql = If(pgType Is Nothing, x.Sql, "CAST(" & Translator.ToColumn(x, New SCol With {.Kind = Translator.KindOfPg(pgType), .PgType = pgType}) & " AS " & pgType & ")")
        Dim v As Object = Nothing
        Guarded(Sub()
                    Using cmd As New NpgsqlCommand("SELECT " & sql, conn)
                        v = cmd.ExecuteScalar()
                    End Using
                End Sub)
        If TypeOf v Is DBNull Then Return Nothing
        Return v
    End Function

    ' Runs PostgreSQL work; inside a transaction a failed statement rolls back to its savepoint only,
    ' so the transaction goes on as in SQL Server.
    Private Sub Guarded(work As Action)
        If Not tran Then
            work()
            Return
        End If
        Run("SAVEPOINT tsql_statement")
        Try
            work()
            Run("RELEASE SAVEPOINT tsql_statement")
        Catch ex As PostgresException
            Run("ROLLBACK TO SAVEPOINT tsql_statement")
            Throw
        End Try
    End Sub

    Private Sub Steps(list As List(Of PgStep), outs As List(Of Outcome))
        For Each stp In list
            Guarded(Sub() RunStep(stp, outs))
            If stp.Ddl Then tables.Clear()
        Next
    End Sub

    Private Sub RunStep(stp As PgStep, outs As List(Of Outcome))
        Using cmd As New NpgsqlCommand(stp.Sql, conn)
            Select Case stp.Kind
                Case StepKind.Silent
                    cmd.ExecuteNonQuery()
                Case StepKind.Count
                    Dim n As Integer
                    If stp.Identity Then
                        Using r = cmd.ExecuteReader()
                            While r.Read()
                                n += 1
                                LastIdentity = r.GetValue(0)
                            End While
                        End Using
                    Else
                        n = cmd.ExecuteNonQuery()
                    End If
                    LastRowCount = n
                    outs.Add(New Outcome With {.RowCount = n})
                Case StepKind.Rows
                    Using r = cmd.ExecuteReader()
                        outs.Add(ReadResult(r, stp.Cols))
                    End Using
                    LastRowCount = outs.Last().Rows.Count
            End Select
        End Using
    End Sub

    Private Shared Function ReadResult(r As NpgsqlDataReader, cols As List(Of SCol)) As Outcome
        Dim o As New Outcome With {.Columns = New List(Of ResultColumn)}
        Dim n = r.FieldCount
        For i = 0 To n - 1
            Dim c As New ResultColumn With {.Name = If(cols IsNot Nothing AndAlso i < cols.Count, cols(i).Name, r.GetName(i))}
            Dim ft = r.GetFieldType(i)
            Select Case True
                Case ft Is GetType(Integer) : c.Type = ColType.Int
                Case ft Is GetType(Short) : c.Type = ColType.SmallInt
                Case ft Is GetType(Long) : c.Type = ColType.BigInt
                Case ft Is GetType(Double) : c.Type = ColType.Float
                Case ft Is GetType(Single) : c.Type = ColType.Real
                Case ft Is GetType(Decimal)
                    c.Type = If(cols IsNot Nothing AndAlso i < cols.Count AndAlso cols(i).Kind = VK.Money, ColType.Money, ColType.Decimal)
                Case ft Is GetType(DateTime) : c.Type = ColType.DateTime
                Case ft Is GetType(Boolean) : c.Type = ColType.Bit
                Case ft Is GetType(Byte()) : c.Type = ColType.VarBinary
                Case Else : c.Type = ColType.NVarChar
            End Select
            o.Columns.Add(c)
        Next
        While r.Read()
            Dim row(n - 1) As Object
            For i = 0 To n - 1
                If r.IsDBNull(i) Then Continue For
                Dim v = r.GetValue(i)
                If o.Columns(i).Type = ColType.NVarChar AndAlso Not TypeOf v Is String Then v = Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
                row(i) = v
            Next
            o.Rows.Add(row)
        End While
        ' decimal columns: a scale that holds the values (money keeps 4)
        For i = 0 To n - 1
            Dim c = o.Columns(i)
            If c.Type = ColType.Money Then
                c.Precision = 19 : c.Scale = 4
            ElseIf c.Type = ColType.Decimal Then
                Dim sc = 0
                For Each row In o.Rows
                    If row(i) IsNot Nothing Then sc = Math.Max(sc, CInt((Decimal.GetBits(CDec(row(i)))(3) >> 16) And &HFF))
                Next
                ' Scale comes from the values, capped at 12, with precision always 38, where SQL
                ' Server reports the column's declared type. Values read as 1.5 and 2.125 give
                ' decimal(38,3), and a value with 15 decimals is rounded to 12.
                sc = Math.Min(sc, 12)
                c.Precision = 38 : c.Scale = CByte(sc)
                For Each row In o.Rows
                    If row(i) IsNot Nothing Then row(i) = Math.Round(CDec(row(i)), sc)
                Next
            End If
        Next
        o.RowCount = o.Rows.Count
        Return o
    End Function

    ' A PostgreSQL error as the SQL Server error the code would meet.
    Private Shared Function Mapped(ex As PostgresException) As Outcome
        Dim num = 50000
        Dim msg = ex.MessageText
        Select Case ex.SqlState
            Case "42P07" : num = 2714 : msg = "There is already an object named '" & If(ex.TableName, "") & "' in the database."
            Case "42701" : num = 2705
            Case "42P01" : num = 208
            Case "42703" : num = 207
            Case "3F000" : num = 2760
            Case "22P02", "22003" : num = 245 : msg = "Conversion failed: " & ex.MessageText
            Case "22007", "22008" : num = 241 : msg = "Conversion failed when converting date and/or time from character string."
            Case "22012" : num = 8134 : msg = "Divide by zero error encountered."
            Case "21000" : num = 512 : msg = "Subquery returned more than 1 value. This is not permitted when the subquery follows =, !=, <, <= , >, >= or when the subquery is used as an expression."
            Case "23502" : num = 515 : msg = "Cannot insert the value NULL into column '" & If(ex.ColumnName, "") & "', table '" & If(ex.TableName, "") & "'; column does not allow nulls. INSERT fails."
            Case "23505" : num = 2627 : msg = "Violation of PRIMARY KEY or UNIQUE constraint. Cannot insert duplicate key in object '" & If(ex.TableName, "") & "'."
            Case "42601" : num = 102
            Case "42883", "42804", "42846" : num = 206
        End Select
        Return New Outcome With {.ErrorNumber = num, .ErrorMessage = msg}
    End Function
End Class
