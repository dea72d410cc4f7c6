' The SQL Server stand-in: the types that pass between the TDS listener (Tds.vb) and the T-SQL
' session that runs a batch on MariaDB (TSqlSession.vb).

''' <summary>
''' A parameter of an RPC call (sp_executesql): its name with the @, its value (DBNull.Value for
''' NULL) and its declared type as TDS gave it, such as "nvarchar", "int", "datetime".
''' </summary>
Public Class TSqlParameter
  Public Name As String
  Public Value As Object
  Public TypeName As String
End Class

Public Class TSqlColumn
  Public Name As String
  ''' <summary>Integer, Long, Short, Byte, Boolean, DateTime, Decimal, Double or String.</summary>
  Public DataType As Type
End Class

''' <summary>
''' One answer of a batch: a result set (Columns and Rows) for a SELECT that returns rows to the
''' client, or a row count (Columns is Nothing) for INSERT, UPDATE and DELETE.
''' </summary>
Public Class TSqlResult
  Public Columns As List(Of TSqlColumn)
  Public Rows As New List(Of Object())
  Public RowCount As Long
End Class

''' <summary>
''' An error that ends the batch, with SQL Server's error number; Results holds what the batch
''' answered before it.
''' </summary>
Public Class TSqlError
  Inherits Exception
  Public Number As Integer
  Public Results As New List(Of TSqlResult)
  Public Sub New(ByVal Number As Integer, ByVal Message As String)
    MyBase.New(Message)
    Me.Number = Number
  End Sub
End Class
