' SQL Server stand-in: the types that join the TDS endpoint (Tds.vb) to the engine (Engine.vb)
' that runs each T-SQL batch on PostgreSQL.
Imports System.Collections.Generic

Public Enum ColType
    Int
    SmallInt
    TinyInt
    BigInt
    Float
    Real
    [Decimal]
    Money
    DateTime
    Bit
    NVarChar
    VarBinary
End Enum

' One parameter of sp_executesql: Value is Nothing for NULL, else String, Integer, Long, Short, Byte,
' Double, Single, Decimal, DateTime, Boolean or Byte().
Public Class SqlParam
    Public Name As String
    Public Type As ColType
    Public Value As Object
End Class

Public Class ResultColumn
    Public Name As String
    Public Type As ColType
    Public Precision As Byte = 38
    Public Scale As Byte
    Public Nullable As Boolean = True
End Class

' What one statement gave: a result set (Columns not Nothing), a row count (RowCount >= 0), or an error.
Public Class Outcome
    Public Columns As List(Of ResultColumn)
    Public Rows As New List(Of Object())
    Public RowCount As Integer = -1
    Public ErrorNumber As Integer
    Public ErrorMessage As String
    Public ErrorSeverity As Byte = 16
End Class
