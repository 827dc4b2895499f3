Imports System.ComponentModel
Imports TorreTo.Data
Imports TorreTo.Data.DataDefinitions

#Region " NumberedObject "
''' <summary>
''' Extends the SystemObject by adding a number field and related methods.
''' </summary>
Public Class NumberedObject
    Inherits SystemObject
#Region " Member Variables "
    Private m_Number As Integer

#End Region


#Region " Properties "
    ''' <summary>
    ''' Sets or returns the number of the object. The number is supposed to be unique within the system
    ''' </summary>
    <Category("Default"), _
       Browsable(True), _
       Description("Number")> _
      Public Property Number() As Integer
        Get
            Return m_Number
        End Get
        Set(ByVal Value As Integer)
            m_Number = Value
        End Set
    End Property

#End Region

#Region " Public Methods "
    ''' <summary>
    ''' Constructor. Creates a new object
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' Zero until assigned. The uniqueness the property summary asks for is not enforced in
        ' this class.
        m_Number = 0
    End Sub

    ''' <summary>
    ''' Constructor. Loads an object from the DB based on object Guid
    ''' </summary>
    Public Sub New(ByVal UniqueID As Guid)
        ' This reaches the NamedTimestampedObject constructor, which calls Load(False) before the
        ' rest of this body runs.
        MyBase.New(UniqueID)

        m_Number = 0
    End Sub

    ''' <summary>
    ''' Constructor. Creates a new object with the specified name and number
    ''' </summary>
    Public Sub New(ByVal ObjectName As String, ByVal ObjectNumber As Integer)
        MyBase.New(ObjectName)
        m_Number = 0
        m_Number = ObjectNumber
    End Sub

    ''' <summary>
    ''' Copies a source object's member variables/properties to this object.
    ''' </summary>
    Overloads Sub Copy(ByVal SourceObject As NumberedObject, _
                       Optional ByVal CopyAll As Boolean = True)
        ' Base fields are copied before Number. A Nothing source leaves Number unchanged.
        MyBase.Copy(SourceObject, CopyAll)

        If SourceObject IsNot Nothing Then
            Number = SourceObject.Number
        End If
    End Sub

    ''' <summary>
    ''' Creates a string containing the values of the object's member variables.
    ''' </summary>
    ''' <param name="Indent">The number of positions to indent the display of the member variable values.</param>
    ''' <returns>A string containing the values of the object's member variables.</returns>
    Public Overrides Function DumpObject(Optional ByVal Indent As Integer = 0) As String
        Dim sb As New Global.System.Text.StringBuilder
        Dim szIndent As String = String.Empty

        If Indent > 0 Then
            ' PadLeft on an empty string yields Indent spaces, so Indent 4 gives four spaces. Zero
            ' or a negative value gives no indent.
            szIndent = szIndent.PadLeft(Indent)
        End If

        ' Base fields come first, and Number is the last line of the dump.
        sb.Append(MyBase.DumpObject(Indent))
        sb.AppendLine(szIndent & "Number: " & Number.ToString)

        Return sb.ToString
    End Function

#End Region

End Class

#End Region
