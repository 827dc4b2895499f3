Imports System.ComponentModel
Imports TorreTo.Data
Imports TorreTo.Data.DataDefinitions
Imports System.Data.SqlClient

#Region " SettingObject "
''' <summary>
''' Extends the TimestampedObject class by adding a number. 
''' </summary>
Public Class SettingObject
    Inherits TimestampedObject
#Region " Member Variables "

    ''' <summary>
    ''' value of the Number property
    ''' </summary>
    Private m_Number As Integer = 0

#End Region

#Region " Frequently-used Properties "
    ''' <summary>
    ''' Object number for sorting.
    ''' </summary>
    <Category("Default"), _
       Browsable(True), _
      Description("Object number")> _
    Public Property Number() As Integer
        Get
            Return m_Number
        End Get
        Set(ByVal Value As Integer)
            m_Number = Value
        End Set
    End Property

#End Region


#Region " UniqueObject Based Constructors "

    ''' <summary>
    ''' Constructor. Creates a new, empty object.
    ''' </summary>
    Public Sub New()
        ' Number stays 0 until it is set.
        MyBase.New()
    End Sub


    ''' <summary>
    ''' Creates a new, empty object.
    ''' </summary>
    ''' <param name="ObjectNumber">Object number for sorting</param>
    Public Sub New(ByVal ObjectNumber As Integer)
        MyBase.New()

        ' Nothing here checks Number for uniqueness.
        m_Number = ObjectNumber
    End Sub


    ''' <summary>
    ''' Constructor. Creates a new object and sets the CreatedBy, CreatedDate,
    ''' ModifiedBy, and ModifiedDate based on supplied parameters.
    ''' </summary>
    ''' <param name="ObjectTimestamp">Timestamp object that contains
    ''' timestamp values for an object. For an existing object (loaded
    ''' from the datasource), the values for this source object will be
    ''' latest data/user info for cerating and modifying the object in 
    ''' this object (on the datasource). </param>
    Public Sub New(ByVal ObjectNumber As Integer, ByVal ObjectTimestamp As Timestamp)
        ' The Timestamp handling is left to the TimestampedObject constructor.
        MyBase.New(ObjectTimestamp)

        m_Number = ObjectNumber


    End Sub

    ''' <summary>
    ''' Copies a source object's member variables/properties to this object.
    ''' </summary>
    Overloads Sub Copy(ByVal SourceObject As SettingObject, Optional ByVal CopyAll As Boolean = True)
        ' Base fields are copied first. A Nothing source leaves Number unchanged.
        MyBase.Copy(SourceObject, CopyAll)

        If Not SourceObject Is Nothing Then
            Number = SourceObject.Number
        End If
    End Sub
#End Region


#Region " UniqueObject Overrides "

    ''' <summary>
    ''' Creates a string containing the values of the object's member variables.
    ''' </summary>
    ''' <param name="Indent">The number of positions to indent the display of the member variable values.</param>
    ''' <returns>A string containing the values of the object's member variables.</returns>
    Overrides Function DumpObject(Optional ByVal Indent As Integer = 0) As String
        Dim sb As New System.Text.StringBuilder
        Dim szIndent As String = String.Empty

        If Indent > 0 Then
            ' PadLeft on an empty string yields Indent spaces, so Indent 2 gives two spaces.
            szIndent = szIndent.PadLeft(Indent)
        End If

        ' Unlike NumberedObject, Number is written before the base fields, so it heads this
        ' object's dump.
        sb.AppendLine(szIndent & "Number: " & Number.ToString)
        sb.Append(MyBase.DumpObject(Indent))


        Return sb.ToString

    End Function
#End Region

End Class
#End Region
