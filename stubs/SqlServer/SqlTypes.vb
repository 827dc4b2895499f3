' Part of the SQL Server stand-in (see Program.vb): the T-SQL data types of columns, variables and
' parameters, how their values are kept in SQLite and how they are converted.
'
' Storage in SQLite: whole numbers and bit as INTEGER, float/real/money/decimal as REAL, datetime as
' text "yyyy-MM-dd HH:mm:ss.fff", uniqueidentifier as text in the Guid's "D" form (upper case),
' character types as text, binary types as BLOB. A table column keeps its T-SQL type in its SQLite
' declared type as "TSQL_<NAME>[(p,s)]", which gives the right SQLite affinity and which Mono's
' SQLite provider hands back unconverted.

Public Enum SqlKind
    Int
    BigInt
    SmallInt
    TinyInt
    Bit
    Float
    Real
    Money
    [Decimal]
    DateTime
    Guid
    NVarChar
    VarChar
    VarBinary
End Enum

Public Class SqlType
    Public Kind As SqlKind
    Public Name As String
    Public Precision As Integer = 18
    Public Scale As Integer = 0

    Public Const DeclPrefix As String = "TSQL_"
    Public Const DateFormat As String = "yyyy-MM-dd HH:mm:ss.fff"

    Public Sub New(ByVal kind As SqlKind, Optional ByVal name As String = Nothing)
        Me.Kind = kind
        Me.Name = If(name, kind.ToString().ToLowerInvariant())
    End Sub

    Public Shared ReadOnly NVarCharType As New SqlType(SqlKind.NVarChar)

    ''' <summary>The type named in T-SQL, e.g. "nvarchar" with {"50"}; Nothing if unknown.</summary>
    Public Shared Function Parse(ByVal typeName As String, Optional ByVal args As IList(Of String) = Nothing) As SqlType
        Dim n = typeName.ToLowerInvariant()
        Dim k As SqlKind
        Select Case n
            Case "int", "integer" : k = SqlKind.Int
            Case "bigint" : k = SqlKind.BigInt
            Case "smallint" : k = SqlKind.SmallInt
            Case "tinyint" : k = SqlKind.TinyInt
            Case "bit" : k = SqlKind.Bit
            Case "float", "double"
                k = SqlKind.Float
                If args IsNot Nothing AndAlso args.Count > 0 AndAlso Val(args(0)) <= 24 Then k = SqlKind.Real
            Case "real" : k = SqlKind.Real
            Case "money", "smallmoney" : k = SqlKind.Money
            Case "decimal", "numeric", "dec" : k = SqlKind.Decimal
            ' Date, datetime2, datetimeoffset and smalldatetime all become one datetime kept to
            ' milliseconds, so a date keeps a time part, datetime2 loses digits past the third and
            ' datetimeoffset loses its offset, unlike SQL Server, where each is its own type.
            Case "datetime", "smalldatetime", "date", "datetime2", "datetimeoffset" : k = SqlKind.DateTime
            Case "uniqueidentifier" : k = SqlKind.Guid
            ' Time, xml and sql_variant are handled as nvarchar text here, whereas SQL Server has
            ' distinct types for them.
            Case "nvarchar", "nchar", "ntext", "sysname", "xml", "time", "sql_variant", "national" : k = SqlKind.NVarChar
            Case "varchar", "char", "text", "character" : k = SqlKind.VarChar
            Case "varbinary", "binary", "image", "timestamp", "rowversion" : k = SqlKind.VarBinary
            Case Else : Return Nothing
        End Select
        Dim t As New SqlType(k, n)
        If k = SqlKind.Decimal AndAlso args IsNot Nothing Then
            If args.Count > 0 Then t.Precision = CInt(Val(args(0)))
            If args.Count > 1 Then t.Scale = CInt(Val(args(1)))
        ElseIf k = SqlKind.Money Then
            t.Precision = 19 : t.Scale = 4
        End If
        Return t
    End Function

    ''' <summary>The type kept in a SQLite declared type; Nothing for a declared type that isn't ours.</summary>
    Public Shared Function FromDecl(ByVal decl As String) As SqlType
        If String.IsNullOrEmpty(decl) Then Return Nothing
        If decl.Equals("INTEGER", StringComparison.OrdinalIgnoreCase) Then Return New SqlType(SqlKind.Int, "int")
        If decl.EndsWith(" REAL", StringComparison.OrdinalIgnoreCase) Then decl = decl.Substring(0, decl.Length - 5)
        If Not decl.StartsWith(DeclPrefix, StringComparison.OrdinalIgnoreCase) Then Return Nothing
        Dim rest = decl.Substring(DeclPrefix.Length)
        Dim args As New List(Of String)
        Dim p = rest.IndexOf("("c)
        If p >= 0 Then
            args.AddRange(rest.Substring(p + 1).TrimEnd(")"c, " "c).Split(","c).Select(Function(a) a.Trim()))
            rest = rest.Substring(0, p)
        End If
        Return Parse(rest.Trim(), args)
    End Function

    ''' <summary>The SQLite declared type of a column of this type; money and decimal end in " REAL",
    ''' which gives them REAL affinity (else whole amounts are kept as INTEGER and divide as such).</summary>
    Public Function Decl() As String
        Dim d = DeclPrefix & Name.ToUpperInvariant()
        If Kind = SqlKind.Decimal Then d &= "(" & Precision & "," & Scale & ")"
        If Kind = SqlKind.Money OrElse Kind = SqlKind.Decimal Then d &= " REAL"
        Return d
    End Function

    Public ReadOnly Property IsText As Boolean
        Get
            Return Kind = SqlKind.NVarChar OrElse Kind = SqlKind.VarChar
        End Get
    End Property

    Public ReadOnly Property IsWhole As Boolean
        Get
            Return Kind = SqlKind.Int OrElse Kind = SqlKind.BigInt OrElse Kind = SqlKind.SmallInt OrElse Kind = SqlKind.TinyInt OrElse Kind = SqlKind.Bit
        End Get
    End Property

    ''' <summary>Converts any value (from the client, SQLite or a literal) to the form kept in SQLite.</summary>
    Public Function ToStore(ByVal v As Object) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
        Select Case Kind
            Case SqlKind.Int, SqlKind.BigInt, SqlKind.SmallInt, SqlKind.TinyInt
                Return ToLong(v)
            Case SqlKind.Bit
                If TypeOf v Is String Then
                    Dim s = CStr(v).Trim()
                    If s.Equals("true", StringComparison.OrdinalIgnoreCase) Then Return 1L
                    If s.Equals("false", StringComparison.OrdinalIgnoreCase) Then Return 0L
                End If
                Return If(ToDouble(v) <> 0, 1L, 0L)
            Case SqlKind.Float, SqlKind.Real
                Return ToDouble(v)
            Case SqlKind.Money, SqlKind.Decimal
                Dim d = ToDouble(v)
                If Math.Abs(d) >= 7.9E+27 Then Return d
                ' Money and decimal are kept and computed as Double, so values lose precision past
                ' about 15 significant digits, where SQL Server keeps them exact.
                Return CDbl(Math.Round(CDec(d), Scale, MidpointRounding.AwayFromZero))
            Case SqlKind.DateTime
                Return ToDateTime(v).ToString(DateFormat, CultureInfo.InvariantCulture)
            Case SqlKind.Guid
                Return ToGuid(v).ToString("D").ToUpperInvariant()
            Case SqlKind.VarBinary
                Return ToBytes(v)
            Case Else
                Return ToText(v)
        End Select
    End Function

    ''' <summary>Converts a value kept in SQLite to the .NET value that the client gets.</summary>
    Public Function ToClr(ByVal v As Object) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
        Select Case Kind
            Case SqlKind.Int : Return CInt(ToLong(v))
            Case SqlKind.BigInt : Return ToLong(v)
            Case SqlKind.SmallInt : Return CShort(ToLong(v))
            Case SqlKind.TinyInt : Return CByte(ToLong(v))
            Case SqlKind.Bit : Return ToDouble(If(TypeOf v Is String, ToStore(v), v)) <> 0
            Case SqlKind.Float : Return ToDouble(v)
            Case SqlKind.Real : Return CSng(ToDouble(v))
            Case SqlKind.Money, SqlKind.Decimal : Return Math.Round(CDec(ToDouble(v)), Scale)
            Case SqlKind.DateTime : Return ToDateTime(v)
            Case SqlKind.Guid : Return ToGuid(v)
            Case SqlKind.VarBinary : Return ToBytes(v)
            Case Else : Return ToText(v)
        End Select
    End Function

    ' ---- conversions shared by the types and the SQLite functions ----

    Public Shared Function ToLong(ByVal v As Object) As Long
        If TypeOf v Is Long Then Return CLng(v)
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        If TypeOf v Is String Then
            Dim s = CStr(v).Trim()
            Dim l As Long
            If Long.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, l) Then Return l
            If s.Equals("true", StringComparison.OrdinalIgnoreCase) Then Return 1
            If s.Equals("false", StringComparison.OrdinalIgnoreCase) Then Return 0
            Throw New SqlError(245, "Conversion failed when converting the varchar value '" & s & "' to data type int.")
        End If
        If TypeOf v Is Double OrElse TypeOf v Is Single OrElse TypeOf v Is Decimal Then Return CLng(Math.Truncate(Convert.ToDouble(v)))
        If TypeOf v Is DateTime Then Return CLng((CDate(v) - New DateTime(1900, 1, 1)).TotalDays)
        Return Convert.ToInt64(v, CultureInfo.InvariantCulture)
    End Function

    Public Shared Function ToDouble(ByVal v As Object) As Double
        If TypeOf v Is Double Then Return CDbl(v)
        If TypeOf v Is Boolean Then Return If(CBool(v), 1.0, 0.0)
        If TypeOf v Is String Then
            Dim d As Double
            If Double.TryParse(CStr(v).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
            Throw New SqlError(8114, "Error converting data type varchar to numeric: '" & CStr(v) & "'.")
        End If
        If TypeOf v Is DateTime Then Return (CDate(v) - New DateTime(1900, 1, 1)).TotalDays
        Return Convert.ToDouble(v, CultureInfo.InvariantCulture)
    End Function

    Private Shared ReadOnly DateFormats As String() = {
        DateFormat, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm:ss.fff",
        "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyyMMdd", "yyyyMMdd HH:mm:ss", "M/d/yyyy", "M/d/yyyy h:mm:ss tt",
        "M/d/yyyy H:mm:ss", "M/d/yyyy h:mm tt", "M/d/yyyy H:mm", "MMM d yyyy h:mmtt", "MMM d yyyy", "yyyy/MM/dd", "yyyy/MM/dd HH:mm:ss"}

    Public Shared Function TryDate(ByVal s As String, ByRef d As DateTime) As Boolean
        Dim t = System.Text.RegularExpressions.Regex.Replace(s.Trim(), "\s+", " ")
        Return DateTime.TryParseExact(t, DateFormats, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, d)
    End Function

    Public Shared Function ToDateTime(ByVal v As Object) As DateTime
        If TypeOf v Is DateTime Then Return CDate(v)
        If TypeOf v Is String Then
            Dim d As DateTime
            If CStr(v).Trim() = "" Then Return New DateTime(1900, 1, 1)
            If TryDate(CStr(v), d) Then Return d
            Throw New SqlError(241, "Conversion failed when converting date and/or time from character string.")
        End If
        If TypeOf v Is Long OrElse TypeOf v Is Double OrElse TypeOf v Is Integer Then Return New DateTime(1900, 1, 1).AddDays(Convert.ToDouble(v))
        Return Convert.ToDateTime(v, CultureInfo.InvariantCulture)
    End Function

    Public Shared Function ToGuid(ByVal v As Object) As Guid
        If TypeOf v Is Guid Then Return CType(v, Guid)
        If TypeOf v Is Byte() Then
            Dim b = CType(v, Byte())
            Dim g(15) As Byte
            Array.Copy(b, g, Math.Min(16, b.Length))
            Return New Guid(g)
        End If
        Dim r As Guid
        If Guid.TryParse(CStr(v).Trim(), r) Then Return r
        Throw New SqlError(8169, "Conversion failed when converting from a character string to uniqueidentifier.")
    End Function

    Public Shared Function ToBytes(ByVal v As Object) As Byte()
        If TypeOf v Is Byte() Then Return CType(v, Byte())
        If TypeOf v Is Guid Then Return CType(v, Guid).ToByteArray()
        If TypeOf v Is Long OrElse TypeOf v Is Integer Then
            ' A whole number gives 4 big-endian bytes even when the column is bigint, while SQL
            ' Server casts a bigint to 8 bytes.
            Dim b = BitConverter.GetBytes(CInt(v))
            Array.Reverse(b)
            Return b
        End If
        ' Text always becomes UTF-16 bytes, also for varchar, which SQL Server converts with its
        ' collation's code page.
        Return Encoding.Unicode.GetBytes(ToText(v))
    End Function

    Public Shared Function ToText(ByVal v As Object) As String
        If TypeOf v Is String Then Return CStr(v)
        ' A float becomes its round-trip digits, while SQL Server's default conversion of float to
        ' text shows at most six significant digits.
        If TypeOf v Is Double Then Return CDbl(v).ToString("R", CultureInfo.InvariantCulture)
        ' A datetime becomes "yyyy-MM-dd HH:mm:ss.fff", where SQL Server's default style gives the
        ' "mon dd yyyy hh:miAM" form.
        If TypeOf v Is DateTime Then Return CDate(v).ToString(DateFormat, CultureInfo.InvariantCulture)
        If TypeOf v Is Guid Then Return CType(v, Guid).ToString("D").ToUpperInvariant()
        If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
        ' Binary becomes a "0x" hex string, where a SQL Server cast of varbinary to text
        ' reinterprets the bytes as characters.
        If TypeOf v Is Byte() Then Return "0x" & BitConverter.ToString(CType(v, Byte())).Replace("-", "")
        Return Convert.ToString(v, CultureInfo.InvariantCulture)
    End Function

    Public Shared Function IsCanonicalDate(ByVal s As String) As Boolean
        Return s.Length = 23 AndAlso s(4) = "-"c AndAlso s(10) = " "c AndAlso s(19) = "."c AndAlso
            System.Text.RegularExpressions.Regex.IsMatch(s, "^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3}$")
    End Function

    ''' <summary>The type of a result column without a declared type, from the values it holds.</summary>
    Public Shared Function Infer(ByVal values As IEnumerable(Of Object)) As SqlType
        Dim anyValue = False, allLong = True, allNumber = True, allDate = True, allBytes = True
        Dim wide = False
        For Each v In values
            If v Is Nothing OrElse TypeOf v Is DBNull Then Continue For
            anyValue = True
            If TypeOf v Is Long Then
                Dim l = CLng(v)
                If l > Integer.MaxValue OrElse l < Integer.MinValue Then wide = True
            Else
                allLong = False
            End If
            If Not (TypeOf v Is Long OrElse TypeOf v Is Double) Then allNumber = False
            If Not (TypeOf v Is String AndAlso IsCanonicalDate(CStr(v))) Then allDate = False
            If Not TypeOf v Is Byte() Then allBytes = False
        Next
        If Not anyValue Then Return New SqlType(SqlKind.Int)
        If allLong Then Return New SqlType(If(wide, SqlKind.BigInt, SqlKind.Int))
        If allNumber Then Return New SqlType(SqlKind.Float)
        If allDate Then Return New SqlType(SqlKind.DateTime)
        If allBytes Then Return New SqlType(SqlKind.VarBinary)
        Return New SqlType(SqlKind.NVarChar)
    End Function
End Class

''' <summary>An error that goes to the client as an ERROR token (and so a SqlException).</summary>
Public Class SqlError
    Inherits Exception
    Public Number As Integer
    Public [Class] As Byte = 16
    Public State As Byte = 1

    Public Sub New(ByVal number As Integer, ByVal message As String, Optional ByVal severity As Byte = 16, Optional ByVal state As Byte = 1)
        MyBase.New(message)
        Me.Number = number
        Me.Class = severity
        Me.State = state
    End Sub
End Class
