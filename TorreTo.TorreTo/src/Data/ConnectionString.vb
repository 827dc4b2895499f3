Imports System.Globalization

Namespace Data
''' <summary>
''' Classe de base pour la construction des chaînes de connexion
''' Exemple d'implémentation voir SQLConnectionString ou AccessConnectionString
''' </summary>
''' <remarks></remarks>
Public MustInherit Class ConnectionString
    ''' <summary>
    ''' Keys here are the names after lowercasing and synonym lookup. Values are the raw strings
    ''' from Parse or SetValue.
    ''' </summary>
    Private _parsetable As Hashtable

    ''' <summary>
    ''' Méthode virtuelle: implémentée dans chaque classe fille
    ''' Verifie que les paramètres d'une chaine de connexion sont valides
    ''' Cette méthode est appelée via la méthode SetValue
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public MustOverride Function ValidateParse() As Boolean
    ''' <summary>
    ''' Permet de réaliser un traitement supplémentaire, notamment concernat l'indicateur de réseau
    ''' </summary>
    ''' <remarks></remarks>
    Public MustOverride Sub CheckSetNetwork()
    ''' <summary>
    ''' Tableau des correspondances synonymes de clé de connexion
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public MustOverride Function GetParseSynonyms() As Hashtable

    ''' <summary>
    ''' Initialisation de base
    ''' </summary>
    ''' <remarks></remarks>
    Sub New()
        _parsetable = New Hashtable
    End Sub

    ''' <summary>
    ''' Construction par défaut a partir d'une chaine de connexion
    ''' </summary>
    ''' <param name="ConnString"></param>
    ''' <remarks></remarks>
    Sub New(ByVal ConnString As String)
        ' This constructor does not call Sub New(); Parse creates the table itself. Parse runs
        ' during base construction, before the subclass constructor body, so GetParseSynonyms must
        ' not depend on state set there.
        Parse(ConnString)
    End Sub
    ''' <summary>
    ''' Collection des clé/valeur de la chaine de connexion parsée
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ParsedValues() As Hashtable
        Get
            Return _parsetable
        End Get
    End Property
    ''' <summary>
    ''' Parse la chaine de connexion paramètrée dans la classe
    ''' </summary>
    ''' <param name="ConnectionString"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Parse(ByVal ConnectionString As String) As Boolean
        Try
            ' Splitting is on every ";" with no quoting, so a value that contains ";" is cut in
            ' two.
            Dim connarray As String() = Split(ConnectionString, ";")
            Dim connpair As String
            Dim connvalue As String() = Nothing
            If Not _parsetable Is Nothing Then
                ' Parse replaces the whole table, so values added earlier through SetValue are
                ' lost.
                _parsetable.Clear()
            Else
                _parsetable = New Hashtable
            End If
            For Each connpair In connarray
                ' A limit of 2 keeps any further "=" in the value. For example, "Password=a=b"
                ' gives the value "a=b".
                connvalue = connpair.Split(New String() {"="}, 2, StringSplitOptions.None)
                If connvalue.Length > 1 Then
                    ' Pairs with an empty key or an empty value are dropped, such as "Database=".
                    ' Text without "=" is skipped too.
                    If connvalue(0) <> "" And connvalue(1) <> "" Then
                        ' A keyword missing from the synonym table looks up as Nothing, and
                        ' Hashtable rejects a Nothing key. Parse then stops, keeps the pairs read
                        ' so far and returns False. A repeated keyword overwrites the earlier
                        ' value.
                        If Not _parsetable.Contains(KeywordLookup(connvalue(0).Trim.ToLowerInvariant)) Then
                            _parsetable.Add(KeywordLookup(connvalue(0).Trim.ToLowerInvariant), connvalue(1))
                        Else
                            _parsetable.Item(KeywordLookup(connvalue(0).Trim.ToLowerInvariant)) = connvalue(1)
                        End If
                    End If
                Else

                End If
            Next
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing for an unknown keyword. Returns "" if GetParseSynonyms throws or returns
    ''' Nothing.
    ''' </summary>
    Private Function KeywordLookup(ByVal keyname As String) As String
        Dim svalue As String = ""
        Try
            Dim sTable As Hashtable = GetParseSynonyms()
            svalue = sTable(keyname)
        Catch ex As Exception

        End Try
        Return svalue
    End Function
    ''' <summary>
    ''' Renvoi la valeur (boolean) d'une clé de connexion
    ''' </summary>
    ''' <param name="keyname"></param>
    ''' <param name="defaultvalue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckConvertToBoolean(ByVal keyname As String, ByVal defaultvalue As Boolean) As Boolean
        ' Hashtable.Item returns Nothing for a missing key instead of throwing, so reading before
        ' the ContainsKey check is harmless.
        Dim dvalue As Object = _parsetable.Item(keyname)
        If (Not _parsetable.ContainsKey(keyname) OrElse dvalue Is Nothing) Then
            Return defaultvalue
        ElseIf (TypeOf dvalue Is String) Then
            Return CheckConvertToBooleanInternal(keyname, DirectCast(dvalue, String))
        Else
            ' A non-string value, which can only be put in through ParsedValues, is converted
            ' implicitly. A value that cannot convert throws.
            Return dvalue
        End If
    End Function
    ''' <summary>
    ''' Vérifie la valeur boolean d'une clé
    ''' </summary>
    ''' <param name="keyname"></param>
    ''' <param name="svalue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckConvertToBooleanInternal(ByVal keyname As String, ByVal svalue As String) As Boolean

        ' The exact text is tried first. The trimmed text is tried only if that fails, so " yes "
        ' gives True. Any other text, such as "1", gives False.
        If (CompareInsensitiveInvariant(svalue, "true") OrElse CompareInsensitiveInvariant(svalue, "yes")) Then
            Return True
        End If
        If (False = CompareInsensitiveInvariant(svalue, "false") AndAlso False = CompareInsensitiveInvariant(svalue, "no")) Then
            Dim str As String = svalue.Trim
            If (CompareInsensitiveInvariant(str, "true") OrElse CompareInsensitiveInvariant(str, "yes")) Then
                Return True
            ElseIf (CompareInsensitiveInvariant(str, "false") OrElse CompareInsensitiveInvariant(str, "no")) Then
                Return False
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Renvoi la valeur (32bits integer) d'une clé de connexion
    ''' </summary>
    ''' <param name="keyname"></param>
    ''' <param name="defaultvalue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckConvertToInt32(ByVal keyname As String, ByVal defaultvalue As Integer) As Integer
        Dim dvalue As Object = _parsetable.Item(keyname)
        If (Not _parsetable.ContainsKey(keyname) OrElse dvalue Is Nothing) Then
            Return defaultvalue
        ElseIf (TypeOf dvalue Is String) Then
            Try
                ' A non-numeric or out-of-range text, such as "3000000000", falls back to
                ' defaultvalue.
                Return Convert.ToInt32(DirectCast(dvalue, String))
            Catch ex As Exception
                Return defaultvalue
            End Try
        Else
            Return dvalue
        End If
    End Function
    ''' <summary>
    ''' Renvoi la valeur (string) d'une clé de connexion
    ''' </summary>
    ''' <param name="keyname"></param>
    ''' <param name="defaultValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckConvertToString(ByVal keyname As String, ByVal defaultValue As String) As String
        Dim str As String = Nothing
        If _parsetable.ContainsKey(keyname) Then
            str = _parsetable.Item(keyname)
        End If
        If Nothing Is str Then
            Return defaultValue
        Else
            Return str
        End If
    End Function
    ''' <summary>
    ''' Comparaison de chaine insensible à la casse
    ''' </summary>
    ''' <param name="strvalue"></param>
    ''' <param name="strconst"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CompareInsensitiveInvariant(ByVal strvalue As String, ByVal strconst As String) As Boolean
        Return (0 = CultureInfo.InvariantCulture.CompareInfo.Compare(strvalue, strconst, CompareOptions.IgnoreCase))
    End Function
    ''' <summary>
    ''' Modification d'une clé de connexion
    ''' Si la clé n'existe pas elle sera créée
    ''' </summary>
    ''' <param name="Key"></param>
    ''' <param name="Value"></param>
    ''' <remarks></remarks>
    Public Sub SetValue(ByVal Key As String, ByVal Value As String)
        ' Key is stored as given, with no lowercasing or synonym lookup. It must already be in the
        ' form the lookup produces, or it sits beside the parsed key.
        If _parsetable.Contains(Key) Then
            _parsetable.Item(Key) = Value
        Else
            _parsetable.Add(Key, Value)
        End If
        ' The value stays stored whatever ValidateParse returns.
        ValidateParse()
    End Sub
    ''' <summary>
    ''' Transforme en string la chaine parsée
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String
        Dim cmd As New Text.StringBuilder
        ' Hashtable order is unspecified, so pairs may come out in a different order than they
        ' were parsed. Empty values are omitted, and every pair ends with ";".
        For Each k As Object In _parsetable.Keys
            If CStr(_parsetable.Item(k)) <> "" Then
                cmd.Append(CStr(k) & "=" & CStr(_parsetable.Item(k)) & ";")
            End If
        Next
        Return cmd.ToString
    End Function

End Class
End Namespace
