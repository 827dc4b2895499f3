' Part of the SQL Server stand-in (see Program.vb): the T-SQL built-in functions that SQLite lacks,
' registered as SQLite functions (tsql_*), and tsql_udf, which runs a user function's T-SQL body.

''' <summary>Base of the functions: an error inside is handed to the session, SQLite gets NULL.</summary>
Public MustInherit Class TsqlFunction
    Inherits SqliteFunction

    Public NotOverridable Overrides Function Invoke(ByVal args As Object()) As Object
        Try
            Dim r = Run(args.Select(Function(a) If(TypeOf a Is DBNull, Nothing, a)).ToArray())
            If TypeOf r Is Integer Then Return CLng(r)
            If TypeOf r Is Boolean Then Return If(CBool(r), 1L, 0L)
            Return r
        Catch ex As Exception
            Dim s = Session.Current
            ' Storing the error instead of throwing lets SQLite finish the statement with NULL in
            ' its place, and the session raises it only after the statement has run, so rows the
            ' statement changed can stay changed; SQL Server stops the statement at the error and
            ' undoes its changes.
            If s IsNot Nothing AndAlso s.PendingError Is Nothing Then s.PendingError = Session.AsSqlError(ex)
            Return Nothing
        End Try
    End Function

    Protected MustOverride Function Run(ByVal a As Object()) As Object

    ''' <summary>Registers every function with SQLite (before any connection opens).</summary>
    Public Shared Sub RegisterAll()
        For Each t In GetType(TsqlFunction).Assembly.GetTypes()
            If t.IsSubclassOf(GetType(TsqlFunction)) AndAlso Not t.IsAbstract Then SqliteFunction.RegisterFunction(t)
        Next
    End Sub

    Protected Shared Function Part(ByVal p As Object) As String
        Select Case CStr(p).ToLowerInvariant()
            Case "year", "yy", "yyyy" : Return "year"
            Case "quarter", "qq", "q" : Return "quarter"
            Case "month", "mm", "m" : Return "month"
            Case "dayofyear", "dy", "y" : Return "dayofyear"
            Case "day", "dd", "d" : Return "day"
            Case "week", "wk", "ww" : Return "week"
            Case "weekday", "dw", "w" : Return "weekday"
            Case "hour", "hh" : Return "hour"
            Case "minute", "mi", "n" : Return "minute"
            Case "second", "ss", "s" : Return "second"
            Case "millisecond", "ms" : Return "millisecond"
            Case Else : Throw New SqlError(155, "'" & CStr(p) & "' is not a recognized datepart option.", 15)
        End Select
    End Function

    Protected Shared Function DateText(ByVal d As DateTime) As String
        Return d.ToString(SqlType.DateFormat, CultureInfo.InvariantCulture)
    End Function
End Class

<SqliteFunction(Name:="tsql_add", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class FnAdd : Inherits TsqlFunction
    ' + of T-SQL where SQLite can't tell strings from numbers before it runs
    Protected Overrides Function Run(ByVal a As Object()) As Object
        If a(0) Is Nothing OrElse a(1) Is Nothing Then Return Nothing
        Dim num0 = TypeOf a(0) Is Long OrElse TypeOf a(0) Is Double
        Dim num1 = TypeOf a(1) Is Long OrElse TypeOf a(1) Is Double
        If num0 AndAlso num1 Then
            If TypeOf a(0) Is Long AndAlso TypeOf a(1) Is Long Then Return CLng(a(0)) + CLng(a(1))
            Return SqlType.ToDouble(a(0)) + SqlType.ToDouble(a(1))
        End If
        If TypeOf a(0) Is Byte() AndAlso TypeOf a(1) Is Byte() Then Return CType(a(0), Byte()).Concat(CType(a(1), Byte())).ToArray()
        ' datetime + number of days
        If TypeOf a(0) Is String AndAlso num1 AndAlso SqlType.IsCanonicalDate(CStr(a(0))) Then Return DateText(SqlType.ToDateTime(a(0)).AddDays(SqlType.ToDouble(a(1))))
        If num0 AndAlso TypeOf a(1) Is String Then
            Dim d As Double
            ' A numeric string added to a number gives a double here (1 + '2' is 3.0), while SQL
            ' Server converts the string to int and gives 3.
            If Double.TryParse(CStr(a(1)), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return SqlType.ToDouble(a(0)) + d
        End If
        If num1 AndAlso TypeOf a(0) Is String Then
            Dim d As Double
            If Double.TryParse(CStr(a(0)), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d + SqlType.ToDouble(a(1))
        End If
        ' A string that is not a number is joined to a number as text here, while SQL Server
        ' converts it to the number's type and fails with a conversion error.
        Return SqlType.ToText(a(0)) & SqlType.ToText(a(1))
    End Function
End Class

<SqliteFunction(Name:="tsql_convert", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Public Class FnConvert : Inherits TsqlFunction
    ' CAST(x AS type) and CONVERT(type, x [, style])
    Protected Overrides Function Run(ByVal a As Object()) As Object
        Dim typeText = CStr(a(0))
        Dim t = Tokenize(typeText)
        Dim type As SqlType = Nothing
        Translator.ReadType(t, 0, type)
        Dim v = a(1)
        If v Is Nothing Then Return Nothing
        Dim style = If(a.Length > 2 AndAlso a(2) IsNot Nothing, CInt(SqlType.ToLong(a(2))), -1)
        If type.IsText Then
            Dim s As String
            If TypeOf v Is String AndAlso SqlType.IsCanonicalDate(CStr(v)) Then
                s = DateStyle(SqlType.ToDateTime(v), style)
            ElseIf TypeOf v Is Double AndAlso style < 0 Then
                ' A float keeps all its digits here (1234567 gives "1234567"), while SQL Server's
                ' default style keeps six significant digits and turns to scientific notation,
                ' giving 1.23457e+006.
                s = CDbl(v).ToString(CultureInfo.InvariantCulture)
            Else
                s = SqlType.ToText(v)
            End If
            ' the length: (n), (max), or 30 when not given
            Dim len = 30
            If t.Count > 2 AndAlso t(1).IsOp("(") Then len = If(t(2).IsWord("max"), Integer.MaxValue, CInt(Val(t(2).Text)))
            If s.Length > len Then s = s.Substring(0, len)
            Return s
        End If
        If type.Kind = SqlKind.DateTime AndAlso TypeOf v Is String AndAlso (style = 103 OrElse style = 104 OrElse style = 105) Then
            Return DateText(DateTime.ParseExact(CStr(v).Trim(), {"dd/MM/yyyy", "dd.MM.yyyy", "dd-MM-yyyy", "d/M/yyyy", "d.M.yyyy"}, CultureInfo.InvariantCulture, DateTimeStyles.None))
        End If
        Return type.ToStore(v)
    End Function

    Private Shared Function DateStyle(ByVal d As DateTime, ByVal style As Integer) As String
        Dim inv = CultureInfo.InvariantCulture
        Select Case style
            Case 1 : Return d.ToString("MM/dd/yy", inv)
            Case 101 : Return d.ToString("MM/dd/yyyy", inv)
            Case 3 : Return d.ToString("dd/MM/yy", inv)
            Case 103 : Return d.ToString("dd/MM/yyyy", inv)
            Case 104 : Return d.ToString("dd.MM.yyyy", inv)
            Case 105 : Return d.ToString("dd-MM-yyyy", inv)
            Case 108, 8 : Return d.ToString("HH:mm:ss", inv)
            Case 110 : Return d.ToString("MM-dd-yyyy", inv)
            Case 111 : Return d.ToString("yyyy/MM/dd", inv)
            Case 112 : Return d.ToString("yyyyMMdd", inv)
            Case 120, 20 : Return d.ToString("yyyy-MM-dd HH:mm:ss", inv)
            Case 121, 21, 25 : Return d.ToString("yyyy-MM-dd HH:mm:ss.fff", inv)
            ' The milliseconds always appear here, while SQL Server leaves out the .mmm part under
            ' styles 126 and 127 when it is zero.
            Case 126, 127 : Return d.ToString("yyyy-MM-ddTHH:mm:ss.fff", inv)
            Case 23 : Return d.ToString("yyyy-MM-dd", inv)
            ' Every style not listed, not only 0 and 100, takes this format here, while SQL Server
            ' rejects an unsupported style with error 281.
            Case Else   ' 0 and 100: "mon dd yyyy hh:miAM"
                Dim h = d.Hour Mod 12
                If h = 0 Then h = 12
                Return d.ToString("MMM", inv) & " " & d.Day.ToString().PadLeft(2) & " " & d.Year & " " & h.ToString().PadLeft(2) & ":" & d.ToString("mm", inv) & If(d.Hour < 12, "AM", "PM")
        End Select
    End Function
End Class

<SqliteFunction(Name:="tsql_dateadd", Arguments:=3, FuncType:=FunctionType.Scalar)>
Public Class FnDateAdd : Inherits TsqlFunction
    Protected Overrides Function Run(ByVal a As Object()) As Object
        If a(1) Is Nothing OrElse a(2) Is Nothing Then Return Nothing
        Dim d = SqlType.ToDateTime(a(2))
        Dim n = SqlType.ToLong(a(1))
        Select Case Part(a(0))
            Case "year" : d = d.AddYears(CInt(n))
            Case "quarter" : d = d.AddMonths(CInt(n) * 3)
            Case "month" : d = d.AddMonths(CInt(n))
            Case "dayofyear", "day", "weekday" : d = d.AddDays(n)
            Case "week" : d = d.AddDays(n * 7)
            Case "hour" : d = d.AddHours(n)
            Case "minute" : d = d.AddMinutes(n)
            Case "second" : d = d.AddSeconds(n)
            Case "millisecond" : d = d.AddMilliseconds(n)
        End Select
        Return DateText(d)
    End Function
End Class

<SqliteFunction(Name:="tsql_datediff", Arguments:=3, FuncType:=FunctionType.Scalar)>
Public Class FnDateDiff : Inherits TsqlFunction
    ' the number of boundaries crossed, as SQL Server counts them
    Protected Overrides Function Run(ByVal a As Object()) As Object
        If a(1) Is Nothing OrElse a(2) Is Nothing Then Return Nothing
        Dim x = SqlType.ToDateTime(a(1)), y = SqlType.ToDateTime(a(2))
        Select Case Part(a(0))
            Case "year" : Return CLng(y.Year - x.Year)
            Case "quarter" : Return CLng((y.Year - x.Year) * 4 + (y.Month - 1) \ 3 - (x.Month - 1) \ 3)
            Case "month" : Return CLng((y.Year - x.Year) * 12 + y.Month - x.Month)
            Case "dayofyear", "day", "weekday" : Return CLng((y.Date - x.Date).TotalDays)
            Case "week" : Return CLng((y.Date.AddDays(-CInt(y.DayOfWeek)) - x.Date.AddDays(-CInt(x.DayOfWeek))).TotalDays / 7)
            Case "hour" : Return CLng(Math.Floor((Trunc(y, TimeSpan.TicksPerHour) - Trunc(x, TimeSpan.TicksPerHour)) / TimeSpan.TicksPerHour))
            Case "minute" : Return CLng(Math.Floor((Trunc(y, TimeSpan.TicksPerMinute) - Trunc(x, TimeSpan.TicksPerMinute)) / TimeSpan.TicksPerMinute))
            Case "second" : Return CLng(Math.Floor((Trunc(y, TimeSpan.TicksPerSecond) - Trunc(x, TimeSpan.TicksPerSecond)) / TimeSpan.TicksPerSecond))
            Case Else : Return CLng((y - x).TotalMilliseconds)
        End Select
    End Function

    Private Shared Function Trunc(ByVal d As DateTime, ByVal unit As Long) As Double
        Return CDbl(d.Ticks - d.Ticks Mod unit)
    End Function
End Class

<SqliteFunction(Name:="tsql_datepart", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class FnDatePart : Inherits TsqlFunction
    Protected Overrides Function Run(ByVal a As Object()) As Object
        If a(1) Is Nothing Then Return Nothing
        Dim d = SqlType.ToDateTime(a(1))
        Select Case Part(a(0))
            Case "year" : Return CLng(d.Year)
            Case "quarter" : Return CLng((d.Month - 1) \ 3 + 1)
            Case "month" : Return CLng(d.Month)
            Case "dayofyear" : Return CLng(d.DayOfYear)
            Case "day" : Return CLng(d.Day)
            Case "week"
                Dim jan1 = New DateTime(d.Year, 1, 1)
                Return CLng((d.DayOfYear + CInt(jan1.DayOfWeek) - 1) \ 7 + 1)
            Case "weekday" : Return CLng(CInt(d.DayOfWeek) + 1)
            Case "hour" : Return CLng(d.Hour)
            Case "minute" : Return CLng(d.Minute)
            Case "second" : Return CLng(d.Second)
            Case Else : Return CLng(d.Millisecond)
        End Select
    End Function
End Class

<SqliteFunction(Name:="tsql_datename", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class FnDateName : Inherits TsqlFunction
    Protected Overrides Function Run(ByVal a As Object()) As Object
        If a(1) Is Nothing Then Return Nothing
        Dim d = SqlType.ToDateTime(a(1))
        Select Case Part(a(0))
            Case "month" : Return d.ToString("MMMM", CultureInfo.InvariantCulture)
            Case "weekday" : Return d.ToString("dddd", CultureInfo.InvariantCulture)
            Case Else : Return New FnDatePart().Invoke(a).ToString()
        End Select
    End Function
End Class

<SqliteFunction(Name:="tsql_charindex", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Public Class FnCharIndex : Inherits TsqlFunction
    Protected Overrides Function Run(ByVal a As Object()) As Object
        If a(0) Is Nothing OrElse a(1) Is Nothing Then Return Nothing
        Dim s = SqlType.ToText(a(1))
        Dim start = If(a.Length > 2 AndAlso a(2) IsNot Nothing, Math.Max(1, CInt(SqlType.ToLong(a(2)))), 1)
        If start > s.Length Then Return 0L
        ' An empty search string gives the start position here (1 by default), while SQL Server's
        ' CHARINDEX gives 0.
        Return CLng(s.IndexOf(SqlType.ToText(a(0)), start - 1, StringComparison.OrdinalIgnoreCase) + 1)
    End Function
End Class

<SqliteFunction(Name:="tsql_patindex", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class FnPatIndex : Inherits TsqlFunction
    Protected Overrides Function Run(ByVal a As Object()) As Object
        If a(0) Is Nothing OrElse a(1) Is Nothing Then Return Nothing
        Dim p = SqlType.ToText(a(0))
        Dim rx As New StringBuilder
        If Not p.StartsWith("%") Then rx.Append("^")
        For Each c In p.Trim("%"c)
            Select Case c
                Case "%"c : rx.Append(".*")
                Case "_"c : rx.Append(".")
                Case "["c, "]"c, "^"c : rx.Append(c)
                Case Else : rx.Append(System.Text.RegularExpressions.Regex.Escape(c.ToString()))
            End Select
        Next
        If Not p.EndsWith("%") Then rx.Append("$")
        Dim m = System.Text.RegularExpressions.Regex.Match(SqlType.ToText(a(1)), rx.ToString(), System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
        Return If(m.Success, CLng(m.Index + 1), 0L)
    End Function
End Class

<SqliteFunction(Name:="tsql_stuff", Arguments:=4, FuncType:=FunctionType.Scalar)>
Public Class FnStuff : Inherits TsqlFunction
    Protected Overrides Function Run(ByVal a As Object()) As Object
        If a(0) Is Nothing OrElse a(1) Is Nothing OrElse a(2) Is Nothing Then Return Nothing
        Dim s = SqlType.ToText(a(0))
        Dim start = CInt(SqlType.ToLong(a(1))), len = CInt(SqlType.ToLong(a(2)))
        If start < 1 OrElse start > s.Length OrElse len < 0 Then Return Nothing
        Return s.Remove(start - 1, Math.Min(len, s.Length - start + 1)).Insert(start - 1, If(a(3) Is Nothing, "", SqlType.ToText(a(3))))
    End Function
End Class

<SqliteFunction(Name:="tsql_replicate", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class FnReplicate : Inherits TsqlFunction
    Protected Overrides Function Run(ByVal a As Object()) As Object
        If a(0) Is Nothing OrElse a(1) Is Nothing Then Return Nothing
        Dim n = CInt(SqlType.ToLong(a(1)))
        If n < 0 Then Return Nothing
        Return String.Concat(Enumerable.Repeat(SqlType.ToText(a(0)), n))
    End Function
End Class

<SqliteFunction(Name:="tsql_space", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class FnSpace : Inherits TsqlFunction
    Protected Overrides Function Run(ByVal a As Object()) As Object
        If a(0) Is Nothing Then Return Nothing
        ' A negative count gives an empty string here, while SQL Server's SPACE gives NULL.
        Return New String(" "c, Math.Max(0, CInt(SqlType.ToLong(a(0)))))
    End Function
End Class

<SqliteFunction(Name:="tsql_concat", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Public Class FnConcat : Inherits TsqlFunction
    Protected Overrides Function Run(ByVal a As Object()) As Object
        Return String.Concat(a.Select(Function(x) If(x Is Nothing, "", SqlType.ToText(x))))
    End Function
End Class

<SqliteFunction(Name:="tsql_isnumeric", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class FnIsNumeric : Inherits TsqlFunction
    Protected Overrides Function Run(ByVal a As Object()) As Object
        If a(0) Is Nothing Then Return 0L
        Dim d As Double
        ' The invariant culture's currency sign is ¤, so '$' and '$12' give 0 here, while SQL
        ' Server's ISNUMERIC gives 1 for both.
        Return If(TypeOf a(0) Is Long OrElse TypeOf a(0) Is Double OrElse Double.TryParse(SqlType.ToText(a(0)), NumberStyles.Float Or NumberStyles.AllowThousands Or NumberStyles.AllowCurrencySymbol, CultureInfo.InvariantCulture, d), 1L, 0L)
    End Function
End Class

<SqliteFunction(Name:="tsql_left", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class FnLeft : Inherits TsqlFunction
    Protected Overrides Function Run(ByVal a As Object()) As Object
        If a(0) Is Nothing OrElse a(1) Is Nothing Then Return Nothing
        Dim s = SqlType.ToText(a(0))
        ' A negative length gives an empty string here and in tsql_right, while SQL Server's LEFT
        ' and RIGHT fail with an invalid length error.
        Return s.Substring(0, Math.Max(0, Math.Min(s.Length, CInt(SqlType.ToLong(a(1))))))
    End Function
End Class

<SqliteFunction(Name:="tsql_right", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class FnRight : Inherits TsqlFunction
    Protected Overrides Function Run(ByVal a As Object()) As Object
        If a(0) Is Nothing OrElse a(1) Is Nothing Then Return Nothing
        Dim s = SqlType.ToText(a(0))
        Dim n = Math.Max(0, Math.Min(s.Length, CInt(SqlType.ToLong(a(1)))))
        Return s.Substring(s.Length - n)
    End Function
End Class

<SqliteFunction(Name:="tsql_reverse", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class FnReverse : Inherits TsqlFunction
    Protected Overrides Function Run(ByVal a As Object()) As Object
        If a(0) Is Nothing Then Return Nothing
        Return New String(SqlType.ToText(a(0)).Reverse().ToArray())
    End Function
End Class

<SqliteFunction(Name:="tsql_str", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Public Class FnStr : Inherits TsqlFunction
    Protected Overrides Function Run(ByVal a As Object()) As Object
        If a(0) Is Nothing Then Return Nothing
        Dim len = If(a.Length > 1, CInt(SqlType.ToLong(a(1))), 10)
        Dim dec = If(a.Length > 2, CInt(SqlType.ToLong(a(2))), 0)
        Dim s = Math.Round(SqlType.ToDouble(a(0)), dec).ToString("F" & dec, CultureInfo.InvariantCulture)
        Return If(s.Length > len, New String("*"c, len), s.PadLeft(len))
    End Function
End Class

<SqliteFunction(Name:="tsql_datalength", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class FnDataLength : Inherits TsqlFunction
    Protected Overrides Function Run(ByVal a As Object()) As Object
        If a(0) Is Nothing Then Return Nothing
        If TypeOf a(0) Is Byte() Then Return CLng(CType(a(0), Byte()).Length)
        ' Every string counts two bytes per character, as nvarchar does, so a varchar value
        ' measures twice its SQL Server size.
        If TypeOf a(0) Is String Then Return CLng(CStr(a(0)).Length * 2)
        ' Every integer counts 4 bytes here, while SQL Server gives 8 for a bigint.
        Return If(TypeOf a(0) Is Double, 8L, 4L)
    End Function
End Class

<SqliteFunction(Name:="tsql_square", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class FnSquare : Inherits TsqlFunction
    Protected Overrides Function Run(ByVal a As Object()) As Object
        If a(0) Is Nothing Then Return Nothing
        Return SqlType.ToDouble(a(0)) * SqlType.ToDouble(a(0))
    End Function
End Class

<SqliteFunction(Name:="tsql_db_id", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Public Class FnDbId : Inherits TsqlFunction
    Protected Overrides Function Run(ByVal a As Object()) As Object
        Dim name = If(a.Length > 0 AndAlso a(0) IsNot Nothing, SqlType.ToText(a(0)), Session.Current.Database)
        Dim i = Store.Instance.Names().FindIndex(Function(n) n.Equals(name, StringComparison.OrdinalIgnoreCase))
        Return If(i < 0, Nothing, CObj(CLng(i + 1)))
    End Function
End Class

<SqliteFunction(Name:="tsql_db_name", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class FnDbName : Inherits TsqlFunction
    Protected Overrides Function Run(ByVal a As Object()) As Object
        Dim names = Store.Instance.Names()
        Dim i = CInt(SqlType.ToLong(a(0))) - 1
        Return If(i >= 0 AndAlso i < names.Count, names(i), Nothing)
    End Function
End Class

<SqliteFunction(Name:="tsql_objname", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class FnObjName : Inherits TsqlFunction
    ' the object name in OBJECT_ID('[dbo].[x]'): no brackets, database or schema
    Protected Overrides Function Run(ByVal a As Object()) As Object
        If a(0) Is Nothing Then Return Nothing
        Return Translator.ObjectName(SqlType.ToText(a(0)))
    End Function
End Class

<SqliteFunction(Name:="tsql_udf", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Public Class FnUserFunction : Inherits TsqlFunction
    ' dbo.name(args): runs the scalar function's T-SQL body in the calling session
    Protected Overrides Function Run(ByVal a As Object()) As Object
        Return Session.Current.CallFunction(CStr(a(0)), a.Skip(1).ToArray())
    End Function
End Class
