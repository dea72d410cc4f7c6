' The SQL Server stand-in: the TDS tokens sent to the client (login, results, errors) and the RPC parameters read from it.
Imports System.Data.SqlTypes
Imports System.Globalization
Imports System.IO
Imports System.Text

Public Module TdsTokens
  ''' <summary>Cyrillic_General_CI_AS: LCID 0x419 (code page 1251), case and kana/width insensitive.</summary>
  Private ReadOnly Collation As Byte() = {&H19, &H4, &HD0, 0, 0}
  Private ReadOnly Day0 As New DateTime(1900, 1, 1)

  Private Sub BVarChar(ByVal w As BinaryWriter, ByVal Text As String)
    w.Write(CByte(Text.Length))
    w.Write(Encoding.Unicode.GetBytes(Text))
  End Sub

  ''' <summary>DONE (FD), DONEPROC (FE) or DONEINPROC (FF); Status 1 MORE, 2 ERROR, 0x10 COUNT, 0x20 ATTN.</summary>
  Public Sub Done(ByVal w As BinaryWriter, ByVal Token As Byte, ByVal Status As Integer, ByVal CurCmd As Integer, ByVal Count As Long)
    w.Write(Token) : w.Write(CUShort(Status)) : w.Write(CUShort(CurCmd)) : w.Write(Count)
  End Sub

  Public Sub ErrorToken(ByVal w As BinaryWriter, ByVal Number As Integer, ByVal Severity As Byte, ByVal Message As String)
    Dim server = Left(Environment.MachineName, 100)
    Message = Left(Message, 4000)
    w.Write(CByte(&HAA)) : w.Write(CUShort(14 + 2 * (Message.Length + server.Length)))
    w.Write(Number) : w.Write(CByte(1)) : w.Write(Severity)
    w.Write(CUShort(Message.Length)) : w.Write(Encoding.Unicode.GetBytes(Message))
    BVarChar(w, server) : BVarChar(w, "") : w.Write(1)
  End Sub

  ''' <summary>ENVCHANGE of a text value: 1 database, 4 packet size.</summary>
  Public Sub EnvChange(ByVal w As BinaryWriter, ByVal Type As Byte, ByVal NewValue As String, ByVal OldValue As String)
    w.Write(CByte(&HE3)) : w.Write(CUShort(3 + 2 * (NewValue.Length + OldValue.Length)))
    w.Write(Type) : BVarChar(w, NewValue) : BVarChar(w, OldValue)
  End Sub

  Public Sub EnvCollation(ByVal w As BinaryWriter)
    w.Write(New Byte() {&HE3, 8, 0, 7, 5}) : w.Write(Collation) : w.Write(CByte(0))
  End Sub

  ''' <summary>LOGINACK: T-SQL interface, TDS 7.4, server version 13.0.4000.</summary>
  Public Sub LoginAck(ByVal w As BinaryWriter)
    Dim name = "Microsoft SQL Server"
    w.Write(CByte(&HAD)) : w.Write(CUShort(10 + 2 * name.Length))
    w.Write(New Byte() {1, &H74, 0, 0, 4}) : BVarChar(w, name) : w.Write(New Byte() {13, 0, 15, &HA0})
  End Sub

  ''' <summary>
  ''' The answer to a batch (DONE tokens) or to sp_executesql (DONEINPROC tokens, then DONEPROC): each result set or
  ''' row count, then the Failure, if any, as an ERROR token and a DONE with the error flag.
  ''' </summary>
  Public Sub Results(ByVal w As BinaryWriter, ByVal Results As List(Of TSqlResult), ByVal Rpc As Boolean, ByVal Failure As Exception)
    Dim token As Byte = If(Rpc, &HFF, &HFD)
    For i = 0 To Results.Count - 1
      Dim r = Results(i)
      Dim more = If(Rpc OrElse Failure IsNot Nothing OrElse i < Results.Count - 1, 1, 0)
      If r.Columns IsNot Nothing Then
        Table(w, r)
        Done(w, token, more Or &H10, &HC1, r.Rows.Count) ' SELECT
      Else
        Done(w, token, more Or If(r.RowCount >= 0, &H10, 0), &HC3, Math.Max(r.RowCount, 0)) ' INSERT, UPDATE, DELETE
      End If
    Next
    If Failure IsNot Nothing Then
      ErrorToken(w, If(TypeOf Failure Is TSqlError, CType(Failure, TSqlError).Number, 50000), 16, Failure.Message)
      Done(w, If(Rpc, &HFE, &HFD), 2, 0, 0)
    ElseIf Rpc Then
      Done(w, &HFE, 0, &HE0, 0)
    ElseIf Results.Count = 0 Then
      Done(w, &HFD, 0, 0, 0)
    End If
  End Sub

  ''' <summary>COLMETADATA and ROW tokens; every column nullable, strings and bytes as nvarchar(max)/varbinary(max).</summary>
  Private Sub Table(ByVal w As BinaryWriter, ByVal r As TSqlResult)
    Dim n = r.Columns.Count
    Dim kind(n - 1) As String, scale(n - 1) As Byte
    w.Write(CByte(&H81)) : w.Write(CUShort(n))
    For i = 0 To n - 1
      w.Write(0) : w.Write(CUShort(1)) ' user type; flags: nullable
      ' Here the column type is chosen from the .NET type of each result column, unlike SQL
      ' Server, which describes each column by its declared SQL type, length and nullability.
      Select Case If(r.Columns(i).DataType Is Nothing, "", r.Columns(i).DataType.Name)
        Case "Byte" : kind(i) = "i1" : w.Write(New Byte() {&H26, 1})
        Case "Int16", "SByte" : kind(i) = "i2" : w.Write(New Byte() {&H26, 2})
        Case "Int32", "UInt16" : kind(i) = "i4" : w.Write(New Byte() {&H26, 4})
        Case "Int64", "UInt32" : kind(i) = "i8" : w.Write(New Byte() {&H26, 8})
        Case "Boolean" : kind(i) = "bit" : w.Write(New Byte() {&H68, 1})
        Case "DateTime" : kind(i) = "datetime" : w.Write(New Byte() {&H6F, 8})
        Case "Double", "Single" : kind(i) = "float" : w.Write(New Byte() {&H6D, 8})
        Case "Decimal", "UInt64"
          kind(i) = "decimal"
          For Each row In r.Rows
            If TypeOf row(i) Is Decimal Then scale(i) = Math.Max(scale(i), (Decimal.GetBits(row(i))(3) >> 16) And 255)
          Next
          w.Write(New Byte() {&H6A, 17, 38, scale(i)})
        Case "Byte[]" : kind(i) = "binary" : w.Write(New Byte() {&HA5, &HFF, &HFF})
        Case Else : kind(i) = "string" : w.Write(New Byte() {&HE7, &HFF, &HFF}) : w.Write(Collation)
      End Select
      BVarChar(w, Left(If(r.Columns(i).Name, ""), 128))
    Next
    For Each row In r.Rows
      w.Write(CByte(&HD1))
      For i = 0 To n - 1
        Value(w, kind(i), scale(i), row(i))
      Next
    Next
  End Sub

  Private Sub Value(ByVal w As BinaryWriter, ByVal Kind As String, ByVal Scale As Byte, ByVal v As Object)
    If v Is Nothing OrElse TypeOf v Is DBNull Then
      If Kind = "string" OrElse Kind = "binary" Then w.Write(-1L) Else w.Write(CByte(0))
      Return
    End If
    Select Case Kind
      Case "i1" : w.Write(CByte(1)) : w.Write(CByte(v))
      Case "i2" : w.Write(CByte(2)) : w.Write(CShort(v))
      Case "i4" : w.Write(CByte(4)) : w.Write(CInt(v))
      Case "i8" : w.Write(CByte(8)) : w.Write(CLng(v))
      Case "bit" : w.Write(CByte(1)) : w.Write(CByte(If(CBool(v), 1, 0)))
      Case "datetime" ' days since 1900, then 1/300 seconds since midnight
        Dim d = CDate(v)
        w.Write(CByte(8)) : w.Write((d.Date - Day0).Days) : w.Write(CInt(Math.Min(Math.Round((d - d.Date).Ticks * 3 / 100000.0), 25919999)))
      Case "float" : w.Write(CByte(8)) : w.Write(CDbl(v))
      Case "decimal"
        Dim x = SqlDecimal.ConvertToPrecScale(New SqlDecimal(CDec(v)), 38, Scale)
        w.Write(CByte(17)) : w.Write(CByte(If(x.IsPositive, 1, 0)))
        For Each part In x.Data
          w.Write(part)
        Next
      Case "binary" : Plp(w, CType(v, Byte()))
      Case Else : Plp(w, Encoding.Unicode.GetBytes(Convert.ToString(v, CultureInfo.InvariantCulture)))
    End Select
  End Sub

  ''' <summary>A PLP value: its length, one chunk, the terminator.</summary>
  Private Sub Plp(ByVal w As BinaryWriter, ByVal Data As Byte())
    w.Write(CLng(Data.Length))
    If Data.Length > 0 Then w.Write(Data.Length) : w.Write(Data)
    w.Write(0)
  End Sub

  ''' <summary>Reads an RPC request for sp_executesql: returns @stmt and fills Parameters with those after @params.</summary>
  Public Function ReadRpc(ByVal d As Byte(), ByVal Parameters As List(Of TSqlParameter)) As String
    Dim pos = BitConverter.ToInt32(d, 0) ' ALL_HEADERS
    Dim nameLength = BitConverter.ToUInt16(d, pos)
    Dim proc = If(nameLength = &HFFFF, "#" & BitConverter.ToUInt16(d, pos + 2), Encoding.Unicode.GetString(d, pos + 2, 2 * nameLength))
    pos += If(nameLength = &HFFFF, 4, 2 + 2 * nameLength) + 2 ' name or ProcID, option flags
    ' This stub runs only sp_executesql, whether it is named or sent as ProcID 10, while SQL
    ' Server runs any stored procedure that an RPC request names.
    If proc <> "#10" AndAlso String.Compare(proc, "sp_executesql", True) <> 0 Then
      Throw New NotSupportedException("The SQL Server stand-in only runs sp_executesql, not " & proc & ".")
    End If
    Dim all As New List(Of TSqlParameter)
    While pos < d.Length
      all.Add(ReadParameter(d, pos))
    End While
    ' The @params declaration is dropped unread here, whereas SQL Server's sp_executesql checks
    ' the passed parameters against it.
    Parameters.AddRange(all.Skip(2))
    Return CStr(all(0).Value)
  End Function

  ''' <summary>One parameter: name, status, TYPE_INFO, value.</summary>
  Private Function ReadParameter(ByVal d As Byte(), ByRef pos As Integer) As TSqlParameter
    Dim p As New TSqlParameter With {.Name = Encoding.Unicode.GetString(d, pos + 1, 2 * d(pos))}
    pos += 2 + 2 * d(pos) ' name, status flags
    Dim type = d(pos)
    Dim size = 0, precision = 0, scale = 0, lcid = 0
    pos += 1
    Select Case type
      Case &H26, &H68, &H6D, &H6E, &H6F : size = d(pos) : pos += 1
      Case &H6A, &H6C : precision = d(pos + 1) : scale = d(pos + 2) : pos += 3
      Case &H2A : scale = d(pos) : pos += 1
      Case &H28
      Case &HE7, &HEF, &HA7, &HAF : size = BitConverter.ToUInt16(d, pos) : lcid = BitConverter.ToInt32(d, pos + 2) And &HFFFFF : pos += 7
      Case &HA5, &HAD : size = BitConverter.ToUInt16(d, pos) : pos += 2
      Case Else : Throw New NotSupportedException("The SQL Server stand-in cannot read TDS type 0x" & Hex(type) & " of parameter " & p.Name & ".")
    End Select
    Select Case type
      Case &H26 : p.TypeName = If(size = 1, "tinyint", If(size = 2, "smallint", If(size = 4, "int", "bigint")))
      Case &H68 : p.TypeName = "bit"
      Case &H6D : p.TypeName = If(size = 4, "real", "float")
      Case &H6E : p.TypeName = If(size = 4, "smallmoney", "money")
      Case &H6F : p.TypeName = If(size = 4, "smalldatetime", "datetime")
      Case &H6A : p.TypeName = "decimal"
      Case &H6C : p.TypeName = "numeric"
      Case &H2A : p.TypeName = "datetime2"
      Case &H28 : p.TypeName = "date"
      Case &HE7 : p.TypeName = "nvarchar"
      Case &HEF : p.TypeName = "nchar"
      Case &HA7 : p.TypeName = "varchar"
      Case &HAF : p.TypeName = "char"
      Case &HA5 : p.TypeName = "varbinary"
      Case &HAD : p.TypeName = "binary"
    End Select

    Dim data As Byte() = Nothing ' the value's bytes; Nothing for NULL
    If size = &HFFFF Then ' PLP: total length (-1 for NULL), chunks, terminator
      If BitConverter.ToInt64(d, pos) <> -1 Then
        Dim ms As New MemoryStream
        pos += 8
        Do
          Dim chunk = BitConverter.ToInt32(d, pos)
          pos += 4
          If chunk = 0 Then Exit Do
          ms.Write(d, pos, chunk)
          pos += chunk
        Loop
        data = ms.ToArray()
      Else
        pos += 8
      End If
    Else
      Dim length As Integer
      If type >= &HA5 Then ' character and binary types: USHORT length, FFFF for NULL
        length = BitConverter.ToUInt16(d, pos) : pos += 2
        If length = &HFFFF Then length = -1
      Else ' the others: BYTE length, 0 for NULL
        length = d(pos) : pos += 1
        If length = 0 Then length = -1
      End If
      If length >= 0 Then
        data = New Byte(length - 1) {}
        Buffer.BlockCopy(d, pos, data, 0, length)
        pos += length
      End If
    End If
    If data Is Nothing Then
      p.Value = DBNull.Value
      Return p
    End If

    Select Case type
      Case &H26
        Select Case data.Length
          Case 1 : p.Value = data(0)
          Case 2 : p.Value = BitConverter.ToInt16(data, 0)
          Case 4 : p.Value = BitConverter.ToInt32(data, 0)
          Case Else : p.Value = BitConverter.ToInt64(data, 0)
        End Select
      Case &H68 : p.Value = data(0) <> 0
      Case &H6D : p.Value = If(data.Length = 4, CObj(BitConverter.ToSingle(data, 0)), BitConverter.ToDouble(data, 0))
      Case &H6E : p.Value = If(data.Length = 4, BitConverter.ToInt32(data, 0), (CLng(BitConverter.ToInt32(data, 0)) << 32) Or BitConverter.ToUInt32(data, 4)) / 10000D
      Case &H6F ' days since 1900, then minutes (smalldatetime) or 1/300 seconds
        If data.Length = 4 Then
          p.Value = Day0.AddDays(BitConverter.ToUInt16(data, 0)).AddMinutes(BitConverter.ToUInt16(data, 2))
        Else
          p.Value = Day0.AddDays(BitConverter.ToInt32(data, 0)).AddMilliseconds(Math.Floor(BitConverter.ToUInt32(data, 4) / 0.3 + 0.5))
        End If
      Case &H28, &H2A ' time in 10^-scale seconds (datetime2 only), then 3 bytes of days since 0001-01-01
        Dim n = data.Length - 3
        Dim time As Long = 0
        For k = n - 1 To 0 Step -1
          time = time * 256 + data(k)
        Next
        p.Value = DateTime.MinValue.AddDays(data(n) + 256 * data(n + 1) + 65536 * data(n + 2)).AddTicks(time * CLng(10 ^ (7 - scale)))
      Case &H6A, &H6C ' sign, then the integer little-endian, scaled
        Dim parts(3) As Integer
        For k = 1 To data.Length - 1
          parts((k - 1) \ 4) = parts((k - 1) \ 4) Or (CInt(data(k)) << (8 * ((k - 1) Mod 4)))
        Next
        p.Value = New SqlDecimal(CByte(precision), CByte(scale), data(0) = 1, parts).Value
      Case &HE7, &HEF : p.Value = Encoding.Unicode.GetString(data)
      Case &HA7, &HAF : p.Value = Encoding.GetEncoding(CultureInfo.GetCultureInfo(lcid).TextInfo.ANSICodePage).GetString(data)
      Case Else : p.Value = data
    End Select
    Return p
  End Function
End Module
