' SQL Server stand-in: turns one parsed T-SQL statement (a ScriptDom tree) into PostgreSQL text, keeping
' the SQL Server behaviour the code relies on: names and text compared without case, implicit conversions
' ('' as 0, day-first date text, nvarchar parameters into number and date columns), + as concatenation,
' the names SQL Server gives result columns, and SQL Server's errors for missing objects and columns.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Text
Imports Microsoft.SqlServer.TransactSql.ScriptDom

' What the translator knows of a value's type. Unk is a string literal or an nvarchar parameter, which
' PostgreSQL types from its context (as SQL Server converts it implicitly).
Friend Enum VK
    Unk
    Nul
    Str
    Int
    Money
    Num
    Float
    [Date]
    Bin
    Bool
End Enum

Friend Class Ex
    Public Sql As String
    Public Kind As VK
    Public Citext As Boolean
    Public Lit As String
    Public Sub New(sql As String, kind As VK)
        Me.Sql = sql
        Me.Kind = kind
    End Sub
End Class

' A column of a table, view or derived table, or of a query's result.
Friend Class SCol
    Public Name As String       ' as SQL Server names it
    Public Pg As String         ' PostgreSQL column name or output label
    Public Kind As VK
    Public Citext As Boolean
    Public PgType As String
    Public Identity As Boolean
    Public DefaultSql As String
    Public DefaultName As String
End Class

Friend Class TableInfo
    Public Schema As String
    Public Pg As String
    Public Name As String
    Public Cols As New List(Of SCol)
    Public ReadOnly Property Full As String
        Get
            Return Translator.Q(Schema) & "." & Translator.Q(Pg)
        End Get
    End Property
    Public Function Find(name As String) As SCol
        Return Cols.FirstOrDefault(Function(c) String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase))
    End Function
End Class

Friend Class Source
    Public Name As String
    Public PgAlias As String
    Public Cols As List(Of SCol)
End Class

Friend Class Scope
    Public Parent As Scope
    Public Sources As New List(Of Source)
End Class

Friend Class QueryResult
    Public Sql As String
    Public Cols As New List(Of SCol)
End Class

Friend Enum StepKind
    Rows
    Count
    Silent
End Enum

Friend Class PgStep
    Public Sql As String
    Public Kind As StepKind
    Public Cols As List(Of SCol)
    Public Identity As Boolean   ' an INSERT that returns the IDENTITY values it gave
    Public Ddl As Boolean
    Public Sub New(sql As String, kind As StepKind)
        Me.Sql = sql
        Me.Kind = kind
    End Sub
End Class

Friend Class Translator
    Private ReadOnly Sess As EngineSession
    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

    Public Sub New(session As EngineSession)
        Sess = session
    End Sub

    ' ---------------------------------------------------------------- helpers

    Public Shared Function Q(name As String) As String
        Return """" & name.ToLowerInvariant().Replace("""", """""") & """"
    End Function

    Public Shared Function Quote(s As String) As String
        Return "'" & s.Replace("'", "''") & "'"
    End Function

    Public Shared Function Unsupported(f As TSqlFragment) As EngineException
        Return New EngineException(50000, "The SQL Server stand-in does not handle " & f.GetType().Name & ": " & FragmentText(f))
    End Function

    Public Shared Function FragmentText(f As TSqlFragment) As String
        If f.ScriptTokenStream Is Nothing OrElse f.FirstTokenIndex < 0 Then Return ""
        Dim sb As New StringBuilder()
        For i = f.FirstTokenIndex To f.LastTokenIndex
            sb.Append(f.ScriptTokenStream(i).Text)
        Next
        Dim t = sb.ToString().Trim()
        Return If(t.Length > 200, t.Substring(0, 200) & "...", t)
    End Function

    Public Shared Function PgOf(k As VK) As String
        Select Case k
            Case VK.Int : Return "integer"
            Case VK.Money : Return "numeric(19,4)"
            Case VK.Num : Return "numeric"
            Case VK.Float : Return "double precision"
            Case VK.Date : Return "timestamp(3) without time zone"
            Case VK.Bin : Return "bytea"
            Case VK.Bool : Return "boolean"
            Case Else : Return "text"
        End Select
    End Function

    Private Shared Function IsNumber(k As VK) As Boolean
        Return k = VK.Int OrElse k = VK.Money OrElse k = VK.Num OrElse k = VK.Float OrElse k = VK.Bool
    End Function

    Private Shared Function IsText(k As VK) As Boolean
        Return k = VK.Str OrElse k = VK.Unk
    End Function

    ' SQL Server's data type precedence, as far as the kinds go.
    Private Shared Function Rank(k As VK) As Integer
        Select Case k
            Case VK.Date : Return 9
            Case VK.Float : Return 8
            Case VK.Num : Return 7
            Case VK.Money : Return 6
            Case VK.Int : Return 5
            Case VK.Bool : Return 4
            Case VK.Bin : Return 3
            Case VK.Str : Return 2
            Case VK.Unk : Return 1
            Case Else : Return 0
        End Select
    End Function

    Private Shared Function Higher(a As VK, b As VK) As VK
        Return If(Rank(b) > Rank(a), b, a)
    End Function

    ' Kind and PostgreSQL type of a column type, as format_type writes it.
    Public Shared Function KindOfPg(pgType As String) As VK
        Dim t = pgType.ToLowerInvariant()
        If t = "numeric(19,4)" OrElse t = "numeric(10,4)" Then Return VK.Money
        If t.StartsWith("int") OrElse t = "smallint" OrElse t = "bigint" Then Return VK.Int
        If t.StartsWith("numeric") Then Return VK.Num
        If t = "double precision" OrElse t = "real" Then Return VK.Float
        If t.StartsWith("timestamp") OrElse t = "date" Then Return VK.Date
        If t = "bytea" Then Return VK.Bin
        If t = "boolean" Then Return VK.Bool
        Return VK.Str
    End Function

    ' The PostgreSQL column type for a T-SQL data type.
    Public Shared Function MapType(dt As DataTypeReference) As String
        Dim name = dt.Name.BaseIdentifier.Value.ToLowerInvariant()
        Dim ps As New List(Of String)
        Dim sdt = TryCast(dt, ParameterizedDataTypeReference)
        If sdt IsNot Nothing Then
            For Each p In sdt.Parameters
                ps.Add(CType(p, Literal).Value)
            Next
        End If
        Select Case name
            Case "int", "integer" : Return "integer"
            ' Both bit and tinyint become smallint with no range rule. A bit column keeps any
            ' number given, such as 2 or -1, and tinyint accepts negatives and values above 255.
            ' SQL Server turns any nonzero bit value into 1 and rejects tinyint values outside 0
            ' to 255.
            Case "smallint", "tinyint", "bit" : Return "smallint"
            Case "bigint" : Return "bigint"
            Case "float" : Return If(ps.Count > 0 AndAlso Integer.Parse(ps(0)) <= 24, "real", "double precision")
            Case "real" : Return "real"
            Case "money" : Return "numeric(19,4)"
            Case "smallmoney" : Return "numeric(10,4)"
            Case "decimal", "numeric"
                Dim p = If(ps.Count > 0, ps(0), "18"), sc = If(ps.Count > 1, ps(1), "0")
                Return "numeric(" & p & "," & sc & ")"
            ' The declared length is dropped. char and nchar values are not padded with spaces,
            ' and a value longer than the declared length is stored whole. SQL Server pads
            ' fixed-length types and fails the INSERT or UPDATE with a truncation error.
            Case "char", "varchar", "nchar", "nvarchar", "text", "ntext", "sysname" : Return "citext"
            ' All three map to millisecond timestamps. SQL Server rounds datetime to .000, .003 or
            ' .007 seconds, rounds smalldatetime to the minute, and keeps datetime2 to 100
            ' nanoseconds by default, so fractional parts can differ from SQL Server's.
            Case "datetime", "smalldatetime", "datetime2" : Return "timestamp(3) without time zone"
            Case "date" : Return "date"
            Case "image", "varbinary", "binary" : Return "bytea"
        End Select
        Throw New EngineException(2715, "Column, parameter, or variable: Cannot find data type " & dt.Name.BaseIdentifier.Value & " in the SQL Server stand-in.")
    End Function

    Private Shared Function TypeLength(dt As DataTypeReference) As Integer
        Dim sdt = TryCast(dt, ParameterizedDataTypeReference)
        If sdt Is Nothing OrElse sdt.Parameters.Count = 0 Then Return -1
        Dim l = TryCast(sdt.Parameters(0), Literal)
        If l Is Nothing OrElse TypeOf l Is MaxLiteral Then Return 0
        Return Integer.Parse(l.Value, Inv)
    End Function

    ' ---------------------------------------------------------------- values and conversions

    ' A parameter or variable value as a literal.
    Public Shared Function Literal(v As Object) As Ex
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return New Ex("NULL", VK.Nul)
        Select Case True
            Case TypeOf v Is String
                Return New Ex(Quote(CStr(v)), VK.Unk) With {.Lit = CStr(v)}
            Case TypeOf v Is Integer, TypeOf v Is Short, TypeOf v Is Byte, TypeOf v Is Long
                Return New Ex("(" & Convert.ToInt64(v).ToString(Inv) & ")", VK.Int)
            Case TypeOf v Is Double, TypeOf v Is Single
                Return New Ex("CAST('" & Convert.ToDouble(v).ToString("R", Inv) & "' AS double precision)", VK.Float)
            Case TypeOf v Is Decimal
                Return New Ex("CAST('" & CDec(v).ToString(Inv) & "' AS numeric)", VK.Num)
            Case TypeOf v Is DateTime
                Return New Ex("CAST('" & CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff", Inv) & "' AS timestamp(3))", VK.Date)
            Case TypeOf v Is Boolean
                Return New Ex(If(CBool(v), "1", "0"), VK.Int)
            Case TypeOf v Is Byte()
                Return New Ex("'\x" & Convert.ToHexString(CType(v, Byte())) & "'::bytea", VK.Bin)
        End Select
        Return New Ex(Quote(v.ToString()), VK.Unk) With {.Lit = v.ToString()}
    End Function

    ' The implicit conversion SQL Server makes of x where a value of kind k is wanted.
    Public Shared Function ToKind(x As Ex, k As VK) As Ex
        If x.Kind = k OrElse x.Kind = VK.Nul Then Return x
        If IsNumber(k) Then
            If x.Kind = VK.Unk Then
                If x.Lit IsNot Nothing AndAlso x.Lit.Trim() = "" Then Return New Ex("0", VK.Int)
                Return x
            End If
            If x.Kind = VK.Str Then Return New Ex("CAST(public.tsql_num(" & x.Sql & ") AS " & PgOf(k) & ")", k)
            Return x
        End If
        Select Case k
            Case VK.Date
                If x.Kind = VK.Unk Then
                    If x.Lit IsNot Nothing AndAlso x.Lit.Trim() = "" Then Return New Ex("CAST('1900-01-01' AS timestamp(3))", VK.Date)
                    Return x
                End If
                If x.Kind = VK.Str Then Return New Ex("public.tsql_date(" & x.Sql & ")", VK.Date)
            Case VK.Str
                If x.Kind = VK.Unk Then Return x
                Return New Ex("CAST(" & x.Sql & " AS text)", VK.Str)
        End Select
        Return x
    End Function

    ' A value stored into a column: the implicit conversion, and float to int truncated as SQL Server does.
    Public Shared Function ToColumn(x As Ex, c As SCol) As String
        Dim v = ToKind(x, c.Kind)
        If c.Kind = VK.Int AndAlso (v.Kind = VK.Float OrElse v.Kind = VK.Num OrElse v.Kind = VK.Money) Then Return "trunc(" & v.Sql & ")"
        If c.Kind = VK.Date AndAlso v.Kind = VK.Unk Then Return "CAST(" & v.Sql & " AS timestamp(3))"
        Return v.Sql
    End Function

    ' Text compared without case: citext on the typed side.
    Private Shared Function Ci(x As Ex) As String
        ' Casting to citext makes the comparison ignore case but still count trailing spaces, so
        ' 'a' = 'a ' is false here. SQL Server pads the shorter string before = and <> and treats
        ' the two as equal.
        If x.Kind = VK.Str AndAlso Not x.Citext Then Return "CAST(" & x.Sql & " AS citext)"
        Return x.Sql
    End Function

    ' Both sides of a comparison after SQL Server's implicit conversions.
    Private Shared Function Pair(a As Ex, b As Ex) As String()
        If IsText(a.Kind) AndAlso IsText(b.Kind) Then
            If a.Kind = VK.Unk AndAlso b.Kind = VK.Unk Then Return {"CAST(" & a.Sql & " AS citext)", b.Sql}
            Return {Ci(a), Ci(b)}
        End If
        If IsText(a.Kind) AndAlso b.Kind <> VK.Nul Then Return {ToKind(a, b.Kind).Sql, b.Sql}
        If IsText(b.Kind) AndAlso a.Kind <> VK.Nul Then Return {a.Sql, ToKind(b, a.Kind).Sql}
        Return {a.Sql, b.Sql}
    End Function

    Private Shared Function AsText(x As Ex) As String
        If x.Kind = VK.Unk OrElse x.Kind = VK.Str OrElse x.Kind = VK.Nul Then Return x.Sql
        Return "CAST(" & x.Sql & " AS text)"
    End Function

    Private Shared Function AsDate(x As Ex) As String
        Dim d = ToKind(x, VK.Date)
        If d.Kind = VK.Unk Then Return "CAST(" & d.Sql & " AS timestamp(3))"
        Return d.Sql
    End Function

    ' ---------------------------------------------------------------- names

    Public Shared Function NameText(so As SchemaObjectName) As String
        If so.DatabaseIdentifier IsNot Nothing Then
            Return so.DatabaseIdentifier.Value & "." & If(so.SchemaIdentifier Is Nothing, "", so.SchemaIdentifier.Value) & "." & so.BaseIdentifier.Value
        End If
        If so.SchemaIdentifier IsNot Nothing Then Return so.SchemaIdentifier.Value & "." & so.BaseIdentifier.Value
        Return so.BaseIdentifier.Value
    End Function

    ' The PostgreSQL schema of the database a name points to, or Nothing.
    Private Function SchemaFor(so As SchemaObjectName) As String
        If so.ServerIdentifier IsNot Nothing Then Throw Unsupported(so)
        Dim db = If(so.DatabaseIdentifier Is Nothing, Sess.Database, so.DatabaseIdentifier.Value)
        Dim real = Sess.FindDatabase(db)
        Return If(real Is Nothing, Nothing, real.ToLowerInvariant())
    End Function

    Public Function TableOf(so As SchemaObjectName, Optional missingNumber As Integer = 208) As TableInfo
        Dim schema = SchemaFor(so)
        Dim t = If(schema Is Nothing, Nothing, Sess.LoadTable(schema, so.BaseIdentifier.Value))
        If t Is Nothing Then
            If missingNumber = 208 Then Throw New EngineException(208, "Invalid object name '" & NameText(so) & "'.")
            Throw New EngineException(4902, "Cannot find the object """ & NameText(so) & """ because it does not exist or you do not have permissions.")
        End If
        Return t
    End Function

    ' ---------------------------------------------------------------- statements

    Public Function Translate(st As TSqlStatement) As List(Of PgStep)
        Select Case True
            Case TypeOf st Is SelectStatement
                Dim ss = CType(st, SelectStatement)
                ' SELECT ... INTO, a WITH clause and COMPUTE are refused with error 50000 here,
                ' though SQL Server runs them. The same goes for OUTPUT, TOP and a FROM clause in
                ' the INSERT, UPDATE and DELETE handlers below.
                If ss.Into IsNot Nothing OrElse ss.WithCtesAndXmlNamespaces IsNot Nothing OrElse ss.ComputeClauses.Count > 0 Then Throw Unsupported(st)
                Dim qr = Query(ss.QueryExpression, Nothing)
                Return New List(Of PgStep) From {New PgStep(qr.Sql, StepKind.Rows) With {.Cols = qr.Cols}}
            Case TypeOf st Is InsertStatement : Return Insert(CType(st, InsertStatement))
            Case TypeOf st Is UpdateStatement : Return Update(CType(st, UpdateStatement))
            Case TypeOf st Is DeleteStatement : Return Delete(CType(st, DeleteStatement))
            Case TypeOf st Is CreateTableStatement : Return CreateTable(CType(st, CreateTableStatement))
            Case TypeOf st Is AlterTableAddTableElementStatement : Return AlterAdd(CType(st, AlterTableAddTableElementStatement))
            Case TypeOf st Is AlterTableAlterColumnStatement : Return AlterColumn(CType(st, AlterTableAlterColumnStatement))
        End Select
        Throw Unsupported(st)
    End Function

    Private Shared Function Ddl(sql As String) As List(Of PgStep)
        Return New List(Of PgStep) From {New PgStep(sql, StepKind.Silent) With {.Ddl = True}}
    End Function

    Private Function Insert(ins As InsertStatement) As List(Of PgStep)
        Dim sp = ins.InsertSpecification
        If sp.OutputClause IsNot Nothing OrElse sp.OutputIntoClause IsNot Nothing OrElse sp.TopRowFilter IsNot Nothing OrElse ins.WithCtesAndXmlNamespaces IsNot Nothing Then Throw Unsupported(ins)
        Dim target = TryCast(sp.Target, NamedTableReference)
        If target Is Nothing Then Throw Unsupported(sp.Target)
        Dim t = TableOf(target.SchemaObject)
        Dim cols As List(Of SCol)
        If sp.Columns.Count > 0 Then
            cols = New List(Of SCol)
            For Each c In sp.Columns
                Dim n = c.MultiPartIdentifier.Identifiers.Last().Value
                Dim col = t.Find(n)
                If col Is Nothing Then Throw New EngineException(207, "Invalid column name '" & n & "'.")
                cols.Add(col)
            Next
        Else
            cols = t.Cols.Where(Function(c) Not c.Identity).ToList()
        End If
        Dim body As String
        Dim vs = TryCast(sp.InsertSource, ValuesInsertSource)
        Dim ss = TryCast(sp.InsertSource, SelectInsertSource)
        If vs IsNot Nothing AndAlso vs.IsDefaultValues Then
            body = "DEFAULT VALUES"
            cols = New List(Of SCol)
        ElseIf vs IsNot Nothing Then
            Dim rows As New List(Of String)
            For Each rv In vs.RowValues
                If rv.ColumnValues.Count <> cols.Count Then Throw CountError(sp.Columns.Count > 0, rv.ColumnValues.Count > cols.Count)
                Dim vals As New List(Of String)
                For i = 0 To cols.Count - 1
                    Dim v = rv.ColumnValues(i)
                    If TypeOf v Is DefaultLiteral Then vals.Add("DEFAULT") Else vals.Add(ToColumn(Expr(v, New Scope()), cols(i)))
                Next
                rows.Add("(" & String.Join(", ", vals) & ")")
            Next
            body = "VALUES " & String.Join(", ", rows)
        ElseIf ss IsNot Nothing Then
            Dim qr = Query(ss.Select, Nothing)
            If qr.Cols.Count <> cols.Count Then Throw CountError(sp.Columns.Count > 0, qr.Cols.Count > cols.Count)
            Dim vals As New List(Of String)
            For i = 0 To cols.Count - 1
                vals.Add(ToColumn(New Ex("q." & Q(qr.Cols(i).Pg), qr.Cols(i).Kind), cols(i)))
            Next
            body = "SELECT " & String.Join(", ", vals) & " FROM (" & qr.Sql & ") AS q"
        Else
            Throw Unsupported(sp.InsertSource)
        End If
        Dim sql = "INSERT INTO " & t.Full & If(cols.Count > 0, " (" & String.Join(", ", cols.Select(Function(c) Q(c.Pg))) & ") ", " ") & body
        Dim steps As New List(Of PgStep)
        Dim idc = t.Cols.FirstOrDefault(Function(c) c.Identity)
        If idc IsNot Nothing Then
            steps.Add(New PgStep(sql & " RETURNING " & Q(idc.Pg), StepKind.Count) With {.Identity = True})
            ' The identity column is created GENERATED BY DEFAULT, so an INSERT that names it is
            ' accepted at once. SQL Server rejects such an insert with error 544 unless SET
            ' IDENTITY_INSERT is ON for that table.
            If cols.Contains(idc) Then
                ' an explicit IDENTITY value moves the seed past it, as in SQL Server
                steps.Add(New PgStep("SELECT setval(pg_get_serial_sequence(" & Quote(t.Full) & ", " & Quote(idc.Pg) & "), (SELECT max(" & Q(idc.Pg) & ") FROM " & t.Full & "))", StepKind.Silent))
            End If
        Else
            steps.Add(New PgStep(sql, StepKind.Count))
        End If
        Return steps
    End Function

    Private Shared Function CountError(withList As Boolean, more As Boolean) As EngineException
        If Not withList Then Return New EngineException(213, "Column name or number of supplied values does not match table definition.")
        If more Then Return New EngineException(110, "There are fewer columns in the INSERT statement than values specified in the VALUES clause. The number of values in the VALUES clause must match the number of columns specified in the INSERT statement.")
        Return New EngineException(109, "There are more columns in the INSERT statement than values specified in the VALUES clause. The number of values in the VALUES clause must match the number of columns specified in the INSERT statement.")
    End Function

    Private Function TargetScope(target As TableReference, ByRef t As TableInfo, ByRef aliasName As String) As Scope
        Dim nt = TryCast(target, NamedTableReference)
        If nt Is Nothing Then Throw Unsupported(target)
        t = TableOf(nt.SchemaObject)
        aliasName = If(nt.Alias IsNot Nothing, nt.Alias.Value, nt.SchemaObject.BaseIdentifier.Value)
        Dim sc As New Scope()
        sc.Sources.Add(New Source With {.Name = aliasName, .PgAlias = aliasName.ToLowerInvariant(), .Cols = t.Cols})
        Return sc
    End Function

    Private Function WhereSql(w As WhereClause, sc As Scope) As String
        If w Is Nothing Then Return ""
        If w.Cursor IsNot Nothing Then Throw Unsupported(w)
        Return " WHERE " & Bool(w.SearchCondition, sc)
    End Function

    Private Function Update(us As UpdateStatement) As List(Of PgStep)
        Dim sp = us.UpdateSpecification
        If sp.FromClause IsNot Nothing OrElse sp.OutputClause IsNot Nothing OrElse sp.OutputIntoClause IsNot Nothing OrElse sp.TopRowFilter IsNot Nothing OrElse us.WithCtesAndXmlNamespaces IsNot Nothing Then Throw Unsupported(us)
        Dim t As TableInfo = Nothing, a As String = Nothing
        Dim sc = TargetScope(sp.Target, t, a)
        Dim sets As New List(Of String)
        For Each sc0 In sp.SetClauses
            Dim asg = TryCast(sc0, AssignmentSetClause)
            If asg Is Nothing OrElse asg.Variable IsNot Nothing OrElse asg.Column Is Nothing Then Throw Unsupported(sc0)
            Dim n = asg.Column.MultiPartIdentifier.Identifiers.Last().Value
            Dim col = t.Find(n)
            If col Is Nothing Then Throw New EngineException(207, "Invalid column name '" & n & "'.")
            Dim v = Expr(asg.NewValue, sc)
            Select Case asg.AssignmentKind
                Case AssignmentKind.Equals
                Case AssignmentKind.AddEquals : v = Arith(BinaryExpressionType.Add, New Ex(Q(a) & "." & Q(col.Pg), col.Kind) With {.Citext = col.Citext}, v)
                Case AssignmentKind.SubtractEquals : v = Arith(BinaryExpressionType.Subtract, New Ex(Q(a) & "." & Q(col.Pg), col.Kind), v)
                Case Else : Throw Unsupported(asg)
            End Select
            sets.Add(Q(col.Pg) & " = " & ToColumn(v, col))
        Next
        Dim sql = "UPDATE " & t.Full & " AS " & Q(a) & " SET " & String.Join(", ", sets) & WhereSql(sp.WhereClause, sc)
        Return New List(Of PgStep) From {New PgStep(sql, StepKind.Count)}
    End Function

    Private Function Delete(ds As DeleteStatement) As List(Of PgStep)
        Dim sp = ds.DeleteSpecification
        If sp.FromClause IsNot Nothing OrElse sp.OutputClause IsNot Nothing OrElse sp.OutputIntoClause IsNot Nothing OrElse sp.TopRowFilter IsNot Nothing OrElse ds.WithCtesAndXmlNamespaces IsNot Nothing Then Throw Unsupported(ds)
        Dim t As TableInfo = Nothing, a As String = Nothing
        Dim sc = TargetScope(sp.Target, t, a)
        Return New List(Of PgStep) From {New PgStep("DELETE FROM " & t.Full & " AS " & Q(a) & WhereSql(sp.WhereClause, sc), StepKind.Count)}
    End Function

    ' ---------------------------------------------------------------- DDL

    ' Column names are kept as created in the column comment, followed by a tab and the name of its
    ' DEFAULT constraint when it has one; the table name as created is the table comment.
    Private Shared Function ColComment(full As String, pg As String, name As String, defName As String) As String
        Return "COMMENT ON COLUMN " & full & "." & Q(pg) & " IS " & Quote(name & If(defName Is Nothing, "", vbTab & defName))
    End Function

    Private Sub CheckObjectName(schema As String, name As String)
        If name IsNot Nothing AndAlso Sess.ObjectExists(schema, name) Then Throw New EngineException(2714, "There is already an object named '" & name & "' in the database.")
    End Sub

    Private Function DefaultSql(e As ScalarExpression, pgType As String) As String
        Return ToColumn(Expr(e, New Scope()), New SCol With {.Kind = KindOfPg(pgType), .PgType = pgType})
    End Function

    ' "name type [identity] [NOT NULL] [PRIMARY KEY|UNIQUE]"; the default is given back apart.
    Private Function ColumnSql(cd As ColumnDefinition, ByRef defSql As String, ByRef defName As String, ByRef notNull As Boolean) As String
        If cd.ComputedColumnExpression IsNot Nothing Then Throw Unsupported(cd)
        Dim pgType = MapType(cd.DataType)
        Dim sb As New StringBuilder(Q(cd.ColumnIdentifier.Value) & " " & pgType)
        notNull = False
        If cd.IdentityOptions IsNot Nothing Then
            Dim seed = If(cd.IdentityOptions.IdentitySeed Is Nothing, "1", FragmentText(cd.IdentityOptions.IdentitySeed))
            Dim inc = If(cd.IdentityOptions.IdentityIncrement Is Nothing, "1", FragmentText(cd.IdentityOptions.IdentityIncrement))
            sb.Append(" GENERATED BY DEFAULT AS IDENTITY (START WITH " & seed & " INCREMENT BY " & inc & ")")
            notNull = True
        End If
        For Each c In cd.Constraints
            If TypeOf c Is NullableConstraintDefinition Then
                If Not CType(c, NullableConstraintDefinition).Nullable Then notNull = True
            ElseIf TypeOf c Is UniqueConstraintDefinition Then
                sb.Append(If(CType(c, UniqueConstraintDefinition).IsPrimaryKey, " PRIMARY KEY", " UNIQUE"))
            Else
                Throw Unsupported(c)
            End If
        Next
        If notNull Then sb.Append(" NOT NULL")
        defSql = Nothing : defName = Nothing
        If cd.DefaultConstraint IsNot Nothing Then
            defSql = DefaultSql(cd.DefaultConstraint.Expression, pgType)
            If cd.DefaultConstraint.ConstraintIdentifier IsNot Nothing Then defName = cd.DefaultConstraint.ConstraintIdentifier.Value
        End If
        Return sb.ToString()
    End Function

    Private Shared Function KeySql(u As UniqueConstraintDefinition) As String
        Return If(u.IsPrimaryKey, "PRIMARY KEY (", "UNIQUE (") & String.Join(", ", u.Columns.Select(Function(c) Q(c.Column.MultiPartIdentifier.Identifiers.Last().Value))) & ")"
    End Function

    Private Function CreateTable(ct As CreateTableStatement) As List(Of PgStep)
        Dim so = ct.SchemaObjectName
        Dim name = so.BaseIdentifier.Value
        ' Names starting with # are refused here, while SQL Server creates them as temporary
        ' tables in tempdb.
        If name.StartsWith("#") OrElse ct.AsNode OrElse ct.AsEdge OrElse ct.SelectStatement IsNot Nothing Then Throw Unsupported(ct)
        Dim schema = SchemaFor(so)
        If schema Is Nothing Then Throw New EngineException(2702, "Database '" & so.DatabaseIdentifier.Value & "' does not exist.")
        If Sess.LoadTable(schema, name) IsNot Nothing Then Throw New EngineException(2714, "There is already an object named '" & name & "' in the database.")
        Dim full = Q(schema) & "." & Q(name)
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim parts As New List(Of String), comments As New List(Of String)
        For Each cd In ct.Definition.ColumnDefinitions
            Dim cn = cd.ColumnIdentifier.Value
            If Not seen.Add(cn) Then Throw New EngineException(2705, "Column names in each table must be unique. Column name '" & cn & "' in table '" & name & "' is specified more than once.")
            Dim defSql As String = Nothing, defName As String = Nothing, nn As Boolean
            Dim c = ColumnSql(cd, defSql, defName, nn)
            If defSql IsNot Nothing Then c &= " DEFAULT " & defSql
            CheckObjectName(schema, defName)
            parts.Add(c)
            comments.Add(ColComment(full, cn, cn, defName))
        Next
        For Each tc In ct.Definition.TableConstraints
            Dim u = TryCast(tc, UniqueConstraintDefinition)
            If u Is Nothing Then Throw Unsupported(tc)
            parts.Add(KeySql(u))
        Next
        Dim sql = "CREATE TABLE " & full & " (" & String.Join(", ", parts) & ");" & vbLf &
                  "COMMENT ON TABLE " & full & " IS " & Quote(name) & ";" & vbLf & String.Join(";" & vbLf, comments)
        Return Ddl(sql)
    End Function

    Private Function AlterAdd(st As AlterTableAddTableElementStatement) As List(Of PgStep)
        Dim t = TableOf(st.SchemaObjectName, 4902)
        Dim def = st.Definition
        Dim sqls As New List(Of String)
        Dim added As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each cd In def.ColumnDefinitions
            Dim cn = cd.ColumnIdentifier.Value
            If t.Find(cn) IsNot Nothing OrElse Not added.Add(cn) Then Throw New EngineException(2705, "Column names in each table must be unique. Column name '" & cn & "' in table '" & t.Name & "' is specified more than once.")
            Dim defSql As String = Nothing, defName As String = Nothing, nn As Boolean
            Dim c = ColumnSql(cd, defSql, defName, nn)
            CheckObjectName(t.Schema, defName)
            If defSql IsNot Nothing AndAlso (cd.DefaultConstraint.WithValues OrElse nn) Then
                ' existing rows get the default
                sqls.Add("ALTER TABLE " & t.Full & " ADD COLUMN " & c & " DEFAULT " & defSql)
            Else
                sqls.Add("ALTER TABLE " & t.Full & " ADD COLUMN " & c)
                If defSql IsNot Nothing Then sqls.Add("ALTER TABLE " & t.Full & " ALTER COLUMN " & Q(cn) & " SET DEFAULT " & defSql)
            End If
            sqls.Add(ColComment(t.Full, cn, cn, defName))
        Next
        For Each tc In def.TableConstraints
            Dim dc = TryCast(tc, DefaultConstraintDefinition)
            Dim u = TryCast(tc, UniqueConstraintDefinition)
            If dc IsNot Nothing Then
                Dim defName = If(dc.ConstraintIdentifier Is Nothing, Nothing, dc.ConstraintIdentifier.Value)
                CheckObjectName(t.Schema, defName)
                Dim col = t.Find(dc.Column.Value)
                If col Is Nothing Then Throw New EngineException(1752, "Column '" & dc.Column.Value & "' in table '" & t.Name & "' is invalid for creating a default constraint.")
                If col.DefaultSql IsNot Nothing Then Throw New EngineException(1781, "Column already has a DEFAULT bound to it.")
                sqls.Add("ALTER TABLE " & t.Full & " ALTER COLUMN " & Q(col.Pg) & " SET DEFAULT " & DefaultSql(dc.Expression, col.PgType))
                sqls.Add(ColComment(t.Full, col.Pg, col.Name, defName))
            ElseIf u IsNot Nothing Then
                sqls.Add("ALTER TABLE " & t.Full & " ADD " & KeySql(u))
            Else
                Throw Unsupported(tc)
            End If
        Next
        Return Ddl(String.Join(";" & vbLf, sqls))
    End Function

    Private Function AlterColumn(st As AlterTableAlterColumnStatement) As List(Of PgStep)
        Dim t = TableOf(st.SchemaObjectName, 4902)
        Dim cn = st.ColumnIdentifier.Value
        Dim col = t.Find(cn)
        If col Is Nothing Then Throw New EngineException(4924, "ALTER TABLE ALTER COLUMN failed because column '" & cn & "' does not exist in table '" & t.Name & "'.")
        If st.DataType Is Nothing Then Throw Unsupported(st)
        Dim opt = st.AlterTableAlterColumnOption
        If opt <> AlterTableAlterColumnOption.NoOptionDefined AndAlso opt <> AlterTableAlterColumnOption.Null AndAlso opt <> AlterTableAlterColumnOption.NotNull Then Throw Unsupported(st)
        Dim pgType = MapType(st.DataType)
        Dim head = "ALTER TABLE " & t.Full & " ALTER COLUMN " & Q(col.Pg)
        Dim sqls As New List(Of String)
        If pgType <> col.PgType Then
            Dim nk = KindOfPg(pgType)
            Dim c = Q(col.Pg)
            Dim conv As String
            If nk = VK.Str Then
                conv = "CAST(CAST(" & c & " AS text) AS citext)"
            ElseIf col.Kind = VK.Str AndAlso IsNumber(nk) Then
                conv = "CAST(public.tsql_num(" & c & ") AS " & pgType & ")"
            ElseIf col.Kind = VK.Str AndAlso nk = VK.Date Then
                conv = "CAST(public.tsql_date(" & c & ") AS " & pgType & ")"
            Else
                conv = "CAST(" & c & " AS " & pgType & ")"
            End If
            ' SQL Server refuses to change the data type of a column that a DEFAULT constraint
            ' depends on, reporting that the constraint is dependent on the column. Here the
            ' default is dropped, the type is changed, and the default is put back through a cast.
            If col.DefaultSql IsNot Nothing Then sqls.Add(head & " DROP DEFAULT")
            sqls.Add(head & " TYPE " & pgType & " USING " & conv)
            If col.DefaultSql IsNot Nothing Then
                Dim d = If(nk = VK.Str, "CAST(CAST((" & col.DefaultSql & ") AS text) AS citext)", "CAST(CAST((" & col.DefaultSql & ") AS text) AS " & pgType & ")")
                sqls.Add(head & " SET DEFAULT " & d)
            End If
        End If
        If Not col.Identity Then sqls.Add(head & If(opt = AlterTableAlterColumnOption.NotNull, " SET NOT NULL", " DROP NOT NULL"))
        Return Ddl(String.Join(";" & vbLf, sqls))
    End Function

    ' ---------------------------------------------------------------- queries

    Public Function Query(qe As QueryExpression, outer As Scope) As QueryResult
        Select Case True
            Case TypeOf qe Is QuerySpecification
                Return Spec(CType(qe, QuerySpecification), outer)
            Case TypeOf qe Is QueryParenthesisExpression
                Dim inner = Query(CType(qe, QueryParenthesisExpression).QueryExpression, outer)
                inner.Sql = "(" & inner.Sql & ")" & OrderOffset(qe.OrderByClause, qe.OffsetClause, Nothing, inner.Cols, Nothing)
                Return inner
            Case TypeOf qe Is BinaryQueryExpression
                Dim b = CType(qe, BinaryQueryExpression)
                Dim a = Query(b.FirstQueryExpression, outer)
                Dim c = Query(b.SecondQueryExpression, outer)
                If a.Cols.Count <> c.Cols.Count Then Throw New EngineException(205, "All queries combined using a UNION, INTERSECT or EXCEPT operator must have an equal number of expressions in their target lists.")
                Dim opText As String
                Select Case b.BinaryQueryExpressionType
                    Case BinaryQueryExpressionType.Union : opText = " UNION "
                    Case BinaryQueryExpressionType.Except : opText = " EXCEPT "
                    Case Else : opText = " INTERSECT "
                End Select
                If b.All Then opText &= "ALL "
                For i = 0 To a.Cols.Count - 1
                    a.Cols(i).Kind = Higher(a.Cols(i).Kind, c.Cols(i).Kind)
                Next
                Dim r As New QueryResult With {.Cols = a.Cols}
                r.Sql = "(" & a.Sql & ")" & opText & "(" & c.Sql & ")" & OrderOffset(b.OrderByClause, b.OffsetClause, Nothing, a.Cols, Nothing)
                Return r
        End Select
        Throw Unsupported(qe)
    End Function

    Private Function Spec(qs As QuerySpecification, outer As Scope) As QueryResult
        If qs.ForClause IsNot Nothing OrElse qs.WindowClause IsNot Nothing Then Throw Unsupported(qs)
        Dim sc As New Scope With {.Parent = outer}
        Dim from = ""
        If qs.FromClause IsNot Nothing Then
            from = " FROM " & String.Join(", ", qs.FromClause.TableReferences.Select(Function(t) TableRef(t, sc)))
        End If
        Dim r As New QueryResult()
        Dim items As New List(Of String)
        For Each el In qs.SelectElements
            If TypeOf el Is SelectStarExpression Then
                Dim st = CType(el, SelectStarExpression)
                Dim srcs = sc.Sources
                If st.Qualifier IsNot Nothing Then
                    Dim qn = st.Qualifier.Identifiers.Last().Value
                    srcs = sc.Sources.Where(Function(s) String.Equals(s.Name, qn, StringComparison.OrdinalIgnoreCase)).ToList()
                    If srcs.Count = 0 Then Throw New EngineException(107, "The column prefix '" & qn & "' does not match with a table name or alias name used in the query.")
                End If
                If srcs.Count = 0 Then Throw New EngineException(263, "Must specify table to select from.")
                For Each s In srcs
                    For Each c In s.Cols
                        Dim label = "c" & (r.Cols.Count + 1).ToString(Inv)
                        items.Add(Q(s.PgAlias) & "." & Q(c.Pg) & " AS " & Q(label))
                        r.Cols.Add(New SCol With {.Name = c.Name, .Pg = label, .Kind = c.Kind, .Citext = c.Citext, .PgType = c.PgType})
                    Next
                Next
            ElseIf TypeOf el Is SelectScalarExpression Then
                Dim se = CType(el, SelectScalarExpression)
                Dim x = Expr(se.Expression, sc)
                Dim name = ""
                If se.ColumnName IsNot Nothing Then
                    name = se.ColumnName.Value
                ElseIf TypeOf se.Expression Is ColumnReferenceExpression Then
                    name = CType(se.Expression, ColumnReferenceExpression).MultiPartIdentifier.Identifiers.Last().Value
                End If
                Dim label = "c" & (r.Cols.Count + 1).ToString(Inv)
                items.Add(x.Sql & " AS " & Q(label))
                r.Cols.Add(New SCol With {.Name = name, .Pg = label, .Kind = x.Kind, .Citext = x.Citext})
            Else
                Throw Unsupported(el)
            End If
        Next
        Dim sb As New StringBuilder("SELECT ")
        If qs.UniqueRowFilter = UniqueRowFilter.Distinct Then sb.Append("DISTINCT ")
        sb.Append(String.Join(", ", items))
        sb.Append(from)
        If qs.WhereClause IsNot Nothing Then sb.Append(WhereSql(qs.WhereClause, sc))
        If qs.GroupByClause IsNot Nothing Then
            Dim g = qs.GroupByClause
            If g.All OrElse g.GroupByOption <> GroupByOption.None Then Throw Unsupported(g)
            Dim gs As New List(Of String)
            For Each spec0 In g.GroupingSpecifications
                Dim eg = TryCast(spec0, ExpressionGroupingSpecification)
                If eg Is Nothing Then Throw Unsupported(spec0)
                gs.Add(Expr(eg.Expression, sc).Sql)
            Next
            sb.Append(" GROUP BY " & String.Join(", ", gs))
        End If
        If qs.HavingClause IsNot Nothing Then sb.Append(" HAVING " & Bool(qs.HavingClause.SearchCondition, sc))
        sb.Append(OrderOffset(qs.OrderByClause, qs.OffsetClause, qs.TopRowFilter, r.Cols, sc))
        r.Sql = sb.ToString()
        Return r
    End Function

    ' ORDER BY (a bare name binds a result column first), TOP and OFFSET ... FETCH.
    Private Function OrderOffset(ob As OrderByClause, oc As OffsetClause, top As TopRowFilter, cols As List(Of SCol), sc As Scope) As String
        Dim sb As New StringBuilder()
        If ob IsNot Nothing Then
            Dim items As New List(Of String)
            For Each el In ob.OrderByElements
                Dim s As String = Nothing
                Dim cr = TryCast(el.Expression, ColumnReferenceExpression)
                If cr IsNot Nothing AndAlso cr.MultiPartIdentifier IsNot Nothing AndAlso cr.MultiPartIdentifier.Count = 1 Then
                    Dim n = cr.MultiPartIdentifier.Identifiers(0).Value
                    Dim c = cols.FirstOrDefault(Function(x) String.Equals(x.Name, n, StringComparison.OrdinalIgnoreCase))
                    If c IsNot Nothing Then s = Q(c.Pg)
                End If
                If s Is Nothing AndAlso TypeOf el.Expression Is IntegerLiteral Then s = CType(el.Expression, IntegerLiteral).Value
                If s Is Nothing Then
                    If sc Is Nothing Then Throw New EngineException(104, "ORDER BY items must appear in the select list if the statement contains a UNION, INTERSECT or EXCEPT operator.")
                    s = Expr(el.Expression, sc).Sql
                End If
                items.Add(s & If(el.SortOrder = SortOrder.Descending, " DESC", ""))
            Next
            sb.Append(" ORDER BY " & String.Join(", ", items))
        End If
        If top IsNot Nothing Then
            If top.Percent OrElse top.WithTies Then Throw Unsupported(top)
            sb.Append(" LIMIT (" & Expr(top.Expression, If(sc, New Scope())).Sql & ")")
        End If
        If oc IsNot Nothing Then
            Dim s0 = If(sc, New Scope())
            If oc.FetchExpression IsNot Nothing Then sb.Append(" LIMIT (" & Expr(oc.FetchExpression, s0).Sql & ")")
            sb.Append(" OFFSET (" & Expr(oc.OffsetExpression, s0).Sql & ")")
        End If
        Return sb.ToString()
    End Function

    Private Function TableRef(t As TableReference, sc As Scope) As String
        Select Case True
            Case TypeOf t Is NamedTableReference
                Dim nt = CType(t, NamedTableReference)
                If nt.TemporalClause IsNot Nothing OrElse nt.TableSampleClause IsNot Nothing Then Throw Unsupported(t)
                Dim ti = TableOf(nt.SchemaObject)
                Dim a = If(nt.Alias IsNot Nothing, nt.Alias.Value, nt.SchemaObject.BaseIdentifier.Value)
                sc.Sources.Add(New Source With {.Name = a, .PgAlias = a.ToLowerInvariant(), .Cols = ti.Cols})
                Return ti.Full & " AS " & Q(a)
            Case TypeOf t Is QualifiedJoin
                Dim j = CType(t, QualifiedJoin)
                Dim l = TableRef(j.FirstTableReference, sc)
                Dim r = TableRef(j.SecondTableReference, sc)
                Dim jt As String
                Select Case j.QualifiedJoinType
                    Case QualifiedJoinType.Inner : jt = " JOIN "
                    Case QualifiedJoinType.LeftOuter : jt = " LEFT JOIN "
                    Case QualifiedJoinType.RightOuter : jt = " RIGHT JOIN "
                    Case Else : jt = " FULL JOIN "
                End Select
                Return l & jt & r & " ON " & Bool(j.SearchCondition, sc)
            Case TypeOf t Is UnqualifiedJoin
                Dim j = CType(t, UnqualifiedJoin)
                Dim l = TableRef(j.FirstTableReference, sc)
                Dim r = TableRef(j.SecondTableReference, sc)
                Select Case j.UnqualifiedJoinType
                    Case UnqualifiedJoinType.CrossJoin : Return l & " CROSS JOIN " & r
                    Case UnqualifiedJoinType.CrossApply : Return l & " CROSS JOIN LATERAL " & r
                    Case Else : Return l & " LEFT JOIN LATERAL " & r & " ON TRUE"
                End Select
            Case TypeOf t Is JoinParenthesisTableReference
                Return "(" & TableRef(CType(t, JoinParenthesisTableReference).Join, sc) & ")"
            Case TypeOf t Is QueryDerivedTable
                Dim d = CType(t, QueryDerivedTable)
                Dim qr = Query(d.QueryExpression, sc)
                For i = 0 To Math.Min(d.Columns.Count, qr.Cols.Count) - 1
                    qr.Cols(i).Name = d.Columns(i).Value
                Next
                Dim a = d.Alias.Value
                sc.Sources.Add(New Source With {.Name = a, .PgAlias = a.ToLowerInvariant(), .Cols = qr.Cols})
                Return "(" & qr.Sql & ") AS " & Q(a)
        End Select
        Throw Unsupported(t)
    End Function

    Private Function Column(cr As ColumnReferenceExpression, sc As Scope) As Ex
        If cr.ColumnType <> ColumnType.Regular Then Throw Unsupported(cr)
        Dim ids = cr.MultiPartIdentifier.Identifiers
        Dim name = ids.Last().Value
        Dim qual = If(ids.Count >= 2, ids(ids.Count - 2).Value, Nothing)
        Dim s = sc
        While s IsNot Nothing
            If qual IsNot Nothing Then
                Dim src = s.Sources.FirstOrDefault(Function(x) String.Equals(x.Name, qual, StringComparison.OrdinalIgnoreCase))
                If src IsNot Nothing Then
                    Dim c = src.Cols.FirstOrDefault(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
                    If c Is Nothing Then Throw New EngineException(207, "Invalid column name '" & name & "'.")
                    Return ColEx(src, c)
                End If
            Else
                Dim found As Source = Nothing, fc As SCol = Nothing
                For Each src In s.Sources
                    Dim c = src.Cols.FirstOrDefault(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
                    If c IsNot Nothing Then
                        If found IsNot Nothing Then Throw New EngineException(209, "Ambiguous column name '" & name & "'.")
                        found = src : fc = c
                    End If
                Next
                If found IsNot Nothing Then Return ColEx(found, fc)
            End If
            s = s.Parent
        End While
        If qual IsNot Nothing Then Throw New EngineException(4104, "The multi-part identifier """ & String.Join(".", ids.Select(Function(i) i.Value)) & """ could not be bound.")
        Throw New EngineException(207, "Invalid column name '" & name & "'.")
    End Function

    Private Shared Function ColEx(src As Source, c As SCol) As Ex
        Return New Ex(Q(src.PgAlias) & "." & Q(c.Pg), c.Kind) With {.Citext = c.Citext}
    End Function

    ' ---------------------------------------------------------------- expressions

    Public Function Expr(e As ScalarExpression, sc As Scope) As Ex
        Select Case True
            Case TypeOf e Is ColumnReferenceExpression
                Return Column(CType(e, ColumnReferenceExpression), sc)
            Case TypeOf e Is IntegerLiteral
                Return New Ex(CType(e, IntegerLiteral).Value, VK.Int)
            Case TypeOf e Is NumericLiteral
                Return New Ex(CType(e, NumericLiteral).Value, VK.Num)
            Case TypeOf e Is RealLiteral
                Return New Ex("CAST('" & CType(e, RealLiteral).Value & "' AS double precision)", VK.Float)
            Case TypeOf e Is MoneyLiteral
                Return New Ex("CAST('" & CType(e, MoneyLiteral).Value.TrimStart("$"c) & "' AS numeric(19,4))", VK.Money)
            Case TypeOf e Is StringLiteral
                Dim v = CType(e, StringLiteral).Value
                Return New Ex(Quote(v), VK.Unk) With {.Lit = v}
            Case TypeOf e Is NullLiteral
                Return New Ex("NULL", VK.Nul)
            Case TypeOf e Is BinaryLiteral
                Dim v = CType(e, BinaryLiteral).Value
                Return New Ex("'\x" & v.Substring(2) & "'::bytea", VK.Bin)
            Case TypeOf e Is VariableReference
                Dim n = CType(e, VariableReference).Name
                Dim v As Object = Nothing
                If Not Sess.Vars.TryGetValue(n, v) Then Throw New EngineException(137, "Must declare the scalar variable """ & n & """.")
                Return Literal(v)
            Case TypeOf e Is GlobalVariableExpression
                Select Case CType(e, GlobalVariableExpression).Name.ToUpperInvariant()
                    ' @@IDENTITY and SCOPE_IDENTITY() both read the same session value here. In
                    ' SQL Server, @@IDENTITY also reflects identity values made by triggers, while
                    ' SCOPE_IDENTITY() keeps to the current scope.
                    Case "@@IDENTITY" : Return IdentityEx()
                    Case "@@ROWCOUNT" : Return New Ex(Sess.LastRowCount.ToString(Inv), VK.Int)
                    ' Only 0 or 1 is given here. SQL Server raises @@TRANCOUNT by one for each
                    ' nested BEGIN TRANSACTION.
                    Case "@@TRANCOUNT" : Return New Ex(If(Sess.InTransaction, "1", "0"), VK.Int)
                End Select
                Throw Unsupported(e)
            Case TypeOf e Is ParenthesisExpression
                Dim x = Expr(CType(e, ParenthesisExpression).Expression, sc)
                Return New Ex("(" & x.Sql & ")", x.Kind) With {.Citext = x.Citext, .Lit = x.Lit}
            Case TypeOf e Is UnaryExpression
                Dim u = CType(e, UnaryExpression)
                Dim x = Expr(u.Expression, sc)
                Select Case u.UnaryExpressionType
                    Case UnaryExpressionType.Positive : Return x
                    Case UnaryExpressionType.Negative
                        If x.Kind = VK.Unk Then x = ToKind(x, VK.Num)
                        Return New Ex("(-" & x.Sql & ")", If(x.Kind = VK.Unk, VK.Num, x.Kind))
                End Select
                Throw Unsupported(e)
            Case TypeOf e Is BinaryExpression
                Dim b = CType(e, BinaryExpression)
                Return Arith(b.BinaryExpressionType, Expr(b.FirstExpression, sc), Expr(b.SecondExpression, sc), e)
            Case TypeOf e Is ScalarSubquery
                Dim qr = Query(CType(e, ScalarSubquery).QueryExpression, sc)
                If qr.Cols.Count <> 1 Then Throw New EngineException(116, "Only one expression can be specified in the select list when the subquery is not introduced with EXISTS.")
                Return New Ex("(" & qr.Sql & ")", qr.Cols(0).Kind) With {.Citext = qr.Cols(0).Citext}
            Case TypeOf e Is SearchedCaseExpression
                Dim c = CType(e, SearchedCaseExpression)
                Dim conds = c.WhenClauses.Select(Function(w) Bool(w.WhenExpression, sc)).ToList()
                Dim thens = c.WhenClauses.Select(Function(w) Expr(w.ThenExpression, sc)).ToList()
                Return CaseEx("CASE", conds, thens, If(c.ElseExpression Is Nothing, Nothing, Expr(c.ElseExpression, sc)))
            Case TypeOf e Is SimpleCaseExpression
                Dim c = CType(e, SimpleCaseExpression)
                Dim inp = Expr(c.InputExpression, sc)
                Dim conds As New List(Of String)
                For Each w In c.WhenClauses
                    Dim p = Pair(inp, Expr(w.WhenExpression, sc))
                    conds.Add(p(0) & " = " & p(1))
                Next
                Dim thens = c.WhenClauses.Select(Function(w) Expr(w.ThenExpression, sc)).ToList()
                Return CaseEx("CASE", conds, thens, If(c.ElseExpression Is Nothing, Nothing, Expr(c.ElseExpression, sc)))
            Case TypeOf e Is NullIfExpression
                Dim n = CType(e, NullIfExpression)
                Dim a = Expr(n.FirstExpression, sc)
                Dim p = Pair(a, Expr(n.SecondExpression, sc))
                Return New Ex("NULLIF(" & p(0) & ", " & p(1) & ")", a.Kind) With {.Citext = a.Citext}
            Case TypeOf e Is CoalesceExpression
                Dim xs = CType(e, CoalesceExpression).Expressions.Select(Function(x) Expr(x, sc)).ToList()
                Return Coalesce(xs)
            Case TypeOf e Is ConvertCall
                Dim c = CType(e, ConvertCall)
                Dim style As Integer = -1
                If c.Style IsNot Nothing Then
                    Dim il = TryCast(c.Style, IntegerLiteral)
                    If il Is Nothing Then Throw Unsupported(c.Style)
                    style = Integer.Parse(il.Value, Inv)
                End If
                Return ConvertTo(c.DataType, Expr(c.Parameter, sc), style, e)
            Case TypeOf e Is CastCall
                Dim c = CType(e, CastCall)
                Return ConvertTo(c.DataType, Expr(c.Parameter, sc), -1, e)
            Case TypeOf e Is LeftFunctionCall
                Dim ps = CType(e, LeftFunctionCall).Parameters
                Return New Ex("left(" & AsText(Expr(ps(0), sc)) & ", " & Expr(ps(1), sc).Sql & ")", VK.Str)
            Case TypeOf e Is RightFunctionCall
                Dim ps = CType(e, RightFunctionCall).Parameters
                Return New Ex("right(" & AsText(Expr(ps(0), sc)) & ", " & Expr(ps(1), sc).Sql & ")", VK.Str)
            Case TypeOf e Is ParameterlessCall
                If CType(e, ParameterlessCall).ParameterlessCallType = ParameterlessCallType.CurrentTimestamp Then Return Now()
                Throw Unsupported(e)
            Case TypeOf e Is FunctionCall
                Return FunctionEx(CType(e, FunctionCall), sc)
        End Select
        Throw Unsupported(e)
    End Function

    Private Shared Function Now() As Ex
        Return New Ex("CAST(statement_timestamp() AS timestamp(3))", VK.Date)
    End Function

    Private Function IdentityEx() As Ex
        If Sess.LastIdentity Is Nothing Then Return New Ex("CAST(NULL AS numeric(38,0))", VK.Num)
        Return New Ex("CAST(" & Convert.ToInt64(Sess.LastIdentity).ToString(Inv) & " AS numeric(38,0))", VK.Num)
    End Function

    Private Shared Function Coalesce(xs As List(Of Ex)) As Ex
        Dim k = VK.Nul
        For Each x In xs
            If x.Kind <> VK.Nul AndAlso x.Kind <> VK.Unk Then k = Higher(k, x.Kind)
        Next
        If k = VK.Nul Then k = If(xs.Any(Function(x) x.Kind = VK.Unk), VK.Unk, VK.Nul)
        Dim parts = xs.Select(Function(x) If(k = VK.Unk OrElse k = VK.Nul, x.Sql, ToKind(x, k).Sql))
        Return New Ex("COALESCE(" & String.Join(", ", parts) & ")", If(k = VK.Unk, VK.Str, k)) With {.Citext = xs(0).Citext}
    End Function

    ' CASE takes the type of highest precedence among its results.
    Private Shared Function CaseEx(head As String, conds As List(Of String), thens As List(Of Ex), els As Ex) As Ex
        Dim all = New List(Of Ex)(thens)
        If els IsNot Nothing Then all.Add(els)
        Dim k = VK.Nul
        For Each x In all
            If x.Kind <> VK.Nul AndAlso x.Kind <> VK.Unk Then k = Higher(k, x.Kind)
        Next
        Dim conv = Function(x As Ex) If(k = VK.Nul, x.Sql, ToKind(x, k).Sql)
        Dim sb As New StringBuilder(head)
        For i = 0 To conds.Count - 1
            sb.Append(" WHEN " & conds(i) & " THEN " & conv(thens(i)))
        Next
        If els IsNot Nothing Then sb.Append(" ELSE " & conv(els))
        sb.Append(" END")
        Return New Ex(sb.ToString(), If(k = VK.Nul, VK.Str, k))
    End Function

    ' + - * / %: + joins text when both sides are text, as SQL Server does; a date plus a number adds days.
    Private Shared Function Arith(op As BinaryExpressionType, a As Ex, b As Ex, Optional e As TSqlFragment = Nothing) As Ex
        Dim opText As String
        Select Case op
            Case BinaryExpressionType.Add : opText = " + "
            Case BinaryExpressionType.Subtract : opText = " - "
            Case BinaryExpressionType.Multiply : opText = " * "
            Case BinaryExpressionType.Divide : opText = " / "
            Case BinaryExpressionType.Modulo : opText = " % "
            Case Else : Throw Unsupported(e)
        End Select
        Dim textA = IsText(a.Kind) OrElse a.Kind = VK.Nul, textB = IsText(b.Kind) OrElse b.Kind = VK.Nul
        If op = BinaryExpressionType.Add AndAlso textA AndAlso textB AndAlso Not (a.Kind = VK.Nul AndAlso b.Kind = VK.Nul) Then
            Return New Ex("(" & a.Sql & " || " & b.Sql & ")", VK.Str)
        End If
        If a.Kind = VK.Date AndAlso IsNumber(b.Kind) AndAlso (op = BinaryExpressionType.Add OrElse op = BinaryExpressionType.Subtract) Then
            Return New Ex("(" & a.Sql & opText & "(" & b.Sql & ") * interval '1 day')", VK.Date)
        End If
        If b.Kind = VK.Date AndAlso IsNumber(a.Kind) AndAlso op = BinaryExpressionType.Add Then
            Return New Ex("(" & b.Sql & " + (" & a.Sql & ") * interval '1 day')", VK.Date)
        End If
        ' Any date or binary operand left at this point is refused. SQL Server also allows
        ' datetime + datetime and datetime - datetime, treating the values as day counts from its
        ' base date.
        If a.Kind = VK.Date OrElse b.Kind = VK.Date OrElse a.Kind = VK.Bin OrElse b.Kind = VK.Bin Then
            Throw New EngineException(8117, "Operand data type is invalid for the " & opText.Trim() & " operator (SQL Server stand-in): " & If(e Is Nothing, "", FragmentText(e)))
        End If
        Dim k = Higher(If(IsText(a.Kind), VK.Nul, a.Kind), If(IsText(b.Kind), VK.Nul, b.Kind))
        If k = VK.Nul Then k = VK.Num
        Dim x = ToKind(a, k), y = ToKind(b, k)
        Return New Ex("(" & x.Sql & opText & y.Sql & ")", k)
    End Function

    ' ---------------------------------------------------------------- conditions

    Public Function Bool(e As BooleanExpression, sc As Scope) As String
        Select Case True
            Case TypeOf e Is BooleanComparisonExpression
                Dim c = CType(e, BooleanComparisonExpression)
                Dim p = Pair(Expr(c.FirstExpression, sc), Expr(c.SecondExpression, sc))
                Dim op As String
                Select Case c.ComparisonType
                    Case BooleanComparisonType.Equals : op = " = "
                    Case BooleanComparisonType.NotEqualToBrackets, BooleanComparisonType.NotEqualToExclamation : op = " <> "
                    Case BooleanComparisonType.GreaterThan : op = " > "
                    Case BooleanComparisonType.LessThan : op = " < "
                    Case BooleanComparisonType.GreaterThanOrEqualTo, BooleanComparisonType.NotLessThan : op = " >= "
                    Case BooleanComparisonType.LessThanOrEqualTo, BooleanComparisonType.NotGreaterThan : op = " <= "
                    Case Else : Throw Unsupported(e)
                End Select
                Return "(" & p(0) & op & p(1) & ")"
            Case TypeOf e Is BooleanBinaryExpression
                Dim b = CType(e, BooleanBinaryExpression)
                Dim op = If(b.BinaryExpressionType = BooleanBinaryExpressionType.And, " AND ", " OR ")
                Return "(" & Bool(b.FirstExpression, sc) & op & Bool(b.SecondExpression, sc) & ")"
            Case TypeOf e Is BooleanNotExpression
                Return "(NOT " & Bool(CType(e, BooleanNotExpression).Expression, sc) & ")"
            Case TypeOf e Is BooleanParenthesisExpression
                Return "(" & Bool(CType(e, BooleanParenthesisExpression).Expression, sc) & ")"
            Case TypeOf e Is BooleanIsNullExpression
                Dim n = CType(e, BooleanIsNullExpression)
                Return "(" & Expr(n.Expression, sc).Sql & If(n.IsNot, " IS NOT NULL)", " IS NULL)")
            Case TypeOf e Is InPredicate
                Dim p = CType(e, InPredicate)
                Dim x = Expr(p.Expression, sc)
                Dim notText = If(p.NotDefined, " NOT IN (", " IN (")
                If p.Subquery IsNot Nothing Then
                    Dim qr = Query(p.Subquery.QueryExpression, sc)
                    If qr.Cols.Count <> 1 Then Throw New EngineException(116, "Only one expression can be specified in the select list when the subquery is not introduced with EXISTS.")
                    Dim xs = x.Sql
                    If IsText(x.Kind) AndAlso IsText(qr.Cols(0).Kind) Then
                        xs = Ci(x)
                        If Not qr.Cols(0).Citext Then qr.Sql = "SELECT CAST(q." & Q(qr.Cols(0).Pg) & " AS citext) FROM (" & qr.Sql & ") AS q"
                    ElseIf IsText(x.Kind) Then
                        xs = ToKind(x, qr.Cols(0).Kind).Sql
                    End If
                    Return "(" & xs & notText & qr.Sql & "))"
                End If
                Dim vals As New List(Of String)
                Dim left As String = x.Sql
                For Each v In p.Values
                    Dim pr = Pair(x, Expr(v, sc))
                    left = pr(0)
                    vals.Add(pr(1))
                Next
                Return "(" & left & notText & String.Join(", ", vals) & "))"
            Case TypeOf e Is LikePredicate
                Dim l = CType(e, LikePredicate)
                Dim esc = If(l.EscapeExpression Is Nothing, "''", Expr(l.EscapeExpression, sc).Sql)
                ' ILIKE has no character-set wildcards. SQL Server's LIKE treats [abc], [a-z] and
                ' [^a] as sets that match one character, but here the brackets match themselves
                ' literally.
                Return "(CAST(" & AsText(Expr(l.FirstExpression, sc)) & " AS text)" & If(l.NotDefined, " NOT ILIKE ", " ILIKE ") & AsText(Expr(l.SecondExpression, sc)) & " ESCAPE " & esc & ")"
            Case TypeOf e Is ExistsPredicate
                Return "(EXISTS (" & Query(CType(e, ExistsPredicate).Subquery.QueryExpression, sc).Sql & "))"
            Case TypeOf e Is BooleanTernaryExpression
                Dim t = CType(e, BooleanTernaryExpression)
                Dim x = Expr(t.FirstExpression, sc)
                Dim p1 = Pair(x, Expr(t.SecondExpression, sc)), p2 = Pair(x, Expr(t.ThirdExpression, sc))
                Return "(" & p1(0) & If(t.TernaryExpressionType = BooleanTernaryExpressionType.NotBetween, " NOT BETWEEN ", " BETWEEN ") & p1(1) & " AND " & p2(1) & ")"
        End Select
        Throw Unsupported(e)
    End Function

    ' ---------------------------------------------------------------- functions

    Private Function FunctionEx(f As FunctionCall, sc As Scope) As Ex
        If f.CallTarget IsNot Nothing OrElse f.OverClause IsNot Nothing OrElse f.WithinGroupClause IsNot Nothing Then Throw Unsupported(f)
        Dim name = f.FunctionName.Value.ToUpperInvariant()
        Dim ps = f.Parameters
        Dim arg = Function(i As Integer) Expr(ps(i), sc)
        Dim need = Sub(n As Integer)
                       If ps.Count <> n Then Throw New EngineException(174, "The " & name.ToLowerInvariant() & " function requires " & n & " argument(s).")
                   End Sub
        Select Case name
            Case "ISNULL"
                need(2)
                Dim a = arg(0), b = arg(1)
                If a.Kind = VK.Nul OrElse a.Kind = VK.Unk Then Return New Ex("COALESCE(" & a.Sql & ", " & b.Sql & ")", If(b.Kind = VK.Unk OrElse b.Kind = VK.Nul, VK.Str, b.Kind))
                Return New Ex("COALESCE(" & a.Sql & ", " & ToKind(b, a.Kind).Sql & ")", a.Kind) With {.Citext = a.Citext}
            Case "CONCAT"
                Return New Ex("concat(" & String.Join(", ", ps.Select(Function(p) AsText(Expr(p, sc)))) & ")", VK.Str)
            Case "LEN"
                need(1)
                Return New Ex("length(rtrim(" & AsText(arg(0)) & "))", VK.Int)
            Case "SUBSTRING"
                need(3)
                Return New Ex("substr(" & AsText(arg(0)) & ", " & arg(1).Sql & ", " & arg(2).Sql & ")", VK.Str)
            Case "REPLACE"
                need(3)
                Return New Ex("replace(" & AsText(arg(0)) & ", " & AsText(arg(1)) & ", " & AsText(arg(2)) & ")", VK.Str)
            Case "LTRIM", "RTRIM", "UPPER", "LOWER"
                need(1)
                Return New Ex(name.ToLowerInvariant() & "(" & AsText(arg(0)) & ")", VK.Str)
            Case "YEAR", "MONTH", "DAY"
                need(1)
                Return New Ex("CAST(extract(" & name.ToLowerInvariant() & " from " & AsDate(arg(0)) & ") AS integer)", VK.Int)
            Case "GETDATE", "SYSDATETIME", "CURRENT_TIMESTAMP"
                Return Now()
            Case "DATEADD"
                need(3)
                Dim unitPart = DatePart(ps(0))
                ' The count goes through ToKind, which leaves numeric and float values as they
                ' are. DATEADD(day, 1.7, d) therefore adds 1.7 days here, whereas SQL Server
                ' truncates the number to 1 before adding.
                Return New Ex("(" & AsDate(arg(2)) & " + (" & ToKind(arg(1), VK.Int).Sql & ") * interval '" & unitPart & "')", VK.Date)
            Case "DATEDIFF"
                need(3)
                Return DateDiff(DatePart(ps(0)), AsDate(arg(1)), AsDate(arg(2)))
            Case "COUNT", "COUNT_BIG"
                need(1)
                Dim cr = TryCast(ps(0), ColumnReferenceExpression)
                Dim inner = If(cr IsNot Nothing AndAlso cr.ColumnType = ColumnType.Wildcard, "*", arg(0).Sql)
                Dim dist = If(f.UniqueRowFilter = UniqueRowFilter.Distinct, "DISTINCT ", "")
                Return New Ex("CAST(count(" & dist & inner & ") AS " & If(name = "COUNT", "integer", "bigint") & ")", VK.Int)
            Case "SUM", "AVG", "MAX", "MIN"
                need(1)
                Dim a = arg(0)
                Dim dist = If(f.UniqueRowFilter = UniqueRowFilter.Distinct, "DISTINCT ", "")
                Dim agg = name.ToLowerInvariant() & "(" & dist & a.Sql & ")"
                If a.Kind = VK.Int AndAlso name = "SUM" Then Return New Ex("CAST(" & agg & " AS integer)", VK.Int)
                If a.Kind = VK.Int AndAlso name = "AVG" Then Return New Ex("CAST(trunc(" & agg & ") AS integer)", VK.Int)
                If a.Kind = VK.Money AndAlso (name = "SUM" OrElse name = "AVG") Then Return New Ex("CAST(" & agg & " AS numeric(19,4))", VK.Money)
                If (name = "SUM" OrElse name = "AVG") AndAlso IsText(a.Kind) Then Throw New EngineException(8117, "Operand data type varchar is invalid for " & name.ToLowerInvariant() & " operator.")
                Return New Ex(agg, If(a.Kind = VK.Unk, VK.Str, a.Kind)) With {.Citext = a.Citext}
            Case "SCOPE_IDENTITY"
                Return IdentityEx()
            Case "FORMAT"
                If ps.Count < 2 OrElse ps.Count > 3 Then need(2)
                Dim pat = TryCast(ps(1), StringLiteral)
                Dim a = arg(0)
                If pat Is Nothing OrElse Not (a.Kind = VK.Date OrElse a.Kind = VK.Unk OrElse a.Kind = VK.Str OrElse a.Kind = VK.Nul) Then Throw Unsupported(f)
                ' A third (culture) argument is accepted but never read, and to_char without the
                ' TM prefix writes English month and day names. SQL Server formats with the given
                ' or session culture, and its FORMAT also takes numeric values, which are refused
                ' here.
                Return New Ex("to_char(" & AsDate(a) & ", " & Quote(NetDatePattern(pat.Value)) & ")", VK.Str)
        End Select
        Throw New EngineException(195, "'" & f.FunctionName.Value & "' is not a recognized built-in function name.")
    End Function

    Private Shared Function DatePart(p As ScalarExpression) As String
        Dim cr = TryCast(p, ColumnReferenceExpression)
        Dim lit = TryCast(p, Literal)
        If cr Is Nothing AndAlso lit Is Nothing Then Throw Unsupported(p)
        Dim n = If(cr IsNot Nothing, cr.MultiPartIdentifier.Identifiers.Last().Value, lit.Value).ToLowerInvariant()
        Select Case n
            Case "year", "yy", "yyyy" : Return "1 year"
            Case "quarter", "qq", "q" : Return "3 month"
            Case "month", "mm", "m" : Return "1 month"
            Case "day", "dd", "d", "dayofyear", "dy", "y", "weekday", "dw" : Return "1 day"
            Case "week", "wk", "ww" : Return "1 week"
            Case "hour", "hh" : Return "1 hour"
            Case "minute", "mi", "n" : Return "1 minute"
            Case "second", "ss", "s" : Return "1 second"
            Case "millisecond", "ms" : Return "1 millisecond"
        End Select
        Throw New EngineException(155, "'" & n & "' is not a recognized datepart option.")
    End Function

    ' DATEDIFF counts the boundaries crossed, as SQL Server does.
    Private Shared Function DateDiff(unitPart As String, a As String, b As String) As Ex
        Dim yd = "(extract(year from " & b & ") - extract(year from " & a & "))"
        Dim s As String
        Select Case unitPart
            Case "1 year" : s = yd
            Case "1 month" : s = "(" & yd & " * 12 + extract(month from " & b & ") - extract(month from " & a & "))"
            Case "3 month" : s = "(" & yd & " * 4 + extract(quarter from " & b & ") - extract(quarter from " & a & "))"
            Case "1 day" : s = "(CAST(" & b & " AS date) - CAST(" & a & " AS date))"
            Case "1 week" : s = "((CAST(date_trunc('week', " & b & " + interval '1 day') AS date) - CAST(date_trunc('week', " & a & " + interval '1 day') AS date)) / 7)"
            Case Else
                Dim u = unitPart.Substring(2)
                Dim secs = If(u = "hour", "3600", If(u = "minute", "60", If(u = "second", "1", "0.001")))
                s = "floor(extract(epoch from (date_trunc('" & u & "', " & b & ") - date_trunc('" & u & "', " & a & "))) / " & secs & ")"
        End Select
        Return New Ex("CAST(" & s & " AS integer)", VK.Int)
    End Function

    ' A .NET custom date pattern as a PostgreSQL to_char pattern.
    Public Shared Function NetDatePattern(p As String) As String
        Dim sb As New StringBuilder()
        Dim i = 0
        While i < p.Length
            Dim ch = p(i)
            Dim n = 1
            While i + n < p.Length AndAlso p(i + n) = ch
                n += 1
            End While
            Dim tok As String = Nothing
            Select Case ch
                Case "d"c : tok = If(n = 1, "FMDD", If(n = 2, "DD", If(n = 3, "Dy", "FMDay")))
                Case "M"c : tok = If(n = 1, "FMMM", If(n = 2, "MM", If(n = 3, "Mon", "FMMonth")))
                ' A single y gives two digits here. In .NET, "y" gives the year within the century
                ' without a leading zero, so the outputs differ for years ending in 00 to 09.
                Case "y"c : tok = If(n <= 2, "YY", "YYYY")
                Case "H"c : tok = If(n = 1, "FMHH24", "HH24")
                Case "h"c : tok = If(n = 1, "FMHH12", "HH12")
                Case "m"c : tok = If(n = 1, "FMMI", "MI")
                Case "s"c : tok = If(n = 1, "FMSS", "SS")
                ' f and ff both give three fraction digits here, where .NET gives one and two. A
                ' single t gives the whole AM or PM, where .NET's "t" gives only the first letter
                ' of the designator.
                Case "f"c : tok = If(n <= 3, "MS", "US")
                Case "t"c : tok = "AM"
            End Select
            If tok Is Nothing Then
                If ch = "\"c AndAlso i + 1 < p.Length Then
                    sb.Append("""" & p(i + 1) & """") : i += 2 : Continue While
                End If
                sb.Append("""" & New String(ch, n) & """")
            Else
                sb.Append(tok)
            End If
            i += n
        End While
        Return sb.ToString()
    End Function

    ' CONVERT and CAST, with the styles the code uses.
    Private Function ConvertTo(dt As DataTypeReference, x As Ex, style As Integer, e As TSqlFragment) As Ex
        Dim tn = dt.Name.BaseIdentifier.Value.ToLowerInvariant()
        Select Case tn
            Case "varchar", "nvarchar", "char", "nchar", "text", "ntext"
                Dim s As String
                Select Case x.Kind
                    Case VK.Date
                        Select Case style
                            Case -1, 0, 100
                                s = "(to_char(" & x.Sql & ", 'Mon ') || lpad(to_char(" & x.Sql & ", 'FMDD'), 2) || to_char(" & x.Sql & ", ' YYYY ') || lpad(to_char(" & x.Sql & ", 'FMHH12'), 2) || to_char(" & x.Sql & ", ':MIAM'))"
                            Case Else
                                Dim fmt = DateStyle(style)
                                If fmt Is Nothing Then Throw New EngineException(281, style & " is not a valid style number when converting from datetime to a character string (SQL Server stand-in).")
                                s = "to_char(" & x.Sql & ", '" & fmt & "')"
                        End Select
                    Case VK.Money
                        If style > 0 Then Throw Unsupported(e)
                        s = "CAST(round(" & x.Sql & ", 2) AS text)"
                    Case VK.Unk, VK.Nul, VK.Str
                        s = x.Sql
                    Case VK.Bin
                        Throw Unsupported(e)
                    Case Else
                        ' Float values are cast to text with PostgreSQL's full output. SQL
                        ' Server's default style for float and real gives at most six significant
                        ' digits and switches to scientific notation for larger values.
                        s = "CAST(" & x.Sql & " AS text)"
                End Select
                Dim len = TypeLength(dt)
                If len = -1 AndAlso (tn.EndsWith("char")) Then len = 30
                If len > 0 Then s = "left(" & s & ", " & len & ")"
                Return New Ex(s, VK.Str)
            Case "datetime", "smalldatetime", "datetime2", "date"
                Dim s As String
                If IsText(x.Kind) AndAlso style > 0 Then
                    Dim fmt = DateStyle(style)
                    If fmt Is Nothing Then Throw New EngineException(281, style & " is not a valid style number when converting to datetime (SQL Server stand-in).")
                    s = "CAST(to_timestamp(" & x.Sql & ", '" & fmt & "') AS timestamp(3))"
                ElseIf IsNumber(x.Kind) Then
                    s = "(CAST('1900-01-01' AS timestamp(3)) + (" & x.Sql & ") * interval '1 day')"
                Else
                    s = AsDate(x)
                End If
                ' The result is still marked as a datetime kind. A later CONVERT to varchar
                ' therefore uses the month-name style 0 format, whereas SQL Server's date type
                ' converts to yyyy-mm-dd text by default.
                If tn = "date" Then s = "CAST(CAST(" & s & " AS date) AS timestamp(3))"
                Return New Ex(s, VK.Date)
        End Select
        Dim pgType = MapType(dt)
        Dim k = KindOfPg(pgType)
        If k = VK.Int AndAlso (x.Kind = VK.Float OrElse x.Kind = VK.Num OrElse x.Kind = VK.Money) Then Return New Ex("CAST(trunc(" & x.Sql & ") AS " & pgType & ")", k)
        If IsNumber(k) AndAlso x.Kind = VK.Unk AndAlso x.Lit IsNot Nothing AndAlso x.Lit.Trim() = "" Then Return New Ex("CAST(0 AS " & pgType & ")", k)
        If IsNumber(k) AndAlso x.Kind = VK.Str Then Return New Ex("CAST(public.tsql_num(" & x.Sql & ") AS " & pgType & ")", k)
        Return New Ex("CAST(" & x.Sql & " AS " & pgType & ")", k)
    End Function

    Private Shared Function DateStyle(style As Integer) As String
        Select Case style
            Case 101 : Return "MM/DD/YYYY"
            Case 102 : Return "YYYY.MM.DD"
            Case 103 : Return "DD/MM/YYYY"
            Case 104 : Return "DD.MM.YYYY"
            Case 105 : Return "DD-MM-YYYY"
            Case 112 : Return "YYYYMMDD"
            Case 8, 108 : Return "HH24:MI:SS"
            Case 23 : Return "YYYY-MM-DD"
            Case 20, 120 : Return "YYYY-MM-DD HH24:MI:SS"
            Case 21, 121 : Return "YYYY-MM-DD HH24:MI:SS.MS"
            Case 126 : Return "YYYY-MM-DD""T""HH24:MI:SS.MS"
        End Select
        Return Nothing
    End Function
End Class
