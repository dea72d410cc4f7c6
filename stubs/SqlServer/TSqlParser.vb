' The SQL Server stand-in: reads a T-SQL batch into a tree of statements and expressions.

''' <summary>A token: Kind is i (name or keyword), q ([name]), s ('text'), n (number), v (@name), o (symbol), e (end).</summary>
Public Class TTok
  Public Kind As Char
  Public Text As String
  Public Up As String
End Class

''' <summary>An expression: num, str, null, var, col, star, fn, cast, bin, not, neg, isnull, in, between, exists, sub, case, collate.</summary>
Public Class TNode
  Public Kind As String
  Public Text As String
  Public Names As New List(Of String)
  Public Kids As New List(Of TNode)
  Public A As TNode
  Public Sel As TSel
  ''' <summary>NOT for in, like, between, is null; DISTINCT for fn; an ELSE (the last kid) for case.</summary>
  Public Neg As Boolean
End Class

Public Class TSel
  Public Top As TNode
  Public Distinct As Boolean
  Public Items As New List(Of TItem)
  Public From As List(Of TSrc)
  Public Where As TNode
  Public Group As New List(Of TNode)
  Public Having As TNode
  Public Order As New List(Of TNode)
  Public Desc As New List(Of Boolean)
End Class

Public Class TItem
  Public Expr As TNode
  Public [Alias] As String = ""
  Public Var As String
End Class

''' <summary>A FROM item: a table (Names) or a derived table (Sel), with its join to the items before it.</summary>
Public Class TSrc
  Public Names As List(Of String)
  Public Sel As TSel
  Public [Alias] As String
  Public Join As String = ""
  Public OnExpr As TNode
End Class

Public Class TColDef
  Public Name As String
  Public Type As String
  Public Identity As Boolean
  Public NotNull As Boolean
  Public PK As Boolean
  Public DefaultExpr As TNode
End Class

''' <summary>A statement: SELECT, INSERT, UPDATE, DELETE, DECLARE, SETVAR, NOOP, IF, WHILE, BLOCK, CREATE, ALTER, DROP, TRUNCATE, TRIGGER, DISABLE, USE.</summary>
Public Class TStmt
  Public Kind As String
  Public Sel As TSel
  Public Names As List(Of String)
  Public Cols As List(Of String)
  Public Rows As New List(Of List(Of TNode))
  Public Exprs As New List(Of TNode)
  Public From As List(Of TSrc)
  Public Where As TNode
  Public Top As TNode
  Public Cond As TNode
  Public Body As New List(Of TStmt)
  Public ElseStmt As TStmt
  Public Vars As New List(Of String)
  Public Types As New List(Of String)
  Public ColDefs As New List(Of TColDef)
  Public PkCols As New List(Of String)
  ''' <summary>The table of CREATE TRIGGER (whose events are Cols and statements Body).</summary>
  Public OnTable As List(Of String)
End Class

Public Class TSqlParser
  Private toks As New List(Of TTok)
  Private pos As Integer

  Private Shared ReadOnly StmtWords As String() = {"SELECT", "INSERT", "UPDATE", "DELETE", "DECLARE", "SET", "IF", "ELSE", "WHILE", "BEGIN", "END", "CREATE", "ALTER", "DROP", "TRUNCATE", "EXEC", "EXECUTE", "USE", "DISABLE", "ENABLE", "PRINT", "RETURN", "GO", "WITH"}
  Private Shared ReadOnly Reserved As String() = {"FROM", "WHERE", "GROUP", "ORDER", "HAVING", "UNION", "INTO", "ON", "JOIN", "INNER", "LEFT", "RIGHT", "FULL", "OUTER", "CROSS", "AND", "OR", "NOT", "AS", "IS", "NULL", "IN", "LIKE", "BETWEEN", "CASE", "WHEN", "THEN", "EXISTS", "ASC", "DESC", "BY", "COLLATE", "TOP", "DISTINCT", "VALUES", "ESCAPE"}

  ''' <summary>Reads a whole batch into its statements; a syntax error throws TSqlError 102.</summary>
  Public Shared Function Parse(ByVal Batch As String) As List(Of TStmt)
    Dim p As New TSqlParser
    p.Tokenize(Batch)
    Dim r As New List(Of TStmt)
    While p.Peek.Kind <> "e"c
      r.Add(p.ParseStmt())
    End While
    Return r
  End Function

  Private Sub Add(ByVal Kind As Char, ByVal Text As String)
    toks.Add(New TTok With {.Kind = Kind, .Text = Text, .Up = Text.ToUpperInvariant})
  End Sub

  Private Sub Tokenize(ByVal s As String)
    Dim i As Integer = 0, n As Integer = s.Length
    While i < n
      Dim c As Char = s(i)
      Dim nx As Char = If(i + 1 < n, s(i + 1), ChrW(0))
      If Char.IsWhiteSpace(c) Then
        i += 1
      ElseIf c = "-"c AndAlso nx = "-"c Then
        While i < n AndAlso s(i) <> vbLf : i += 1 : End While
      ElseIf c = "/"c AndAlso nx = "*"c Then
        Dim j = s.IndexOf("*/", i + 2)
        i = If(j < 0, n, j + 2)
      ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso nx = "'"c) Then
        ' The N prefix is dropped, so N'abc' and 'abc' give the same s token, whereas SQL Server
        ' types the first as nvarchar and the second as varchar.
        If c <> "'"c Then i += 1
        Dim sb As New System.Text.StringBuilder
        i += 1
        Do
          If i >= n Then Throw New TSqlError(105, "Unclosed quotation mark after the character string '" & sb.ToString & "'.")
          If s(i) = "'"c Then
            If i + 1 < n AndAlso s(i + 1) = "'"c Then
              sb.Append("'"c) : i += 2
            Else
              i += 1 : Exit Do
            End If
          Else
            sb.Append(s(i)) : i += 1
          End If
        Loop
        Add("s"c, sb.ToString)
      ElseIf c = "["c OrElse c = """"c Then
        ' The first closing ] or " ends the name, so a doubled ]] or "" is not read as one literal
        ' character the way SQL Server reads it.
        Dim j = s.IndexOf(If(c = "["c, "]"c, """"c), i + 1)
        If j < 0 Then Throw New TSqlError(105, "Unclosed quotation mark.")
        Add("q"c, s.Substring(i + 1, j - i - 1))
        i = j + 1
      ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso Char.IsDigit(nx)) Then
        Dim st = i
        ' Only digits and dots are taken, so 1.5E3 becomes the number 1.5 followed by the name E3,
        ' and 0x1F becomes 0 then x1F; SQL Server reads each as one float or binary literal.
        While i < n AndAlso (Char.IsDigit(s(i)) OrElse s(i) = "."c) : i += 1 : End While
        Add("n"c, s.Substring(st, i - st))
      ElseIf c = "@"c OrElse c = "#"c OrElse c = "_"c OrElse Char.IsLetter(c) Then
        Dim st = i
        i += 1
        While i < n AndAlso (Char.IsLetterOrDigit(s(i)) OrElse "_@#$".IndexOf(s(i)) >= 0) : i += 1 : End While
        Add(If(c = "@"c, "v"c, "i"c), s.Substring(st, i - st))
      Else
        Dim two = If(i + 1 < n, s.Substring(i, 2), "")
        If Array.IndexOf(New String() {"<>", "<=", ">=", "!=", "!<", "!>"}, two) >= 0 Then
          Add("o"c, two) : i += 2
        Else
          Add("o"c, c.ToString) : i += 1
        End If
      End If
    End While
    Add("e"c, "")
  End Sub

  Private Function Peek(Optional ByVal Ahead As Integer = 0) As TTok
    Return toks(Math.Min(pos + Ahead, toks.Count - 1))
  End Function

  ''' <summary>True when the next token is this keyword (kind i) or symbol (kind o).</summary>
  Private Function IsAt(ByVal Word As String, Optional ByVal Ahead As Integer = 0) As Boolean
    Dim t = Peek(Ahead)
    Return (t.Kind = "i"c OrElse t.Kind = "o"c) AndAlso t.Up = Word
  End Function

  Private Function Accept(ByVal Word As String) As Boolean
    If Not IsAt(Word) Then Return False
    pos += 1
    Return True
  End Function

  Private Sub Expect(ByVal Word As String)
    If Not Accept(Word) Then Throw Syntax()
  End Sub

  Private Function Syntax() As TSqlError
    Dim t = Peek()
    Return New TSqlError(102, "Incorrect syntax near '" & If(t.Kind = "e"c, "end of batch", t.Text) & "'.")
  End Function

  Private Function IsName(Optional ByVal Ahead As Integer = 0) As Boolean
    Dim t = Peek(Ahead)
    Return t.Kind = "q"c OrElse (t.Kind = "i"c AndAlso Array.IndexOf(Reserved, t.Up) < 0 AndAlso Array.IndexOf(StmtWords, t.Up) < 0)
  End Function

  Private Function Ident() As String
    If Not IsName() Then Throw Syntax()
    pos += 1
    Return toks(pos - 1).Text
  End Function

  ''' <summary>A name of one or more parts: db.schema.table, with empty parts kept (tempdb..#t).</summary>
  Private Function ParseName() As List(Of String)
    Dim r As New List(Of String) From {Ident()}
    While IsAt(".")
      pos += 1
      If IsAt(".") Then
        r.Add("")
      Else
        r.Add(Ident())
      End If
    End While
    Return r
  End Function

  ''' <summary>A type such as int, nvarchar(50), nvarchar(MAX), decimal(18,2), as a spec of TSqlSession.TypeSpec.</summary>
  Private Function ParseType() As String
    Dim name = Ident()
    Dim a1 As String = "", a2 As String = ""
    If Accept("(") Then
      a1 = Peek.Text : pos += 1
      If Accept(",") Then a2 = Peek.Text : pos += 1
      Expect(")")
    End If
    Return TSqlSession.TypeSpec(name, a1, a2)
  End Function

  Private Function ParseStmt() As TStmt
    Dim s As New TStmt With {.Kind = "NOOP"}
    If Accept(";") Then Return s
    Dim t = Peek()
    If t.Kind <> "i"c Then Throw Syntax()
    Select Case t.Up
      Case "SELECT"
        s.Kind = "SELECT" : s.Sel = ParseSelect()
      Case "INSERT"
        pos += 1 : s.Kind = "INSERT"
        Accept("INTO")
        s.Names = ParseName()
        If IsAt("(") AndAlso Not IsAt("SELECT", 1) Then
          pos += 1
          s.Cols = New List(Of String)
          Do
            Dim n = ParseName()
            s.Cols.Add(n(n.Count - 1))
          Loop While Accept(",")
          Expect(")")
        End If
        If Accept("VALUES") Then
          Do
            Expect("(")
            Dim row As New List(Of TNode)
            Do
              row.Add(ParseExpr())
            Loop While Accept(",")
            Expect(")")
            s.Rows.Add(row)
          Loop While Accept(",")
        ElseIf IsAt("SELECT") Then
          s.Sel = ParseSelect()
        ElseIf IsAt("(") Then
          pos += 1 : s.Sel = ParseSelect() : Expect(")")
        Else
          Throw Syntax()
        End If
      Case "UPDATE"
        pos += 1 : s.Kind = "UPDATE"
        s.Top = ParseTop()
        s.Names = ParseName()
        Expect("SET")
        s.Cols = New List(Of String)
        Do
          Dim n = ParseName()
          s.Cols.Add(n(n.Count - 1))
          Expect("=")
          s.Exprs.Add(ParseExpr())
        Loop While Accept(",")
        If Accept("FROM") Then s.From = ParseFrom()
        If Accept("WHERE") Then s.Where = ParseExpr()
      Case "DELETE"
        pos += 1 : s.Kind = "DELETE"
        s.Top = ParseTop()
        Accept("FROM")
        s.Names = ParseName()
        If Accept("WHERE") Then s.Where = ParseExpr()
      Case "DECLARE"
        pos += 1 : s.Kind = "DECLARE"
        Do
          If Peek.Kind <> "v"c Then Throw Syntax()
          s.Vars.Add(Peek.Text) : pos += 1
          Accept("AS")
          s.Types.Add(ParseType())
          s.Exprs.Add(If(Accept("="), ParseExpr(), Nothing))
        Loop While Accept(",")
      Case "SET"
        pos += 1
        If Peek.Kind = "v"c Then
          s.Kind = "SETVAR" : s.Vars.Add(Peek.Text) : pos += 1
          Expect("=")
          s.Exprs.Add(ParseExpr())
        Else
          ' SET options (IDENTITY_INSERT, NOCOUNT, ...) change nothing here.
          While Peek.Kind <> "e"c AndAlso Not IsAt(";") AndAlso Not (Peek.Kind = "i"c AndAlso Array.IndexOf(StmtWords, Peek.Up) >= 0)
            pos += 1
          End While
        End If
      Case "IF", "WHILE"
        pos += 1 : s.Kind = t.Up
        s.Cond = ParseExpr()
        s.Body.Add(ParseStmt())
        If s.Kind = "IF" Then
          While Accept(";") : End While
          If Accept("ELSE") Then s.ElseStmt = ParseStmt()
        End If
        Return s
      Case "BEGIN"
        pos += 1
        ' BEGIN TRAN or TRANSACTION yields a NOOP statement and starts no transaction, unlike SQL
        ' Server, and COMMIT and ROLLBACK are not handled here, so they fail as syntax errors.
        If Accept("TRAN") OrElse Accept("TRANSACTION") Then Return s
        s.Kind = "BLOCK"
        While Not IsAt("END")
          If Peek.Kind = "e"c Then Throw Syntax()
          s.Body.Add(ParseStmt())
        End While
        pos += 1
      Case "CREATE", "ALTER"
        pos += 1 : s.Kind = t.Up
        If s.Kind = "CREATE" AndAlso Accept("TRIGGER") Then
          ' CREATE TRIGGER name ON table {AFTER | FOR} event[, ...] AS statements to the end of the batch.
          s.Kind = "TRIGGER"
          s.Names = ParseName()
          Expect("ON")
          s.OnTable = ParseName()
          ' Only FOR and AFTER triggers are read; SQL Server also accepts INSTEAD OF, which gives
          ' a syntax error here.
          If Not Accept("FOR") Then Expect("AFTER")
          s.Cols = New List(Of String)
          Do
            If Not (IsAt("INSERT") OrElse IsAt("UPDATE") OrElse IsAt("DELETE")) Then Throw Syntax()
            s.Cols.Add(Peek.Up) : pos += 1
          Loop While Accept(",")
          Expect("AS")
          While Peek.Kind <> "e"c
            s.Body.Add(ParseStmt())
          End While
          Return s
        End If
        ' Only tables can be created or altered, and ALTER only takes ADD; SQL Server's CREATE
        ' VIEW, PROCEDURE or INDEX, and its ALTER COLUMN or DROP COLUMN, give a syntax error here.
        Expect("TABLE")
        s.Names = ParseName()
        If s.Kind = "CREATE" Then Expect("(") Else Expect("ADD")
        Do
          If IsAt("CONSTRAINT") OrElse IsAt("PRIMARY") Then
            If Accept("CONSTRAINT") Then Ident()
            Expect("PRIMARY") : Expect("KEY")
            If Not Accept("CLUSTERED") Then Accept("NONCLUSTERED")
            Expect("(")
            Do
              s.PkCols.Add(Ident())
              If Not Accept("ASC") Then Accept("DESC")
            Loop While Accept(",")
            Expect(")")
          Else
            s.ColDefs.Add(ParseColDef())
          End If
        Loop While Accept(",")
        If s.Kind = "CREATE" Then Expect(")")
      Case "DROP", "TRUNCATE"
        pos += 1 : s.Kind = t.Up
        Expect("TABLE")
        s.Names = ParseName()
      Case "DISABLE"
        pos += 1 : s.Kind = "DISABLE"
        Expect("TRIGGER")
        s.Names = ParseName()
        Expect("ON")
        ParseName()
      Case "USE"
        pos += 1 : s.Kind = "USE"
        s.Names = ParseName()
      ' EXEC, PRINT, RETURN, WITH and ENABLE, which SQL Server runs as statements, reach this
      ' branch and throw error 102. So does a UNION after a SELECT, because ParseSelect stops
      ' before it.
      Case Else
        Throw Syntax()
    End Select
    Accept(";")
    Return s
  End Function

  Private Function ParseColDef() As TColDef
    Dim d As New TColDef With {.Name = Ident(), .Type = ParseType()}
    Do
      If Accept("IDENTITY") Then
        d.Identity = True
        If Accept("(") Then
          ' The seed and increment inside IDENTITY(...) are skipped unread, so they are not kept
          ' in the column definition, while SQL Server numbers rows from them.
          While Not Accept(")") : pos += 1 : End While
        End If
      ElseIf Accept("NOT") Then
        Expect("NULL") : d.NotNull = True
      ElseIf Accept("NULL") Then
      ElseIf Accept("DEFAULT") Then
        ' DEFAULT takes a single primary, so DEFAULT -1 or DEFAULT 1 + 1 is a syntax error here,
        ' while SQL Server accepts any constant expression.
        d.DefaultExpr = ParsePrimary()
      ElseIf Accept("PRIMARY") Then
        Expect("KEY") : d.PK = True
        If Not Accept("CLUSTERED") Then Accept("NONCLUSTERED")
      ElseIf Accept("CONSTRAINT") OrElse Accept("COLLATE") Then
        Ident()
      Else
        Exit Do
      End If
    Loop
    Return d
  End Function

  Private Function ParseTop() As TNode
    If Not Accept("TOP") Then Return Nothing
    If Accept("(") Then
      Dim e = ParseExpr()
      Expect(")")
      Return e
    End If
    Return ParsePrimary()
  End Function

  Private Function ParseSelect() As TSel
    Expect("SELECT")
    Dim q As New TSel
    q.Distinct = Accept("DISTINCT")
    q.Top = ParseTop()
    Do
      Dim it As New TItem
      If Peek.Kind = "v"c AndAlso IsAt("=", 1) Then
        it.Var = Peek.Text : pos += 2
        it.Expr = ParseExpr()
      Else
        it.Expr = ParseExpr()
        If Accept("AS") Then
          it.Alias = If(Peek.Kind = "s"c, Peek.Text, Nothing)
          If it.Alias Is Nothing Then it.Alias = Ident() Else pos += 1
        ElseIf IsName() OrElse Peek.Kind = "s"c Then
          it.Alias = Peek.Text : pos += 1
        End If
      End If
      q.Items.Add(it)
    Loop While Accept(",")
    If Accept("FROM") Then q.From = ParseFrom()
    If Accept("WHERE") Then q.Where = ParseExpr()
    If Accept("GROUP") Then
      Expect("BY")
      Do
        q.Group.Add(ParseExpr())
      Loop While Accept(",")
    End If
    If Accept("HAVING") Then q.Having = ParseExpr()
    If Accept("ORDER") Then
      Expect("BY")
      Do
        q.Order.Add(ParseExpr())
        q.Desc.Add(Accept("DESC"))
        Accept("ASC")
      Loop While Accept(",")
    End If
    Return q
  End Function

  Private Function ParseFrom() As List(Of TSrc)
    Dim r As New List(Of TSrc) From {ParseSrc("")}
    Do
      Dim j As String = Nothing
      If Accept(",") Then
        j = "CROSS"
      ElseIf Accept("JOIN") Then
        j = "INNER"
      ElseIf IsAt("INNER") OrElse IsAt("LEFT") OrElse IsAt("RIGHT") OrElse IsAt("FULL") OrElse IsAt("CROSS") Then
        j = Peek.Up : pos += 1
        Accept("OUTER")
        Expect("JOIN")
      End If
      If j Is Nothing Then Exit Do
      Dim s = ParseSrc(j)
      If j <> "CROSS" Then
        Expect("ON")
        s.OnExpr = ParseExpr()
      End If
      r.Add(s)
    Loop
    Return r
  End Function

  Private Function ParseSrc(ByVal Join As String) As TSrc
    Dim s As New TSrc With {.Join = Join}
    If Accept("(") Then
      s.Sel = ParseSelect()
      Expect(")")
    Else
      s.Names = ParseName()
    End If
    If Accept("AS") OrElse IsName() Then s.Alias = Ident()
    If Accept("WITH") Then
      Expect("(")
      While Not Accept(")") : pos += 1 : End While
    End If
    Return s
  End Function

  Private Function Node(ByVal Kind As String, ByVal Text As String, ParamArray Kids As TNode()) As TNode
    Dim n As New TNode With {.Kind = Kind, .Text = Text}
    n.Kids.AddRange(Kids)
    Return n
  End Function

  Private Function ParseExpr() As TNode
    Dim l = ParseAnd()
    While Accept("OR")
      l = Node("bin", "OR", l, ParseAnd())
    End While
    Return l
  End Function

  Private Function ParseAnd() As TNode
    Dim l = ParseNot()
    While Accept("AND")
      l = Node("bin", "AND", l, ParseNot())
    End While
    Return l
  End Function

  Private Function ParseNot() As TNode
    If Accept("NOT") Then Return Node("not", "", ParseNot())
    Return ParsePred()
  End Function

  Private Function ParsePred() As TNode
    Dim l = ParseAdd()
    Dim t = Peek()
    If t.Kind = "o"c AndAlso Array.IndexOf(New String() {"=", "<>", "!=", "<", ">", "<=", ">=", "!<", "!>"}, t.Text) >= 0 Then
      pos += 1
      Dim op = t.Text
      If op = "!=" Then op = "<>"
      If op = "!<" Then op = ">="
      If op = "!>" Then op = "<="
      Return Node("bin", op, l, ParseAdd())
    End If
    If Accept("IS") Then
      Dim n = Node("isnull", "", l)
      n.Neg = Accept("NOT")
      Expect("NULL")
      Return n
    End If
    Dim neg = False
    If IsAt("NOT") AndAlso (IsAt("IN", 1) OrElse IsAt("LIKE", 1) OrElse IsAt("BETWEEN", 1)) Then
      pos += 1 : neg = True
    End If
    Dim r As TNode = Nothing
    If Accept("IN") Then
      r = Node("in", "", l)
      Expect("(")
      If IsAt("SELECT") Then
        r.Sel = ParseSelect()
      Else
        Do
          r.Kids.Add(ParseExpr())
        Loop While Accept(",")
      End If
      Expect(")")
    ElseIf Accept("LIKE") Then
      r = Node("bin", "LIKE", l, ParseAdd())
    ElseIf Accept("BETWEEN") Then
      r = Node("between", "", l, ParseAdd())
      Expect("AND")
      r.Kids.Add(ParseAdd())
    End If
    If r Is Nothing Then Return l
    r.Neg = neg
    Return r
  End Function

  Private Function ParseAdd() As TNode
    Dim l = ParseMul()
    While IsAt("+") OrElse IsAt("-")
      pos += 1
      l = Node("bin", toks(pos - 1).Text, l, ParseMul())
    End While
    Return l
  End Function

  Private Function ParseMul() As TNode
    Dim l = ParseUnary()
    While IsAt("*") OrElse IsAt("/") OrElse IsAt("%")
      pos += 1
      l = Node("bin", toks(pos - 1).Text, l, ParseUnary())
    End While
    Return l
  End Function

  Private Function ParseUnary() As TNode
    If Accept("+") Then Return ParseUnary()
    If Accept("-") Then Return Node("neg", "", ParseUnary())
    Dim p = ParsePrimary()
    While Accept("COLLATE")
      p = Node("collate", Ident(), p)
    End While
    Return p
  End Function

  Private Function ParsePrimary() As TNode
    Dim t = Peek()
    Select Case t.Kind
      Case "n"c
        pos += 1 : Return Node("num", t.Text)
      Case "s"c
        pos += 1 : Return Node("str", t.Text)
      Case "v"c
        pos += 1 : Return Node("var", t.Text)
      Case "o"c
        If t.Text = "*" Then pos += 1 : Return Node("star", "")
        If t.Text = "(" Then
          pos += 1
          Dim e As TNode
          If IsAt("SELECT") Then
            e = Node("sub", "")
            e.Sel = ParseSelect()
          Else
            e = ParseExpr()
          End If
          Expect(")")
          Return e
        End If
    End Select
    If t.Kind = "i"c Then
      Select Case t.Up
        Case "NULL"
          pos += 1 : Return Node("null", "")
        Case "CASE"
          pos += 1
          Dim c = Node("case", "")
          If Not IsAt("WHEN") Then c.A = ParseExpr()
          While Accept("WHEN")
            c.Kids.Add(ParseExpr())
            Expect("THEN")
            c.Kids.Add(ParseExpr())
          End While
          If Accept("ELSE") Then c.Kids.Add(ParseExpr()) : c.Neg = True
          Expect("END")
          Return c
        Case "CAST"
          pos += 1 : Expect("(")
          Dim e = ParseExpr()
          Expect("AS")
          Dim c = Node("cast", ParseType(), e)
          Expect(")")
          Return c
        Case "CONVERT"
          pos += 1 : Expect("(")
          Dim ty = ParseType()
          Expect(",")
          Dim c = Node("cast", ty, ParseExpr())
          If Accept(",") Then c.A = ParseExpr()
          Expect(")")
          Return c
        Case "EXISTS"
          pos += 1 : Expect("(")
          Dim e = Node("exists", "")
          e.Sel = ParseSelect()
          Expect(")")
          Return e
      End Select
      If IsAt("(", 1) AndAlso (Array.IndexOf(Reserved, t.Up) < 0 OrElse t.Up = "LEFT" OrElse t.Up = "RIGHT") Then
        pos += 2
        Dim f = Node("fn", t.Up)
        If Not Accept(")") Then
          If Accept("DISTINCT") Then f.Neg = True
          Do
            f.Kids.Add(ParseExpr())
          Loop While Accept(",")
          Expect(")")
        End If
        Return f
      End If
    End If
    If t.Kind = "i"c OrElse t.Kind = "q"c Then
      If Not IsName() Then Throw Syntax()
      Dim c = Node("col", "")
      c.Names.Add(Ident())
      While Accept(".")
        If Accept("*") Then c.Kind = "star" : Return c
        c.Names.Add(If(IsAt("."), "", Ident()))
      End While
      Return c
    End If
    Throw Syntax()
  End Function
End Class
