' Keeps a set of OrgRight objects in a Collection keyed by the text each was parsed from, and
' converts the set to and from a semicolon-separated string. Setting RightsString builds a new
' collection and only then swaps it in.
Imports System.Text

Public Class OrgRights

#Region "Properties"
    Private _rights As New Collection
    Public Property Rights() As Collection
        Get
            Return _rights
        End Get
        Set(ByVal Value As Collection)
            _rights = Value
        End Set
    End Property
#End Region

#Region "Constructors"
    Sub New()
        MyBase.New()
    End Sub
    Sub New(ByVal RightsString As String)
        MyBase.New()
        Me.RightsString = RightsString
    End Sub
#End Region

#Region "String conversions"
    Public Property RightsString() As String
        Get
            Dim sb As New StringBuilder
            Dim bFirst As Boolean = True
            For Each r As OrgRight In Me.Rights
                If Not bFirst Then
                    sb.Append(";")
                End If
                bFirst = False
                sb.Append(r.RightString)
            Next
            Return sb.ToString()
        End Get
        Set(ByVal RightsString As String)
            Dim mycoll As New Collection
            RightsString = Trim(RightsString)
            If RightsString = "" Then
                Me.Rights = mycoll
                Exit Property
            End If
            ' Parts that fail to parse, such as the empty piece after a trailing semicolon, are
            ' dropped because AddRight returns False for them, and so are repeats of the same
            ' text; auth and -3:0:0 are different keys, so both stay.
            Dim rs() As String = RightsString.Split(";")
            For Each rsString As String In rs
                Me.AddRight(rsString, mycoll)
            Next
            Me.Rights = mycoll
        End Set
    End Property
#End Region

#Region "Actions"
    Function AddRight(ByVal RightString As String, Optional ByVal RightsColl As Collection = Nothing) As Boolean
        Try
            If IsNothing(RightsColl) Then
                RightsColl = Me.Rights
            End If
            RightsColl.Add(New OrgRight(RightString), RightString)
            Return True
        Catch ex As Exception
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Removes by the key text used when adding; it returns False whether or not anything was
    ''' removed.
    ''' </summary>
    Function RemoveRight(ByVal RightString As String) As Boolean
        Try
            Me.Rights.Remove(RightString)
        Catch ex As Exception

        End Try
        Return False
    End Function
#End Region

End Class
