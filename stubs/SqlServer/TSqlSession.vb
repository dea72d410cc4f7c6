' The SQL Server stand-in: one MariaDB session per TDS connection, running T-SQL batches (TSqlParser, TSqlTranslate).
Imports MySql.Data.MySqlClient

''' <summary>
''' One MariaDB session per TDS connection. Run takes a T-SQL batch with its parameters and
''' gives back what SQL Server would answer. Variables are MariaDB user variables of the same
''' name; #temp tables are MariaDB temporary tables of this session.
''' </summary>
Partial Public Class TSqlSession
  Implements IDisposable

  Private con As MySqlConnection
  Private loginDb As String

  ''' <summary>Opens the session; a wrong login throws TSqlError 18456.</summary>
  Public Sub New(ByVal Server As String, ByVal Port As Integer, ByVal User As String, ByVal Password As String, ByVal Database As String)
    Dim b As New MySqlConnectionStringBuilder
    b.Server = Server : b.Port = CUInt(Port) : b.UserID = User : b.Password = Password : b.Database = Database
    b.SslMode = MySqlSslMode.Disabled : b.AllowUserVariables = True : b.CharacterSet = "utf8mb4"
    ' Found rows, not changed rows: an UPDATE that sets the same value still counts, as in SQL Server.
    b.UseAffectedRows = False
    ' A new session starts without the #temp tables of an earlier one: no pooled MariaDB sessions.
    b.Pooling = False
    con = New MySqlConnection(b.ConnectionString)
    Try
      con.Open()
    Catch ex As MySqlException
      Throw New TSqlError(18456, "Login failed for user '" & User & "'.")
    End Try
    loginDb = con.Database
    NonQuery("SET SESSION sql_mode = 'STRICT_TRANS_TABLES,ERROR_FOR_DIVISION_BY_ZERO,NO_ENGINE_SUBSTITUTION'")
  End Sub

  Public ReadOnly Property Database As String
    Get
      Return con.Database
    End Get
  End Property

  ''' <summary>The reset flag of a pooled connection: temporary tables and variables go.</summary>
  Public Sub Reset()
    For Each t In temps
      NonQuery("DROP TEMPORARY TABLE IF EXISTS " & Q(t))
    Next
    temps.Clear()
    varTypes.Clear()
    If con.Database <> loginDb Then con.ChangeDatabase(loginDb)
  End Sub

  Public Function Run(ByVal Batch As String, ByVal Parameters As List(Of TSqlParameter)) As List(Of TSqlResult)
    Dim results As New List(Of TSqlResult)
    Try
      Dim stmts = TSqlParser.Parse(Batch)
      ' The parameters and the batch's DECLAREd variables all start here, the DECLAREd ones as NULL.
      varTypes.Clear()
      Dim sets As New List(Of String)
      Using cmd As New MySqlCommand("", con)
        For Each p In Parameters
          varTypes(p.Name) = TypeSpec(If(p.TypeName, "nvarchar"), "", "")
          cmd.Parameters.AddWithValue("@__p" & sets.Count, If(TypeOf p.Value Is Boolean, CInt(p.Value) And 1, p.Value))
          sets.Add(p.Name & " = @__p" & sets.Count)
        Next
        Declares(stmts, sets)
        If sets.Count > 0 Then
          cmd.CommandText = "SET " & String.Join(", ", sets)
          cmd.ExecuteNonQuery()
        End If
      End Using
      For Each s In stmts
        Exec(s, results)
      Next
    Catch ex As MySqlException
      Dim e As New TSqlError(SqlNumber(ex.Number), ex.Message)
      e.Results = results
      Throw e
    Catch ex As TSqlError
      ex.Results = results
      Throw
    Catch ex As Exception
      Throw New TSqlError(50000, ex.Message) With {.Results = results}
    End Try
    Return results
  End Function

  Private Sub Declares(ByVal Stmts As List(Of TStmt), ByVal Sets As List(Of String))
    For Each s In Stmts
      If s Is Nothing Then Continue For
      For i = 0 To If(s.Kind = "DECLARE", s.Vars.Count - 1, -1)
        varTypes(s.Vars(i)) = s.Types(i)
        Sets.Add(s.Vars(i) & " = NULL")
      Next
      Declares(s.Body, Sets)
      Declares(New List(Of TStmt) From {s.ElseStmt}, Sets)
    Next
  End Sub

  Private Shared Function SqlNumber(ByVal MyNumber As Integer) As Integer
    Select Case MyNumber
      Case 1146 : Return 208
      Case 1054 : Return 207
      Case 1062 : Return 2627
      Case 1048, 1364 : Return 515
      Case 1064 : Return 102
      Case 1050 : Return 2714
      Case 1051 : Return 3701
      Case 1451, 1452 : Return 547
    End Select
    Return 50000
  End Function

  Private Sub Exec(ByVal S As TStmt, ByVal Results As List(Of TSqlResult))
    Select Case S.Kind
      Case "DECLARE", "SETVAR"
        For i = 0 To S.Vars.Count - 1
          If S.Exprs(i) Is Nothing Then Continue For
          Dim t As String = ""
          Dim v = Ex(S.Exprs(i), New TScope, t)
          NonQuery("SET " & S.Vars(i) & " = " & Conv(v, t, VarType(S.Vars(i)), True))
        Next
      Case "IF"
        If Cond(S.Cond) Then
          Exec(S.Body(0), Results)
        ElseIf S.ElseStmt IsNot Nothing Then
          Exec(S.ElseStmt, Results)
        End If
      Case "WHILE"
        While Cond(S.Cond)
          Exec(S.Body(0), Results)
        End While
      Case "BLOCK"
        For Each b In S.Body
          Exec(b, Results)
        Next
      Case "SELECT"
        Dim names As New List(Of String), types As New List(Of String)
        Dim sql = SelectSql(S.Sel, Nothing, names, types, Nothing)
        ' A SELECT that assigns variables returns no rows to the client.
        If S.Sel.Items.Exists(Function(it) it.Var IsNot Nothing) Then
          NonQuery(sql)
        Else
          Results.Add(Query(sql, names, types))
        End If
      Case "INSERT", "UPDATE", "DELETE"
        Results.Add(New TSqlResult With {.RowCount = NonQuery(DmlSql(S))})
      Case "CREATE", "ALTER", "DROP", "TRUNCATE", "DISABLE"
        NonQuery(DdlSql(S))
        Dim tbl = S.Names(S.Names.Count - 1)
        If tbl.StartsWith("#") AndAlso S.Kind = "CREATE" Then temps.Add(tbl)
        If S.Kind = "DROP" Then temps.Remove(tbl)
      Case "TRIGGER"
        For Each t In TriggerSql(S)
          NonQuery(t)
        Next
      Case "USE"
        con.ChangeDatabase(ResolveDb(S.Names(0)))
        tblCache.Clear() : colCache.Clear()
    End Select
  End Sub

  Private Function Cond(ByVal E As TNode) As Boolean
    Using cmd As New MySqlCommand("SELECT CASE WHEN " & X(E, New TScope) & " THEN 1 ELSE 0 END", con)
      Return CInt(cmd.ExecuteScalar()) = 1
    End Using
  End Function

  Private Function NonQuery(ByVal Sql As String) As Integer
    Using cmd As New MySqlCommand(Sql, con)
      cmd.CommandTimeout = 0
      Return cmd.ExecuteNonQuery()
    End Using
  End Function

  Private Function Rows(ByVal Sql As String) As List(Of Object())
    Return Query(Sql, Nothing, Nothing).Rows
  End Function

  ''' <summary>A result set; each column gets the .NET type SqlClient would give for its T-SQL type.</summary>
  Private Function Query(ByVal Sql As String, ByVal Names As List(Of String), ByVal Types As List(Of String)) As TSqlResult
    Dim res As New TSqlResult With {.Columns = New List(Of TSqlColumn)}
    Using cmd As New MySqlCommand(Sql, con)
      cmd.CommandTimeout = 0
      Using r = cmd.ExecuteReader()
        Dim own = Names IsNot Nothing AndAlso Names.Count = r.FieldCount AndAlso Not Names.Contains(Nothing)
        For i = 0 To r.FieldCount - 1
          Dim ty = If(own, NetType(Types(i)), Nothing)
          If ty Is Nothing Then ty = NetType(r.GetFieldType(i))
          res.Columns.Add(New TSqlColumn With {.Name = If(own, Names(i), r.GetName(i)), .DataType = ty})
        Next
        While r.Read()
          Dim row(r.FieldCount - 1) As Object
          r.GetValues(row)
          For i = 0 To row.Length - 1
            If Not IsDBNull(row(i)) AndAlso row(i).GetType IsNot res.Columns(i).DataType Then
              row(i) = Convert.ChangeType(row(i), res.Columns(i).DataType, Globalization.CultureInfo.InvariantCulture)
            End If
          Next
          res.Rows.Add(row)
        End While
      End Using
    End Using
    res.RowCount = res.Rows.Count
    Return res
  End Function

  Private Shared Function NetType(ByVal Spec As String) As Type
    Select Case Code(Spec)
      Case "b" : Return GetType(Boolean)
      Case "y" : Return GetType(Byte)
      Case "h" : Return GetType(Short)
      Case "i" : Return GetType(Integer)
      Case "l" : Return GetType(Long)
      Case "n" : Return GetType(Decimal)
      Case "f" : Return GetType(Double)
      Case "d" : Return GetType(DateTime)
      Case "s" : Return GetType(String)
    End Select
    Return Nothing
  End Function

  ''' <summary>The nearest of the types the TDS side sends, for a column whose T-SQL type is unknown.</summary>
  Private Shared Function NetType(ByVal T As Type) As Type
    If {GetType(Integer), GetType(Long), GetType(Short), GetType(Byte), GetType(Boolean), GetType(DateTime), GetType(Decimal), GetType(Double), GetType(String)}.Contains(T) Then Return T
    If T Is GetType(SByte) Then Return GetType(Short)
    If T Is GetType(UInt16) OrElse T Is GetType(UInt32) Then Return GetType(Long)
    If T Is GetType(UInt64) Then Return GetType(Decimal)
    If T Is GetType(Single) Then Return GetType(Double)
    Return GetType(String)
  End Function

  Public Sub Dispose() Implements IDisposable.Dispose
    con.Dispose()
  End Sub
End Class
