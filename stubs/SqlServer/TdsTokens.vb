' Stand-in for SQL Server: writes the TDS reply tokens (login ack, environment changes, result sets,
' row counts, errors) and reads the typed parameter values of an RPC request.
Imports System.IO
Imports System.Text

''' <summary>The TDS types a result column is sent as.</summary>
Friend Enum ColumnKind
    Int
    BigInt
    Float
    Bit
    DateTime
    NVarChar
    NVarCharMax
    VarBinary
    VarBinaryMax
End Enum

Friend Class TdsWriter
    ' Latin1_General_CI_AS: LCID 0x0409, case-insensitive, accent-sensitive, sort id 52.
    Friend Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly BaseDate As New Date(1900, 1, 1)

    Private ReadOnly buffer As New MemoryStream()
    Private ReadOnly w As New BinaryWriter(buffer, Encoding.Unicode)

    Public Function ToArray() As Byte()
        w.Flush()
        Return buffer.ToArray()
    End Function

    Public Sub Bytes(b As Byte())
        w.Write(b)
    End Sub

    Private Sub BVarChar(s As String)
        If s.Length > 255 Then s = s.Substring(0, 255)
        w.Write(CByte(s.Length))
        w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Private Sub BVarByte(b As Byte())
        w.Write(CByte(b.Length))
        w.Write(b)
    End Sub

    ''' <summary>A token with a two-byte length: the body is written by the caller's action.</summary>
    Private Sub Token(type As Byte, body As Action(Of TdsWriter))
        Dim inner As New TdsWriter()
        body(inner)
        Dim data = inner.ToArray()
        w.Write(type)
        w.Write(CUShort(data.Length))
        w.Write(data)
    End Sub

    Public Sub EnvChange(kind As Byte, newValue As String, oldValue As String)
        Token(&HE3, Sub(t)
                        t.w.Write(kind)
                        t.BVarChar(newValue)
                        t.BVarChar(oldValue)
                    End Sub)
    End Sub

    Public Sub EnvChange(kind As Byte, newValue As Byte(), oldValue As Byte())
        Token(&HE3, Sub(t)
                        t.w.Write(kind)
                        t.BVarByte(newValue)
                        t.BVarByte(oldValue)
                    End Sub)
    End Sub

    ''' <summary>Login accepted, as TDS 7.4 from a server of version 15.0.2000.</summary>
    Public Sub LoginAck()
        ' Every login is acknowledged as TDS 7.4 from a server of version 15.0.2000, whatever the
        ' client offered; SQL Server reports its own version and the TDS version it agreed on.
        Token(&HAD, Sub(t)
                        t.w.Write(CByte(1))
                        t.w.Write(New Byte() {&H74, 0, 0, &H4})
                        t.BVarChar("Microsoft SQL Server")
                        t.w.Write(New Byte() {15, 0, &H7, &HD0})
                    End Sub)
    End Sub

    Public Sub [Error](message As String, Optional number As Integer = 50000)
        Token(&HAA, Sub(t)
                        t.w.Write(number)
                        t.w.Write(CByte(1))
                        t.w.Write(CByte(16))
                        t.w.Write(CUShort(message.Length))
                        t.w.Write(Encoding.Unicode.GetBytes(message))
                        t.BVarChar("127.0.0.1")
                        t.BVarChar("")
                        t.w.Write(1)
                    End Sub)
    End Sub

    Public Const DoneMore As Integer = &H1, DoneError As Integer = &H2, DoneCount As Integer = &H10, DoneAttention As Integer = &H20

    ''' <summary>DONE (&amp;HFD), DONEPROC (&amp;HFE) or DONEINPROC (&amp;HFF).</summary>
    Public Sub Done(token As Byte, status As Integer, command As Integer, count As Long)
        w.Write(token)
        w.Write(CUShort(status))
        w.Write(CUShort(command))
        w.Write(count)
    End Sub

    Public Sub ReturnStatus(value As Integer)
        w.Write(CByte(&H79))
        w.Write(value)
    End Sub

    ''' <summary>COLMETADATA and one ROW per row.</summary>
    Public Sub ResultSet(names As String(), kinds As ColumnKind(), rows As List(Of Object()))
        w.Write(CByte(&H81))
        w.Write(CUShort(names.Length))
        For i = 0 To names.Length - 1
            w.Write(0)               ' user type
            ' Every column is flagged nullable, and a plain NVarChar or VarBinary column always
            ' declares 8000 bytes; SQL Server reports each column's real nullability and declared
            ' size.
            w.Write(CUShort(1))      ' nullable
            Select Case kinds(i)
                Case ColumnKind.Int : w.Write(New Byte() {&H26, 4})
                Case ColumnKind.BigInt : w.Write(New Byte() {&H26, 8})
                Case ColumnKind.Float : w.Write(New Byte() {&H6D, 8})
                Case ColumnKind.Bit : w.Write(New Byte() {&H68, 1})
                Case ColumnKind.DateTime : w.Write(New Byte() {&H6F, 8})
                Case ColumnKind.NVarChar : w.Write(CByte(&HE7)) : w.Write(CUShort(8000)) : w.Write(Collation)
                Case ColumnKind.NVarCharMax : w.Write(CByte(&HE7)) : w.Write(CUShort(&HFFFF)) : w.Write(Collation)
                Case ColumnKind.VarBinary : w.Write(CByte(&HA5)) : w.Write(CUShort(8000))
                Case ColumnKind.VarBinaryMax : w.Write(CByte(&HA5)) : w.Write(CUShort(&HFFFF))
            End Select
            BVarChar(names(i))
        Next
        For Each row In rows
            w.Write(CByte(&HD1))
            For i = 0 To names.Length - 1
                Value(kinds(i), row(i))
            Next
        Next
    End Sub

    Private Sub Value(kind As ColumnKind, v As Object)
        Dim isNull = v Is Nothing OrElse TypeOf v Is DBNull
        Select Case kind
            Case ColumnKind.NVarChar, ColumnKind.VarBinary
                If isNull Then w.Write(CUShort(&HFFFF)) : Return
                Dim b = AsBytes(kind, v)
                w.Write(CUShort(b.Length))
                w.Write(b)
            Case ColumnKind.NVarCharMax, ColumnKind.VarBinaryMax
                If isNull Then w.Write(ULong.MaxValue) : Return
                Dim b = AsBytes(kind, v)
                w.Write(CULng(b.Length))
                If b.Length > 0 Then w.Write(b.Length) : w.Write(b)
                w.Write(0)
            Case Else
                If isNull Then w.Write(CByte(0)) : Return
                Select Case kind
                    Case ColumnKind.Int : w.Write(CByte(4)) : w.Write(Convert.ToInt32(v))
                    Case ColumnKind.BigInt : w.Write(CByte(8)) : w.Write(Convert.ToInt64(v))
                    Case ColumnKind.Float : w.Write(CByte(8)) : w.Write(Convert.ToDouble(v))
                    Case ColumnKind.Bit : w.Write(CByte(1)) : w.Write(If(Convert.ToBoolean(v), CByte(1), CByte(0)))
                    Case ColumnKind.DateTime
                        Dim d = CDate(v)
                        Dim ticks = Math.Min(CLng(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)), 25919999L)
                        w.Write(CByte(8)) : w.Write(CInt((d.Date - BaseDate).TotalDays)) : w.Write(CUInt(ticks))
                End Select
        End Select
    End Sub

    Private Shared Function AsBytes(kind As ColumnKind, v As Object) As Byte()
        If kind = ColumnKind.VarBinary OrElse kind = ColumnKind.VarBinaryMax Then Return CType(v, Byte())
        Return Encoding.Unicode.GetBytes(AsText(v))
    End Function

    Friend Shared Function AsText(v As Object) As String
        If TypeOf v Is Date Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff")
        If TypeOf v Is Byte() Then Return BitConverter.ToString(CType(v, Byte())).Replace("-", "")
        Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
    End Function
End Class

''' <summary>Reads a request: characters, the ALL_HEADERS block, and typed RPC parameter values.</summary>
Friend Class TdsReader
    Private Shared ReadOnly BaseDate As New Date(1900, 1, 1)
    Private ReadOnly data As Byte()
    Public Position As Integer

    Public Sub New(data As Byte())
        Me.data = data
    End Sub

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Position >= data.Length
        End Get
    End Property

    Public Function Peek() As Byte
        Return data(Position)
    End Function

    Public Function ReadByte() As Byte
        Position += 1
        Return data(Position - 1)
    End Function

    Public Function ReadUShort() As Integer
        Position += 2
        Return BitConverter.ToUInt16(data, Position - 2)
    End Function

    Public Function Take(count As Integer) As Byte()
        Dim b(count - 1) As Byte
        Array.Copy(data, Position, b, 0, count)
        Position += count
        Return b
    End Function

    Public Function Chars(count As Integer) As String
        Return Encoding.Unicode.GetString(Take(count * 2))
    End Function

    Public Function BVarChar() As String
        Return Chars(ReadByte())
    End Function

    Public Function Rest() As String
        Return Chars((data.Length - Position) \ 2)
    End Function

    ''' <summary>Skips the ALL_HEADERS block (transaction descriptor and the like) that starts a request.</summary>
    Public Sub SkipAllHeaders()
        If data.Length < 4 Then Return
        Dim total = BitConverter.ToInt32(data, Position)
        If total >= 4 AndAlso total <= data.Length - Position Then Position += total
    End Sub

    ''' <summary>One TYPE_INFO followed by its value, as a .NET value (DBNull for NULL).</summary>
    Public Function TypedValue() As Object
        Dim type = ReadByte()
        Select Case type
            Case &H30, &H32 : Return Decode(type, Take(1), 0)                   ' tinyint, bit
            Case &H34 : Return Decode(type, Take(2), 0)                         ' smallint
            Case &H38, &H3B, &H3A, &H7A : Return Decode(type, Take(4), 0)       ' int, real, smalldatetime, smallmoney
            Case &H7F, &H3E, &H3D, &H3C : Return Decode(type, Take(8), 0)       ' bigint, float, datetime, money
            Case &H26, &H68, &H6D, &H6F, &H6E, &H24                              ' the nullable forms and uniqueidentifier
                ReadByte()
                Dim length = ReadByte()
                Return If(length = 0, DBNull.Value, Decode(type, Take(length), 0))
            Case &H6A, &H6C                                                      ' decimal, numeric
                ReadByte() : ReadByte()
                Dim scale = ReadByte()
                Dim length = ReadByte()
                Return If(length = 0, DBNull.Value, Decode(type, Take(length), scale))
            Case &H28                                                            ' date
                Dim length = ReadByte()
                Return If(length = 0, DBNull.Value, Decode(type, Take(length), 0))
            Case &H2A                                                            ' datetime2
                Dim scale = ReadByte()
                Dim length = ReadByte()
                Return If(length = 0, DBNull.Value, Decode(type, Take(length), scale))
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD                              ' n/var/char, var/binary
                Dim max = ReadUShort()
                If type <> &HA5 AndAlso type <> &HAD Then Take(5)
                Dim b As Byte()
                If max = &HFFFF Then
                    b = Plp()
                Else
                    Dim length = ReadUShort()
                    b = If(length = &HFFFF, Nothing, Take(length))
                End If
                If b Is Nothing Then Return DBNull.Value
                If type = &HE7 OrElse type = &HEF Then Return Encoding.Unicode.GetString(b)
                If type = &HA7 OrElse type = &HAF Then Return Encoding.GetEncoding(28591).GetString(b)
                Return b
            Case Else
                ' Parameter types not listed above throw here, whereas SQL Server accepts others
                ' such as time, datetimeoffset, xml and table-valued parameters.
                Throw New NotSupportedException("The SQL Server stand-in does not read parameters of TDS type 0x" & type.ToString("X2") & ".")
        End Select
    End Function

    ''' <summary>A partially length-prefixed value: total length, then chunks up to a zero-length one.</summary>
    Private Function Plp() As Byte()
        Dim total = BitConverter.ToUInt64(data, Position)
        Position += 8
        If total = ULong.MaxValue Then Return Nothing
        Dim result As New MemoryStream()
        Do
            Dim chunk = BitConverter.ToInt32(data, Position)
            Position += 4
            If chunk = 0 Then Exit Do
            result.Write(Take(chunk), 0, chunk)
        Loop
        Return result.ToArray()
    End Function

    Private Shared Function Decode(type As Byte, b As Byte(), scale As Integer) As Object
        Select Case type
            Case &H30, &H34, &H38, &H7F, &H26
                Select Case b.Length
                    Case 1 : Return CInt(b(0))
                    Case 2 : Return CInt(BitConverter.ToInt16(b, 0))
                    Case 4 : Return BitConverter.ToInt32(b, 0)
                    Case Else : Return BitConverter.ToInt64(b, 0)
                End Select
            Case &H32, &H68 : Return b(0) <> 0
            Case &H3B, &H3E, &H6D : Return If(b.Length = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
            Case &H3A, &H3D, &H6F
                If b.Length = 4 Then Return BaseDate.AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                Return BaseDate.AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) / 0.3))
            Case &H7A, &H3C, &H6E
                If b.Length = 4 Then Return BitConverter.ToInt32(b, 0) / 10000D
                Return (CLng(BitConverter.ToInt32(b, 0)) << 32 Or BitConverter.ToUInt32(b, 4)) / 10000D
            Case &H24 : Return New Guid(b).ToString()
            Case &H6A, &H6C
                Dim parts(3) As Integer
                For i = 1 To b.Length - 1
                    parts((i - 1) \ 4) = parts((i - 1) \ 4) Or (CInt(b(i)) << (8 * ((i - 1) Mod 4)))
                Next
                Return New Decimal(parts(0), parts(1), parts(2), b(0) = 0, CByte(scale))
            Case &H28
                Return New Date(1, 1, 1).AddDays(b(0) Or (CInt(b(1)) << 8) Or (CInt(b(2)) << 16))
            Case Else ' &H2A datetime2: time in 10^-scale seconds, then the date
                Dim time As Long = 0
                For i = b.Length - 4 To 0 Step -1
                    time = (time << 8) Or b(i)
                Next
                Dim days = b(b.Length - 3) Or (CInt(b(b.Length - 2)) << 8) Or (CInt(b(b.Length - 1)) << 16)
                Return New Date(1, 1, 1).AddDays(days).AddTicks(time * CLng(Math.Pow(10, 7 - scale)))
        End Select
    End Function
End Class
