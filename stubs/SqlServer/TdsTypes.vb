' Part of the SQL Server stand-in (see Program.vb): TDS 7.4 data types on the wire: reading the
' TYPE_INFO and values of RPC parameters, writing those of result columns and return values.

''' <summary>Reads little-endian values from a received message.</summary>
Public Class TdsReader
    Public ReadOnly Data As Byte()
    Public Pos As Integer

    Public Sub New(ByVal data As Byte(), Optional ByVal pos As Integer = 0)
        Me.Data = data
        Me.Pos = pos
    End Sub

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Pos >= Data.Length
        End Get
    End Property

    Public Function [Byte]() As Byte
        Pos += 1
        Return Data(Pos - 1)
    End Function

    Public Function U16() As Integer
        Pos += 2
        Return BitConverter.ToUInt16(Data, Pos - 2)
    End Function

    Public Function I32() As Integer
        Pos += 4
        Return BitConverter.ToInt32(Data, Pos - 4)
    End Function

    Public Function U32() As UInteger
        Pos += 4
        Return BitConverter.ToUInt32(Data, Pos - 4)
    End Function

    Public Function I64() As Long
        Pos += 8
        Return BitConverter.ToInt64(Data, Pos - 8)
    End Function

    Public Function Bytes(ByVal n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Array.Copy(Data, Pos, b, 0, n)
        Pos += n
        Return b
    End Function

    ''' <summary>UTF-16 text of n characters.</summary>
    Public Function Chars(ByVal n As Integer) As String
        Dim s = Encoding.Unicode.GetString(Data, Pos, n * 2)
        Pos += n * 2
        Return s
    End Function

    Public Function BVarChar() As String
        Return Chars([Byte]())
    End Function

    ''' <summary>Skips ALL_HEADERS (TotalLength includes itself).</summary>
    Public Sub SkipAllHeaders()
        Dim total = I32()
        Pos += total - 4
    End Sub
End Class

''' <summary>Builds tokens of a reply.</summary>
Public Class TdsWriter
    Public ReadOnly Buffer As New MemoryStream

    Public Sub [Byte](ByVal b As Integer)
        Buffer.WriteByte(CByte(b And &HFF))
    End Sub

    Public Sub Bytes(ByVal b As Byte())
        Buffer.Write(b, 0, b.Length)
    End Sub

    Public Sub U16(ByVal v As Integer)
        Bytes(BitConverter.GetBytes(CUShort(v And &HFFFF)))
    End Sub

    Public Sub I32(ByVal v As Integer)
        Bytes(BitConverter.GetBytes(v))
    End Sub

    Public Sub U32(ByVal v As UInteger)
        Bytes(BitConverter.GetBytes(v))
    End Sub

    Public Sub I64(ByVal v As Long)
        Bytes(BitConverter.GetBytes(v))
    End Sub

    Public Sub BVarChar(ByVal s As String)
        If s Is Nothing Then s = ""
        If s.Length > 255 Then s = s.Substring(0, 255)
        [Byte](s.Length)
        Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub UsVarChar(ByVal s As String)
        If s Is Nothing Then s = ""
        U16(s.Length)
        Bytes(Encoding.Unicode.GetBytes(s))
    End Sub
End Class

''' <summary>A TYPE_INFO: the type code with its length, precision, scale and collation.</summary>
Public Class TdsType
    Public Code As Byte
    Public Size As Integer
    Public Precision As Byte
    Public Scale As Byte
    Public Collation As Byte()

    Public Shared DefaultCollation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly Latin1 As Encoding = Encoding.GetEncoding(1252)
    Private Shared ReadOnly Epoch As New DateTime(1900, 1, 1)

    Private ReadOnly Property IsPlp As Boolean
        Get
            Return Size = &HFFFF AndAlso (Code = &HA7 OrElse Code = &HA5 OrElse Code = &HE7 OrElse Code = &HAF OrElse Code = &HAD OrElse Code = &HEF)
        End Get
    End Property

    Private ReadOnly Property IsUnicode As Boolean
        Get
            Return Code = &HE7 OrElse Code = &HEF OrElse Code = &H63 OrElse Code = &HF1
        End Get
    End Property

    Private ReadOnly Property IsChar As Boolean
        Get
            Return Code = &HA7 OrElse Code = &HAF OrElse Code = &H23 OrElse IsUnicode
        End Get
    End Property

    ''' <summary>The wire type of a result column of this T-SQL type.</summary>
    Public Shared Function [For](ByVal t As SqlType) As TdsType
        Select Case t.Kind
            Case SqlKind.Int : Return New TdsType With {.Code = &H26, .Size = 4}
            Case SqlKind.BigInt : Return New TdsType With {.Code = &H26, .Size = 8}
            Case SqlKind.SmallInt : Return New TdsType With {.Code = &H26, .Size = 2}
            Case SqlKind.TinyInt : Return New TdsType With {.Code = &H26, .Size = 1}
            Case SqlKind.Bit : Return New TdsType With {.Code = &H68, .Size = 1}
            Case SqlKind.Float : Return New TdsType With {.Code = &H6D, .Size = 8}
            Case SqlKind.Real : Return New TdsType With {.Code = &H6D, .Size = 4}
            Case SqlKind.Money : Return New TdsType With {.Code = &H6E, .Size = 8}
            ' Decimal columns always go out with precision 38, unlike SQL Server, which reports
            ' the column's declared precision; only the scale is taken from the column.
            Case SqlKind.Decimal : Return New TdsType With {.Code = &H6C, .Size = 17, .Precision = 38, .Scale = CByte(Math.Min(t.Scale, 38))}
            Case SqlKind.DateTime : Return New TdsType With {.Code = &H6F, .Size = 8}
            Case SqlKind.Guid : Return New TdsType With {.Code = &H24, .Size = 16}
            Case SqlKind.VarBinary : Return New TdsType With {.Code = &HA5, .Size = &HFFFF}
            ' Every kind not listed above, character columns included, goes out as nvarchar(max)
            ' with the default collation, unlike SQL Server, which reports each column's declared
            ' type, length and collation.
            Case Else : Return New TdsType With {.Code = &HE7, .Size = &HFFFF, .Collation = DefaultCollation}
        End Select
    End Function

    ''' <summary>The T-SQL type of a parameter of this wire type.</summary>
    Public Function ToSqlType() As SqlType
        Select Case Code
            Case &H26, &H30, &H34, &H38, &H7F
                Dim n = If(Code = &H30, 1, If(Code = &H34, 2, If(Code = &H38, 4, If(Code = &H7F, 8, Size))))
                Return New SqlType(If(n = 1, SqlKind.TinyInt, If(n = 2, SqlKind.SmallInt, If(n = 4, SqlKind.Int, SqlKind.BigInt))))
            Case &H68, &H32 : Return New SqlType(SqlKind.Bit)
            Case &H6D, &H3B, &H3E : Return New SqlType(If(Size = 4 OrElse Code = &H3B, SqlKind.Real, SqlKind.Float))
            Case &H6E, &H3C, &H7A : Return New SqlType(SqlKind.Money) With {.Precision = 19, .Scale = 4}
            Case &H6A, &H6C : Return New SqlType(SqlKind.Decimal) With {.Precision = Precision, .Scale = Scale}
            ' This stub treats date, datetime2 and datetimeoffset parameters all as datetime,
            ' unlike SQL Server, which keeps each type's own range and precision.
            Case &H6F, &H3D, &H3A, &H28, &H2A, &H2B : Return New SqlType(SqlKind.DateTime)
            Case &H24 : Return New SqlType(SqlKind.Guid)
            Case &HA5, &HAD, &H22 : Return New SqlType(SqlKind.VarBinary)
            Case &HA7, &HAF, &H23 : Return New SqlType(SqlKind.VarChar)
            Case Else : Return New SqlType(SqlKind.NVarChar)
        End Select
    End Function

    ' ---------------------------------------------------------------- reading

    Public Shared Function ReadInfo(ByVal r As TdsReader) As TdsType
        Dim t As New TdsType With {.Code = r.Byte()}
        Select Case t.Code
            Case &H30, &H32 : t.Size = 1
            Case &H34 : t.Size = 2
            Case &H38, &H3B, &H7A, &H3A : t.Size = 4
            Case &H7F, &H3E, &H3C, &H3D : t.Size = 8
            Case &H1F : t.Size = 0
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24 : t.Size = r.Byte()
            Case &H6A, &H6C
                t.Size = r.Byte() : t.Precision = r.Byte() : t.Scale = r.Byte()
            Case &H28 : t.Size = 3
            Case &H29, &H2A, &H2B : t.Scale = r.Byte()
            Case &HA7, &HAF, &HE7, &HEF
                t.Size = r.U16() : t.Collation = r.Bytes(5)
            Case &HA5, &HAD : t.Size = r.U16()
            Case &H23, &H63
                t.Size = r.I32() : t.Collation = r.Bytes(5)
            Case &H22 : t.Size = r.I32()
            Case &HF1
                ' This stub refuses XML parameters that are bound to a schema collection, whereas
                ' SQL Server accepts them.
                If r.Byte() <> 0 Then Throw New SqlError(40000, "Typed XML parameters are not supported by the SQL Server stand-in.")
                t.Size = &HFFFF
            Case Else
                ' Types not listed, such as table-valued parameters or sql_variant, are refused
                ' with an error here, whereas SQL Server accepts them.
                Throw New SqlError(40000, "Parameter type 0x" & t.Code.ToString("X2") & " is not supported by the SQL Server stand-in.")
        End Select
        Return t
    End Function

    ''' <summary>A parameter value as a .NET value (Nothing for NULL).</summary>
    Public Function ReadValue(ByVal r As TdsReader) As Object
        Select Case Code
            Case &H1F : Return Nothing
            Case &H30, &H32, &H34, &H38, &H7F, &H3B, &H3E, &H3C, &H7A, &H3D, &H3A
                Return Decode(r, Size)
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24
                Dim n = r.Byte()
                If n = 0 Then Return Nothing
                Return Decode(r, n)
            Case &H6A, &H6C
                Dim n = r.Byte()
                If n = 0 Then Return Nothing
                Dim positive = r.Byte() = 1
                Dim mag = r.Bytes(n - 1).Concat({CByte(0)}).ToArray()
                Dim v = CDec(New System.Numerics.BigInteger(mag)) / CDec(Math.Pow(10, Scale))
                Return If(positive, v, -v)
            Case &H28
                Dim n = r.Byte()
                If n = 0 Then Return Nothing
                Return New DateTime(1, 1, 1).AddDays(Days3(r))
            Case &H29, &H2A, &H2B
                Dim n = r.Byte()
                If n = 0 Then Return Nothing
                Dim timeLen = If(Scale <= 2, 3, If(Scale <= 4, 4, 5))
                Dim tb = r.Bytes(timeLen).Concat(New Byte(7 - timeLen) {}).ToArray()
                Dim ticks = BitConverter.ToInt64(tb, 0) * CLng(Math.Pow(10, 7 - Scale))
                If Code = &H29 Then Return New DateTime(1900, 1, 1).AddTicks(ticks)
                Dim d = New DateTime(1, 1, 1).AddDays(Days3(r)).AddTicks(ticks)
                ' In this stub the offset is added to the stored UTC time and then dropped, so a
                ' datetimeoffset arrives as a plain local DateTime, unlike SQL Server, which keeps
                ' the offset with the value.
                If Code = &H2B Then d = d.AddMinutes(CShort(r.U16()))
                Return d
            Case &H23, &H63, &H22
                Dim n = r.I32()
                If n = -1 Then Return Nothing
                Return Bytes(r.Bytes(n))
            Case Else
                If IsPlp Then Return ReadPlp(r)
                Dim n = r.U16()
                If n = &HFFFF Then Return Nothing
                Return Bytes(r.Bytes(n))
        End Select
    End Function

    Private Shared Function Days3(ByVal r As TdsReader) As Integer
        Dim b = r.Bytes(3)
        Return b(0) Or (CInt(b(1)) << 8) Or (CInt(b(2)) << 16)
    End Function

    Private Function ReadPlp(ByVal r As TdsReader) As Object
        Dim total = r.I64()
        If total = -1 Then Return Nothing
        Dim ms As New MemoryStream
        While True
            Dim n = r.I32()
            If n = 0 Then Exit While
            ms.Write(r.Bytes(n), 0, n)
        End While
        Return Bytes(ms.ToArray())
    End Function

    ''' <summary>Bytes of a character or binary value as the value.</summary>
    Private Function Bytes(ByVal b As Byte()) As Object
        If IsUnicode Then Return Encoding.Unicode.GetString(b)
        If IsChar Then Return Latin1.GetString(b)
        Return b
    End Function

    Private Function Decode(ByVal r As TdsReader, ByVal n As Integer) As Object
        Select Case Code
            Case &H26, &H30, &H34, &H38, &H7F
                Select Case n
                    Case 1 : Return CInt(r.Byte())
                    Case 2 : Return CInt(CShort(r.U16() - If(r.Data(r.Pos - 1) >= 128, 65536, 0)))
                    Case 4 : Return r.I32()
                    Case Else : Return r.I64()
                End Select
            Case &H68, &H32 : Return r.Byte() <> 0
            Case &H6D, &H3B, &H3E
                If n = 4 Then
                    Dim b = r.Bytes(4)
                    Return CDbl(BitConverter.ToSingle(b, 0))
                End If
                Dim b8 = r.Bytes(8)
                Return BitConverter.ToDouble(b8, 0)
            Case &H6E, &H3C, &H7A
                If n = 4 Then Return CDec(r.I32()) / 10000D
                Dim hi = r.I32()
                Dim lo = r.U32()
                Return CDec((CLng(hi) << 32) Or lo) / 10000D
            Case &H6F, &H3D, &H3A
                If n = 4 Then
                    Dim days = r.U16(), minutes = r.U16()
                    Return Epoch.AddDays(days).AddMinutes(minutes)
                End If
                Dim d = r.I32()
                Dim ticks = r.U32()
                Return Epoch.AddDays(d).AddMilliseconds(Math.Round(ticks * 10.0 / 3.0))
            Case &H24
                Return New Guid(r.Bytes(16))
        End Select
        Throw New SqlError(40000, "Unsupported parameter type.")
    End Function

    ' ---------------------------------------------------------------- writing

    ''' <summary>The type of a return value: the parameter's own where we can write it.</summary>
    Public Function ForReturn() As TdsType
        Select Case Code
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24, &H6A, &H6C, &HA7, &HA5, &HE7 : Return Me
            Case &HAF : Return New TdsType With {.Code = &HA7, .Size = Size, .Collation = Collation}
            Case &HEF : Return New TdsType With {.Code = &HE7, .Size = Size, .Collation = Collation}
            Case &HAD : Return New TdsType With {.Code = &HA5, .Size = Size}
            Case Else : Return [For](ToSqlType())
        End Select
    End Function

    Public Sub WriteInfo(ByVal w As TdsWriter)
        w.Byte(Code)
        Select Case Code
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24 : w.Byte(Size)
            Case &H6A, &H6C
                w.Byte(Size) : w.Byte(Precision) : w.Byte(Scale)
            Case &HA7, &HE7
                w.U16(Size) : w.Bytes(If(Collation, DefaultCollation))
            Case &HA5 : w.U16(Size)
        End Select
    End Sub

    ''' <summary>Writes a .NET value (Nothing = NULL) in this type's encoding.</summary>
    Public Sub WriteValue(ByVal w As TdsWriter, ByVal v As Object)
        Select Case Code
            Case &H26
                If v Is Nothing Then w.Byte(0) : Return
                w.Byte(Size)
                Dim l = SqlType.ToLong(v)
                Select Case Size
                    Case 1 : w.Byte(CInt(l))
                    Case 2 : w.U16(CInt(l))
                    Case 4 : w.I32(CInt(l))
                    Case Else : w.I64(l)
                End Select
            Case &H68
                If v Is Nothing Then w.Byte(0) : Return
                w.Byte(1) : w.Byte(If(SqlType.ToDouble(v) <> 0, 1, 0))
            Case &H6D
                If v Is Nothing Then w.Byte(0) : Return
                w.Byte(Size)
                If Size = 4 Then w.Bytes(BitConverter.GetBytes(CSng(SqlType.ToDouble(v)))) Else w.Bytes(BitConverter.GetBytes(SqlType.ToDouble(v)))
            Case &H6E
                If v Is Nothing Then w.Byte(0) : Return
                Dim m = CLng(Math.Round(Convert.ToDecimal(v, CultureInfo.InvariantCulture) * 10000D))
                w.Byte(8) : w.I32(CInt(m >> 32)) : w.U32(CUInt(m And &HFFFFFFFFL))
            Case &H6A, &H6C
                If v Is Nothing Then w.Byte(0) : Return
                Dim d = Convert.ToDecimal(v, CultureInfo.InvariantCulture)
                Dim big = New System.Numerics.BigInteger(Decimal.Truncate(Math.Abs(d) * CDec(Math.Pow(10, Scale)) + 0.5D))
                Dim mag = big.ToByteArray()
                Dim buf(15) As Byte
                Array.Copy(mag, buf, Math.Min(16, mag.Length))
                w.Byte(17) : w.Byte(If(d < 0, 0, 1)) : w.Bytes(buf)
            Case &H6F
                If v Is Nothing Then w.Byte(0) : Return
                Dim dt = SqlType.ToDateTime(v)
                Dim days = CInt(Math.Floor((dt.Date - Epoch).TotalDays))
                Dim ticks = CLng(Math.Round(dt.TimeOfDay.TotalMilliseconds * 0.3))
                If ticks >= 25920000 Then days += 1 : ticks = 0
                w.Byte(8) : w.I32(days) : w.U32(CUInt(ticks))
            Case &H24
                If v Is Nothing Then w.Byte(0) : Return
                w.Byte(16) : w.Bytes(SqlType.ToGuid(v).ToByteArray())
            Case Else
                Dim b As Byte() = Nothing
                If v IsNot Nothing Then
                    If Code = &HE7 Then
                        b = Encoding.Unicode.GetBytes(SqlType.ToText(v))
                    ElseIf Code = &HA7 Then
                        b = Latin1.GetBytes(SqlType.ToText(v))
                    Else
                        b = SqlType.ToBytes(v)
                    End If
                End If
                If Size = &HFFFF Then
                    If b Is Nothing Then w.I64(-1) : Return
                    w.I64(b.Length)
                    If b.Length > 0 Then w.I32(b.Length) : w.Bytes(b)
                    w.I32(0)
                Else
                    If b Is Nothing Then w.U16(&HFFFF) : Return
                    If b.Length > Size Then ReDim Preserve b(Size - 1)
                    w.U16(b.Length) : w.Bytes(b)
                End If
        End Select
    End Sub
End Class
