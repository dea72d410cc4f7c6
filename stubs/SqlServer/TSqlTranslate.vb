' The SQL Server stand-in: turns parsed T-SQL statements into MariaDB SQL with SQL Server's meaning.
Imports MySql.Data.MySqlClient

''' <summary>A FROM item as the translator sees it: the alias it is emitted under and its columns' types.</summary>
Public Class TSrcInfo
  Public [Alias] As String
  Public TName As String
  Public Sql As String
  Public Cols As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
End Class

Public Class TScope
  Public Up As TScope
  Public Srcs As New List(Of TSrcInfo)
End Class

Partial Public Class TSqlSession
  ' Types are specs: a code letter and its arguments. b bit, y tinyint, h smallint, i int, l bigint,
  ' n decimal (n18,2), f float, d datetime, s string (s50; s alone is max); "" is unknown or NULL.
  Private varTypes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
  Private temps As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
  Private dbCache As Dictionary(Of String, String)
  Private tblCache As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
  Private colCache As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
  ' While a trigger's body is translated: its table and the event of the MariaDB trigger being made.
  Private trig As TSrcInfo
  Private trigEvent As String

  Public Shared Function TypeSpec(ByVal Name As String, ByVal A1 As String, ByVal A2 As String) As String
    Select Case Name.Split("("c)(0).Trim.ToLowerInvariant
      Case "bit" : Return "b"
      Case "tinyint" : Return "y"
      Case "smallint" : Return "h"
      Case "int", "integer" : Return "i"
      Case "bigint" : Return "l"
      Case "decimal", "numeric" : Return "n" & If(A1 = "", "18", A1) & "," & If(A2 = "", "0", A2)
      Case "money" : Return "n19,4"
      Case "float", "real" : Return "f"
      ' date is kept as a full datetime here, so its time of day survives. SQL Server's date type
      ' holds no time.
      Case "datetime", "smalldatetime", "date", "datetime2" : Return "d"
      Case "uniqueidentifier" : Return "s36"
    End Select
    ' Any other type name becomes a string spec, and a string type with no length becomes the
    ' unbounded s. SQL Server gives varchar or nvarchar without a length a length of 1 in a
    ' declaration and 30 in CAST or CONVERT.
    Return "s" & If(A1.ToUpperInvariant = "MAX", "", A1)
  End Function

  ''' <summary>The spec of a MariaDB column type as SHOW COLUMNS gives it.</summary>
  Private Shared Function MyTypeSpec(ByVal T As String) As String
    T = T.ToLowerInvariant
    If T.StartsWith("tinyint(1)") Then Return "b"
    If T.StartsWith("tinyint") Then Return "y"
    If T.StartsWith("smallint") Then Return "h"
    If T.StartsWith("int") OrElse T.StartsWith("mediumint") Then Return "i"
    If T.StartsWith("bigint") Then Return "l"
    If T.StartsWith("decimal") Then Return "n" & T.Substring(8).TrimEnd(")"c)
    If T.StartsWith("double") OrElse T.StartsWith("float") Then Return "f"
    If T.StartsWith("date") OrElse T.StartsWith("timestamp") Then Return "d"
    Dim m = System.Text.RegularExpressions.Regex.Match(T, "^(var)?char\((\d+)\)")
    Return "s" & If(m.Success, m.Groups(2).Value, "")
  End Function

  Private Shared Function DdlType(ByVal Spec As String) As String
    Select Case Code(Spec)
      Case "b" : Return "TINYINT(1)"
      Case "y" : Return "TINYINT UNSIGNED"
      Case "h" : Return "SMALLINT"
      Case "i" : Return "INT"
      Case "l" : Return "BIGINT"
      Case "n" : Return "DECIMAL(" & Spec.Substring(1) & ")"
      Case "f" : Return "DOUBLE"
      Case "d" : Return "DATETIME"
    End Select
    If Spec = "s" Then Return "LONGTEXT"
    Return If(CInt(Spec.Substring(1)) > 1000, "TEXT", "VARCHAR(" & Spec.Substring(1) & ")")
  End Function

  Private Shared Function Code(ByVal Spec As String) As String
    Return If(String.IsNullOrEmpty(Spec), "", Spec.Substring(0, 1))
  End Function

  Private Shared Function IsInt(ByVal Spec As String) As Boolean
    Return Code(Spec) <> "" AndAlso "byhil".Contains(Code(Spec))
  End Function

  ''' <summary>The type of a numeric operation: the higher of the two, as SQL Server ranks them.</summary>
  Private Shared Function Promote(ByVal A As String, ByVal B As String) As String
    Const Rank As String = "sbyhilnfd"
    If Code(A) = "" Then Return B
    If Code(B) = "" Then Return A
    Return If(Rank.IndexOf(Code(A)) >= Rank.IndexOf(Code(B)), A, B)
  End Function

  Private Shared Function Q(ByVal Name As String) As String
    Return "`" & Name.Replace("`", "``") & "`"
  End Function

  Private Shared Function Lit(ByVal S As String) As String
    Return "'" & S.Replace("\", "\\").Replace("'", "''") & "'"
  End Function

  ''' <summary>A string to datetime as SQL Server reads it: yyyyMMdd [HH:mm[:ss]] or yyyy-MM-dd [HH:mm:ss].</summary>
  Private Shared Function DT(ByVal Sql As String) As String
    If System.Text.RegularExpressions.Regex.IsMatch(Sql, "^'[0-9]{8}") Then Sql = "'" & Sql.Substring(1, 4) & "-" & Sql.Substring(5, 2) & "-" & Sql.Substring(7)
    If Not Sql.StartsWith("'") Then Sql = "REGEXP_REPLACE(" & Sql & ", '^([0-9]{4})([0-9]{2})([0-9]{2})', '\\1-\\2-\\3')"
    Return "CAST(" & Sql & " AS DATETIME)"
  End Function

  ''' <summary>Converts a value of type From to type ToSpec; Trunc cuts strings to the length (CAST, variables).</summary>
  Private Shared Function Conv(ByVal Sql As String, ByVal From As String, ByVal ToSpec As String, ByVal Trunc As Boolean) As String
    Dim f = Code(From), c = Code(ToSpec)
    If c = "" OrElse f = "" OrElse Sql = "NULL" Then Return Sql
    Select Case c
      Case "d"
        Return If(f = "s", DT(Sql), Sql)
      Case "s"
        Dim r = Sql
        If f = "d" Then
          ' A datetime becomes yyyy-mm-dd hh:mi:ss. SQL Server's default conversion of a datetime
          ' to a string gives style 0 instead, with a month name and a 12-hour time.
          r = "DATE_FORMAT(" & Sql & ", '%Y-%m-%d %H:%i:%s')"
        ElseIf f <> "s" Then
          r = "CAST(" & Sql & " AS CHAR)"
        End If
        Return If(Trunc AndAlso ToSpec.Length > 1, "LEFT(" & r & ", " & ToSpec.Substring(1) & ")", r)
      Case "b"
        If f = "b" Then Return Sql
        If f = "s" Then Return "(CASE WHEN UPPER(" & Sql & ") = 'TRUE' THEN 1 WHEN UPPER(" & Sql & ") = 'FALSE' THEN 0 ELSE CAST(" & Sql & " AS DECIMAL(38,10)) <> 0 END)"
        Return "(" & Sql & " <> 0)"
      Case "n"
        Return If(f = c AndAlso From = ToSpec, Sql, "CAST(" & Sql & " AS DECIMAL(" & ToSpec.Substring(1) & "))")
      Case "f"
        Return If(f = "f", Sql, "CAST(" & Sql & " AS DOUBLE)")
    End Select
    If IsInt(From) Then Return Sql
    ' The string is not checked. SQL Server fails to convert a non-numeric string such as 'abc' to
    ' an integer with an error, while here it is left to MariaDB's CAST AS SIGNED.
    If f = "s" Then Return "CAST(" & Sql & " AS SIGNED)"
    Return "CAST(TRUNCATE(" & Sql & ", 0) AS SIGNED)"
  End Function

  ''' <summary>Makes two compared values comparable: a string against a datetime or a bit is converted.</summary>
  Private Shared Sub Match(ByRef A As String, ByVal TA As String, ByRef B As String, ByVal TB As String)
    If Code(TB) = "s" AndAlso (Code(TA) = "d" OrElse Code(TA) = "b") Then B = Conv(B, TB, TA, False)
    If Code(TA) = "s" AndAlso (Code(TB) = "d" OrElse Code(TB) = "b") Then A = Conv(A, TA, TB, False)
  End Sub

  Private Function VarType(ByVal Name As String) As String
    If Not varTypes.ContainsKey(Name) Then Throw New TSqlError(137, "Must declare the scalar variable """ & Name & """.")
    Return varTypes(Name)
  End Function

  Private Function X(ByVal E As TNode, ByVal Sc As TScope) As String
    Dim t As String = ""
    Return Ex(E, Sc, t)
  End Function

  ''' <summary>One expression in MariaDB SQL; T gets its type spec.</summary>
  Private Function Ex(ByVal E As TNode, ByVal Sc As TScope, ByRef T As String) As String
    Dim ta As String = "", tb As String = "", a As String, b As String
    Select Case E.Kind
      Case "num"
        ' Integer literals of ten or more digits are typed bigint here, even 1000000000, which
        ' fits in int. SQL Server types integer constants in int's range as int and larger ones as
        ' decimal.
        T = If(E.Text.Contains("."), "n38," & (E.Text.Length - E.Text.IndexOf(".") - 1), If(E.Text.Length > 9, "l", "i"))
        Return E.Text
      Case "str"
        T = "s" : Return Lit(E.Text)
      Case "null"
        T = "" : Return "NULL"
      Case "var"
        T = VarType(E.Text)
        Return If(Code(T) = "d", "CAST(" & E.Text & " AS DATETIME)", E.Text)
      Case "col"
        Return ColRef(E.Names, Sc, T)
      Case "star"
        T = ""
        If E.Names.Count = 0 Then Return "*"
        Return ColRef(E.Names.Concat({"x"}).ToList, Sc, ta).Split("."c)(0) & ".*"
      Case "sub"
        Dim ts As New List(Of String)
        a = SelectSql(E.Sel, Sc, New List(Of String), ts, Nothing)
        T = If(ts.Count > 0, ts(0), "")
        Return "(" & a & ")"
      Case "exists"
        T = "b" : Return "EXISTS (" & SelectSql(E.Sel, Sc, New List(Of String), New List(Of String), Nothing) & ")"
      Case "not"
        T = "b" : Return "(NOT " & X(E.Kids(0), Sc) & ")"
      Case "neg"
        Return "(-" & Ex(E.Kids(0), Sc, T) & ")"
      Case "isnull"
        T = "b" : Return "(" & X(E.Kids(0), Sc) & If(E.Neg, " IS NOT NULL)", " IS NULL)")
      Case "collate"
        ' The collation named in the T-SQL is not used. Every COLLATE becomes the case-insensitive
        ' utf8mb4_unicode_ci, so a case-sensitive SQL Server collation has no effect.
        Return "(" & Ex(E.Kids(0), Sc, T) & " COLLATE utf8mb4_unicode_ci)"
      Case "in"
        a = Ex(E.Kids(0), Sc, ta)
        If E.Sel IsNot Nothing Then
          b = SelectSql(E.Sel, Sc, New List(Of String), New List(Of String), Nothing)
        Else
          Dim l As New List(Of String)
          For Each k In E.Kids.Skip(1)
            Dim x1 = a, x2 = Ex(k, Sc, tb)
            Match(x1, ta, x2, tb)
            l.Add(x2)
          Next
          b = String.Join(", ", l)
        End If
        T = "b" : Return "(" & a & If(E.Neg, " NOT IN (", " IN (") & b & "))"
      Case "between"
        a = Ex(E.Kids(0), Sc, ta)
        Dim lo = Ex(E.Kids(1), Sc, tb), x0 = a
        Match(x0, ta, lo, tb)
        Dim hi = Ex(E.Kids(2), Sc, tb)
        Match(x0, ta, hi, tb)
        T = "b" : Return "(" & a & If(E.Neg, " NOT", "") & " BETWEEN " & lo & " AND " & hi & ")"
      Case "case"
        Dim vals As New List(Of String), tys As New List(Of String)
        Dim sb As New System.Text.StringBuilder("(CASE")
        If E.A IsNot Nothing Then sb.Append(" " & X(E.A, Sc))
        Dim n = E.Kids.Count - If(E.Neg, 1, 0)
        For i = 1 To n - 1 Step 2
          vals.Add(Ex(E.Kids(i), Sc, tb)) : tys.Add(tb)
        Next
        If E.Neg Then vals.Add(Ex(E.Kids(n), Sc, tb)) : tys.Add(tb)
        T = tys.FirstOrDefault(Function(s) s <> "")
        If T Is Nothing Then T = ""
        For i = 0 To vals.Count - 1
          If Code(T) = "d" Then vals(i) = Conv(vals(i), tys(i), T, False)
        Next
        For i = 0 To n - 2 Step 2
          sb.Append(" WHEN " & X(E.Kids(i), Sc) & " THEN " & vals(i \ 2))
        Next
        If E.Neg Then sb.Append(" ELSE " & vals(vals.Count - 1))
        Return sb.Append(" END)").ToString
      Case "cast"
        a = Ex(E.Kids(0), Sc, ta)
        T = E.Text
        If E.A IsNot Nothing AndAlso Code(ta) = "d" AndAlso Code(T) = "s" Then
          ' Of CONVERT's styles, only 112 is told apart. Every other style gives yyyy-mm-dd
          ' hh:mi:ss, though SQL Server's style 101, for one, gives mm/dd/yyyy.
          Dim fmt = If(X(E.A, Sc) = "112", "%Y%m%d", "%Y-%m-%d %H:%i:%s")
          Return Conv("DATE_FORMAT(" & a & ", '" & fmt & "')", "s", T, True)
        End If
        Return Conv(a, ta, T, True)
      Case "fn"
        Return Fn(E, Sc, T)
    End Select
    ' Binary operators.
    a = Ex(E.Kids(0), Sc, ta)
    b = Ex(E.Kids(1), Sc, tb)
    Select Case E.Text
      Case "AND", "OR"
        T = "b" : Return "(" & a & " " & E.Text & " " & b & ")"
      Case "=", "<>", "<", ">", "<=", ">=", "LIKE"
        Match(a, ta, b, tb)
        ' The LIKE pattern is passed on unchanged, so SQL Server's [abc] and [^abc] character
        ' classes are not rewritten for MariaDB's LIKE.
        T = "b" : Return "(" & a & If(E.Neg, " NOT ", " ") & E.Text & " " & b & ")"
      Case "+"
        If (Code(ta) = "s" OrElse ta = "") AndAlso (Code(tb) = "s" OrElse tb = "") AndAlso ta & tb <> "" Then
          T = "s" : Return "CONCAT(" & a & ", " & b & ")"
        End If
        If Code(ta) = "d" OrElse Code(tb) = "d" Then
          T = "d" : Return If(Code(ta) = "d", "(" & a & " + INTERVAL " & b & " DAY)", "(" & b & " + INTERVAL " & a & " DAY)")
        End If
      Case "/"
        T = Promote(ta, tb)
        ' No divide-by-zero check is emitted. SQL Server ends the statement with error 8134, while
        ' here the result is left to MariaDB.
        If IsInt(ta) AndAlso IsInt(tb) Then Return "(" & a & " DIV " & b & ")"
        Return "(" & a & " / " & b & ")"
    End Select
    T = Promote(ta, tb)
    Return "(" & a & " " & E.Text & " " & b & ")"
  End Function

  Private Function Fn(ByVal E As TNode, ByVal Sc As TScope, ByRef T As String) As String
    Dim args As New List(Of String), tys As New List(Of String)
    Dim name = E.Text
    Select Case name
      Case "GETDATE", "CURRENT_TIMESTAMP", "SYSDATETIME"
        ' All three become NOW(), which has whole seconds. SQL Server's GETDATE keeps fractions of
        ' a second, and SYSDATETIME returns datetime2.
        T = "d" : Return "NOW()"
      Case "OBJECT_ID"
        ' Any existing object gives 1 rather than its own id, the type argument is ignored, and an
        ' argument that is not a string literal gives NULL. SQL Server returns each object's
        ' distinct id.
        T = "i" : Return If(E.Kids(0).Kind = "str" AndAlso ObjectExists(E.Kids(0).Text), "1", "NULL")
      Case "OBJECTPROPERTY"
        ' ExecIsTriggerDisabled of object_id('name'): 0 while MariaDB holds a trigger of that name
        ' (it runs; DISABLE TRIGGER drops it), NULL when there is none, as for a missing object.
        Dim o = E.Kids(0)
        If E.Kids(1).Kind = "str" AndAlso E.Kids(1).Text.Equals("ExecIsTriggerDisabled", StringComparison.OrdinalIgnoreCase) AndAlso
           o.Kind = "fn" AndAlso o.Text = "OBJECT_ID" AndAlso o.Kids(0).Kind = "str" Then
          Dim parts = o.Kids(0).Text.Split("."c)
          T = "i"
          Return "(SELECT 0 FROM information_schema.TRIGGERS WHERE TRIGGER_SCHEMA = " & If(parts.Length >= 3 AndAlso parts(0) <> "", Lit(ResolveDb(parts(0))), "DATABASE()") &
                 " AND TRIGGER_NAME = " & Lit(parts(parts.Length - 1).Trim("["c, "]"c)) & ")"
        End If
      Case "DATEADD"
        Dim units As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
          {"dd", "DAY"}, {"d", "DAY"}, {"day", "DAY"}, {"mm", "MONTH"}, {"m", "MONTH"}, {"month", "MONTH"},
          {"yy", "YEAR"}, {"yyyy", "YEAR"}, {"year", "YEAR"}, {"hh", "HOUR"}, {"hour", "HOUR"},
          {"mi", "MINUTE"}, {"n", "MINUTE"}, {"minute", "MINUTE"}, {"ss", "SECOND"}, {"s", "SECOND"}, {"second", "SECOND"}}
        Dim d = Ex(E.Kids(2), Sc, T)
        d = Conv(d, T, "d", False)
        ' Only the units in the table above are known. Week, quarter or millisecond, which SQL
        ' Server accepts, end in a KeyNotFoundException rather than a T-SQL error.
        T = "d" : Return "DATE_ADD(" & d & ", INTERVAL " & X(E.Kids(1), Sc) & " " & units(E.Kids(0).Names(0)) & ")"
    End Select
    For Each k In E.Kids
      Dim tk As String = ""
      args.Add(If(k.Kind = "star", "*", Ex(k, Sc, tk)))
      tys.Add(tk)
    Next
    Select Case name
      Case "ISNULL", "COALESCE"
        T = tys.FirstOrDefault(Function(s) s <> "")
        If T Is Nothing Then T = ""
        For i = 1 To args.Count - 1
          args(i) = Conv(args(i), tys(i), T, False)
        Next
        name = "COALESCE"
      Case "ROUND"
        T = tys(0)
        If args.Count > 2 Then
          If args(2) <> "0" Then name = "TRUNCATE"
          args.RemoveAt(2)
        End If
      Case "COUNT"
        T = "i"
        If E.Neg Then args(0) = "DISTINCT " & args(0)
      Case "MAX", "MIN", "SUM", "ABS"
        T = tys(0)
      Case "OBJECTPROPERTY"
        T = "i" : Return "(CASE WHEN " & args(0) & " IS NULL THEN NULL ELSE 0 END)"
      Case "LEN"
        T = "i" : Return "CHAR_LENGTH(RTRIM(" & args(0) & "))"
      Case "REPLACE", "UPPER", "LOWER", "LTRIM", "RTRIM", "LEFT", "RIGHT", "SUBSTRING"
        T = "s"
      Case Else
        T = ""
    End Select
    Return name & "(" & String.Join(", ", args) & ")"
  End Function

  ''' <summary>A column: found by its qualifier (alias) or by its name among the FROM items, inner scope first.</summary>
  Private Function ColRef(ByVal Names As List(Of String), ByVal Sc As TScope, ByRef T As String) As String
    Dim col = Names(Names.Count - 1), qual = If(Names.Count > 1, Names(Names.Count - 2), "")
    Dim s = Sc
    While s IsNot Nothing
      For Each src In s.Srcs
        If qual = "" Then
          ' With no qualifier, the first source that has the column wins. SQL Server raises error
          ' 209 when two FROM items of one scope both have it.
          If src.Cols.TryGetValue(col, T) Then Return Q(src.Alias) & "." & Q(col)
        ElseIf String.Equals(src.Alias, qual, StringComparison.OrdinalIgnoreCase) Then
          If Not src.Cols.TryGetValue(col, T) Then T = ""
          Return Q(src.Alias) & "." & Q(col)
        End If
      Next
      s = s.Up
    End While
    T = ""
    ' A column found nowhere is passed on as written, where SQL Server rejects it with error 207.
    Return If(qual = "", "", Q(qual) & ".") & Q(col)
  End Function

  ''' <summary>A SELECT; Names and Types get its columns (Nothing for *); Targets, when given, are the types to convert the columns to.</summary>
  Private Function SelectSql(ByVal Sel As TSel, ByVal Outer As TScope, ByVal Names As List(Of String), ByVal Types As List(Of String), ByVal Targets As List(Of String)) As String
    Dim sc As New TScope With {.Up = Outer}
    Dim from = If(Sel.From Is Nothing, "", " FROM " & FromSql(Sel.From, sc))
    Dim items As New List(Of String)
    For i = 0 To Sel.Items.Count - 1
      Dim it = Sel.Items(i), t As String = ""
      Dim x1 = Ex(it.Expr, sc, t)
      If it.Expr.Kind = "star" Then
        items.Add(x1) : Names.Add(Nothing) : Types.Add("")
      ElseIf it.Var IsNot Nothing Then
        items.Add(it.Var & " := " & Conv(x1, t, VarType(it.Var), True))
      Else
        If Targets IsNot Nothing AndAlso i < Targets.Count Then x1 = Conv(x1, t, Targets(i), False) : t = Targets(i)
        Dim nm = If(it.Alias <> "", it.Alias, If(it.Expr.Kind = "col", it.Expr.Names(it.Expr.Names.Count - 1), ""))
        Names.Add(nm) : Types.Add(t)
        ' An unnamed column is called Column followed by its position, counted from 0. SQL Server
        ' sends an empty name for it.
        items.Add(x1 & " AS " & Q(If(nm = "", "Column" & i, nm)))
      End If
    Next
    Dim sql = "SELECT " & If(Sel.Distinct, "DISTINCT ", "") & String.Join(", ", items) & from
    If Sel.Where IsNot Nothing Then sql &= " WHERE " & X(Sel.Where, sc)
    If Sel.Group.Count > 0 Then sql &= " GROUP BY " & String.Join(", ", Sel.Group.Select(Function(g) X(g, sc)))
    If Sel.Having IsNot Nothing Then sql &= " HAVING " & X(Sel.Having, sc)
    If Sel.Order.Count > 0 Then sql &= " ORDER BY " & String.Join(", ", Sel.Order.Select(Function(o, i) X(o, sc) & If(Sel.Desc(i), " DESC", "")))
    If Sel.Top IsNot Nothing Then sql &= " LIMIT " & X(Sel.Top, sc)
    Return sql
  End Function

  ''' <summary>The FROM items with their joins; each is added to Sc under its alias.</summary>
  Private Function FromSql(ByVal Srcs As List(Of TSrc), ByVal Sc As TScope) As String
    Dim first = Sc.Srcs.Count
    For Each s In Srcs
      Dim info As New TSrcInfo
      If s.Sel IsNot Nothing Then
        Dim ns As New List(Of String), ts As New List(Of String)
        info.Sql = "(" & SelectSql(s.Sel, Nothing, ns, ts, Nothing) & ")"
        For i = 0 To ns.Count - 1
          If Not String.IsNullOrEmpty(ns(i)) Then info.Cols(ns(i)) = ts(i)
        Next
        info.Alias = s.Alias
      Else
        info.Sql = TableRef(s.Names, info)
        info.Alias = If(s.Alias, s.Names(s.Names.Count - 1))
      End If
      Sc.Srcs.Add(info)
    Next
    Dim sb As New System.Text.StringBuilder
    For i = 0 To Srcs.Count - 1
      If i > 0 Then sb.Append(" " & Srcs(i).Join & " JOIN ")
      sb.Append(Sc.Srcs(first + i).Sql & " AS " & Q(Sc.Srcs(first + i).Alias))
      If Srcs(i).OnExpr IsNot Nothing Then sb.Append(" ON " & X(Srcs(i).OnExpr, Sc))
    Next
    Return sb.ToString
  End Function

  ''' <summary>A table name (db.schema.table, #temp, INFORMATION_SCHEMA.x) in MariaDB form; Info gets its columns.</summary>
  Private Function TableRef(ByVal Names As List(Of String), ByVal Info As TSrcInfo) As String
    Dim tbl = Names(Names.Count - 1)
    If trig IsNot Nothing AndAlso Names.Count = 1 AndAlso (tbl.Equals("inserted", StringComparison.OrdinalIgnoreCase) OrElse tbl.Equals("deleted", StringComparison.OrdinalIgnoreCase)) Then
      Return PseudoTable(tbl.Equals("inserted", StringComparison.OrdinalIgnoreCase), Info)
    End If
    If tbl.StartsWith("#") Then
      Info.TName = tbl.ToUpperInvariant
      Info.Cols = ColsOf("", Info.TName)
      Return Q(Info.TName)
    End If
    If Names.Count >= 2 AndAlso Names(Names.Count - 2).Equals("INFORMATION_SCHEMA", StringComparison.OrdinalIgnoreCase) Then
      Info.TName = tbl.ToUpperInvariant
      Info.Cols = ColsOf("information_schema", Info.TName)
      Return "(SELECT * FROM information_schema." & Q(Info.TName) & " WHERE TABLE_SCHEMA = DATABASE())"
    End If
    Dim db = DbOf(Names)
    If Not tblCache.ContainsKey(db) Then
      Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
      For Each r In Rows("SELECT TABLE_NAME FROM information_schema.TABLES WHERE TABLE_SCHEMA = " & Lit(db))
        d(CStr(r(0))) = CStr(r(0))
      Next
      tblCache(db) = d
    End If
    If Not tblCache(db).TryGetValue(tbl, Info.TName) Then Throw New TSqlError(208, "Invalid object name '" & String.Join(".", Names) & "'.")
    Info.Cols = ColsOf(db, Info.TName)
    Return Q(db) & "." & Q(Info.TName)
  End Function

  ''' <summary>The database of a name: its third part from the end, else the current one.</summary>
  Private Function DbOf(ByVal Names As List(Of String)) As String
    ' The schema part, such as dbo, is never checked, so any schema name is accepted. SQL Server
    ' raises error 208 for a schema that does not exist.
    Return ResolveDb(If(Names.Count >= 3 AndAlso Names(Names.Count - 3) <> "", Names(Names.Count - 3), con.Database))
  End Function

  Private Function ResolveDb(ByVal Name As String) As String
    If dbCache Is Nothing Then
      dbCache = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
      For Each r In Rows("SELECT SCHEMA_NAME FROM information_schema.SCHEMATA")
        dbCache(CStr(r(0))) = CStr(r(0))
      Next
    End If
    If Not dbCache.ContainsKey(Name) Then Throw New TSqlError(911, "Database '" & Name & "' does not exist. Make sure that the name is entered correctly.")
    Return dbCache(Name)
  End Function

  Private Function ColsOf(ByVal Db As String, ByVal Tbl As String) As Dictionary(Of String, String)
    Dim key = Db & "." & Tbl
    If Not colCache.ContainsKey(key) Then
      Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
      For Each r In Rows("SHOW COLUMNS FROM " & If(Db = "", "", Q(Db) & ".") & Q(Tbl))
        d(CStr(r(0))) = MyTypeSpec(CStr(r(1)))
      Next
      colCache(key) = d
    End If
    Return colCache(key)
  End Function

  ''' <summary>object_id: a #temp table of this session, or a table or trigger of the database.</summary>
  Private Function ObjectExists(ByVal Name As String) As Boolean
    Dim parts = Name.Split("."c)
    Dim n = parts(parts.Length - 1).Trim("["c, "]"c)
    If n.StartsWith("#") Then Return temps.Contains(n)
    Dim db = If(parts.Length >= 3 AndAlso parts(0) <> "", Lit(ResolveDb(parts(0))), "DATABASE()")
    Return Rows("SELECT 1 FROM information_schema.TABLES WHERE TABLE_SCHEMA = " & db & " AND TABLE_NAME = " & Lit(n) &
                " UNION SELECT 1 FROM information_schema.TRIGGERS WHERE TRIGGER_SCHEMA = " & db & " AND TRIGGER_NAME = " & Lit(n)).Count > 0
  End Function

  ''' <summary>INSERT, UPDATE or DELETE in MariaDB form.</summary>
  Private Function DmlSql(ByVal S As TStmt) As String
    Dim target As New TSrcInfo
    Dim sc As New TScope
    Dim sets As New List(Of String)
    Select Case S.Kind
      Case "INSERT"
        Dim tname = TableRef(S.Names, target)
        Dim specs As New List(Of String)
        If S.Cols IsNot Nothing Then
          For Each c In S.Cols
            specs.Add(If(target.Cols.ContainsKey(c), target.Cols(c), ""))
          Next
        End If
        Dim sql = "INSERT INTO " & tname & If(S.Cols Is Nothing, "", " (" & String.Join(", ", S.Cols.Select(AddressOf Q)) & ")")
        If S.Sel IsNot Nothing Then Return sql & " " & SelectSql(S.Sel, Nothing, New List(Of String), New List(Of String), specs)
        Dim rows As New List(Of String)
        For Each r In S.Rows
          Dim vals As New List(Of String)
          For i = 0 To r.Count - 1
            Dim t As String = ""
            Dim v = Ex(r(i), sc, t)
            vals.Add(If(i < specs.Count, Conv(v, t, specs(i), False), v))
          Next
          rows.Add("(" & String.Join(", ", vals) & ")")
        Next
        Return sql & " VALUES " & String.Join(", ", rows)
      Case "DELETE"
        Dim tname = TableRef(S.Names, target)
        target.Alias = target.TName
        sc.Srcs.Add(target)
        Return "DELETE FROM " & tname & If(S.Where Is Nothing, "", " WHERE " & X(S.Where, sc)) & If(S.Top Is Nothing, "", " LIMIT " & X(S.Top, sc))
    End Select
    ' UPDATE: with FROM, the target is the FROM item of that alias or table name, else it joins the FROM.
    Dim name = S.Names(S.Names.Count - 1), refs As String
    If S.From Is Nothing Then
      refs = TableRef(S.Names, target)
      target.Alias = name
      sc.Srcs.Add(target)
      refs &= " AS " & Q(name)
    Else
      refs = FromSql(S.From, sc)
      target = sc.Srcs.FirstOrDefault(Function(i) String.Equals(i.Alias, name, StringComparison.OrdinalIgnoreCase))
      If target Is Nothing Then
        Dim probe As New TSrcInfo
        TableRef(S.Names, probe)
        Dim same = sc.Srcs.Where(Function(i) i.TName = probe.TName AndAlso i.Cols Is probe.Cols).ToList
        If same.Count = 1 Then
          target = same(0)
        Else
          target = New TSrcInfo
          refs &= " CROSS JOIN " & TableRef(S.Names, target) & " AS " & Q(name)
          target.Alias = name
          sc.Srcs.Add(target)
        End If
      End If
    End If
    For i = 0 To S.Cols.Count - 1
      Dim t As String = "", spec As String = Nothing
      Dim v = Ex(S.Exprs(i), sc, t)
      If target.Cols.TryGetValue(S.Cols(i), spec) Then v = Conv(v, t, spec, False)
      sets.Add(Q(target.Alias) & "." & Q(S.Cols(i)) & " = " & v)
    Next
    Return "UPDATE " & refs & " SET " & String.Join(", ", sets) & If(S.Where Is Nothing, "", " WHERE " & X(S.Where, sc)) &
           If(S.Top Is Nothing OrElse S.From IsNot Nothing, "", " LIMIT " & X(S.Top, sc))
  End Function

  ''' <summary>CREATE, ALTER, DROP and TRUNCATE TABLE, DISABLE TRIGGER in MariaDB form.</summary>
  Private Function DdlSql(ByVal S As TStmt) As String
    Dim tbl = S.Names(S.Names.Count - 1)
    Dim temp = tbl.StartsWith("#")
    Dim name As String
    If temp Then
      name = Q(tbl.ToUpperInvariant)
    Else
      name = Q(DbOf(S.Names)) & "." & Q(tbl)
    End If
    If S.Kind = "TRUNCATE" Then Return "TRUNCATE TABLE " & name
    tblCache.Clear() : colCache.Clear()
    Select Case S.Kind
      Case "DROP"
        Return "DROP " & If(temp, "TEMPORARY ", "") & "TABLE " & name
      Case "DISABLE"
        ' Every MariaDB trigger made from it (TriggerSql) goes.
        Return String.Join("; ", {"", "$insert", "$update", "$delete"}.Select(Function(x) "DROP TRIGGER IF EXISTS " & Q(tbl & x)))
    End Select
    Dim defs As New List(Of String)
    For Each d In S.ColDefs
      Dim pk = d.PK OrElse S.PkCols.Contains(d.Name, StringComparer.OrdinalIgnoreCase)
      defs.Add(Q(d.Name) & " " & DdlType(d.Type) & If(d.NotNull OrElse pk, " NOT NULL", " NULL") & If(d.Identity, " AUTO_INCREMENT", "") &
               If(d.DefaultExpr Is Nothing, "", " DEFAULT (" & X(d.DefaultExpr, New TScope) & ")") & If(d.PK, " PRIMARY KEY", ""))
      If d.Identity AndAlso Not pk Then defs.Add("KEY (" & Q(d.Name) & ")")
    Next
    If S.Kind = "ALTER" Then
      Return "ALTER TABLE " & name & " ADD COLUMN " & String.Join(", ADD ", defs)
    End If
    If S.PkCols.Count > 0 Then defs.Add("PRIMARY KEY (" & String.Join(", ", S.PkCols.Select(AddressOf Q)) & ")")
    Return "CREATE " & If(temp, "TEMPORARY ", "") & "TABLE " & name & " (" & String.Join(", ", defs) & ") DEFAULT CHARSET=utf8mb4"
  End Function

  ''' <summary>
  ''' CREATE TRIGGER as MariaDB triggers, one per event and FOR EACH ROW: the first keeps the name,
  ''' the others are name$event. The body's INSERT, UPDATE and DELETE run for each row.
  ''' </summary>
  Private Function TriggerSql(ByVal S As TStmt) As List(Of String)
    Dim r As New List(Of String)
    trig = New TSrcInfo
    Try
      Dim tbl = TableRef(S.OnTable, trig)
      For Each ev In S.Cols
        trigEvent = ev
        Dim name = S.Names(S.Names.Count - 1) & If(r.Count = 0, "", "$" & ev.ToLowerInvariant)
        r.Add("CREATE TRIGGER " & Q(DbOf(S.OnTable)) & "." & Q(name) & " AFTER " & ev & " ON " & tbl & " FOR EACH ROW BEGIN " & TriggerBody(S.Body) & "END")
      Next
    Finally
      trig = Nothing
    End Try
    Return r
  End Function

  Private Function TriggerBody(ByVal Stmts As List(Of TStmt)) As String
    Dim sb As New System.Text.StringBuilder
    For Each b In Stmts
      Select Case b.Kind
        Case "INSERT", "UPDATE", "DELETE"
          sb.Append(DmlSql(b) & "; ")
        Case "BLOCK"
          sb.Append(TriggerBody(b.Body))
        Case "NOOP"
        Case Else
          Throw New TSqlError(50000, "The stand-in runs only INSERT, UPDATE and DELETE in a trigger, not " & b.Kind & ".")
      End Select
    Next
    Return sb.ToString
  End Function

  ''' <summary>
  ''' inserted or deleted in a trigger's body: the row (NEW or OLD) as a derived table of the trigger
  ''' table's columns, empty where the event has none (deleted on INSERT, inserted on DELETE).
  ''' </summary>
  Private Function PseudoTable(ByVal Inserted As Boolean, ByVal Info As TSrcInfo) As String
    Dim empty = trigEvent = If(Inserted, "DELETE", "INSERT")
    Dim row = If(trigEvent = "INSERT" OrElse (Inserted AndAlso trigEvent = "UPDATE"), "NEW", "OLD")
    Info.TName = If(Inserted, "inserted", "deleted")
    Info.Cols = trig.Cols
    Return "(SELECT " & String.Join(", ", trig.Cols.Keys.Select(Function(c) row & "." & Q(c) & " AS " & Q(c))) & If(empty, " FROM DUAL WHERE 0", "") & ")"
  End Function
End Class
