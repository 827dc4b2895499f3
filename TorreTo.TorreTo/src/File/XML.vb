' Wraps one XML document that lives either in memory, parsed once from a string given to the
' constructor, or in a file that each method loads fresh. When Encrypted is set, the file holds
' Base64 of the XML text in the system default encoding, so the flag must match the file's format
' before any read or edit. The editing methods all follow the same steps: get the document, find
' the first node matching an XPath, change it, and save back only in file mode. In memory mode the
' edits stay in m_xDoc.
Imports System.Xml

Namespace File
Public Class XML
    Implements IDisposable

#Region " Properties "
    Private m_FileName As String = ""
    Private m_xDoc As XmlDocument = Nothing
    Private m_Encrypted As Boolean = False
    Public Property Encrypted() As Boolean
        Get
            Return m_Encrypted
        End Get
        Set(ByVal Value As Boolean)
            m_Encrypted = Value
        End Set
    End Property
#End Region

#Region " Constructor & Destructor "
    ''' <summary>
    ''' A non-empty FileName selects file mode and loads nothing yet. Otherwise the XML string is
    ''' parsed now, and an empty or malformed string makes LoadXml throw.
    ''' </summary>
    Public Sub New(Optional ByVal FileName As String = "", Optional ByVal XML As String = "")
        If FileName <> "" Then
            m_FileName = FileName
        Else
            m_xDoc = New XmlDocument
            m_xDoc.LoadXml(XML)
        End If
    End Sub
#End Region

#Region " Read & Write "
    ''' <summary>
    ''' In memory mode this returns the held instance itself, so a caller's edits change this
    ''' object's state. In file mode it returns a fresh copy, or Nothing if the file is missing or
    ''' its Base64 or XML is bad.
    ''' </summary>
    Public Function Read() As XmlDocument
        If m_xDoc Is Nothing Then
            Try
                Dim xDoc As New XmlDocument

                If Not Encrypted Then
                    xDoc.Load(m_FileName)
                Else
                    xDoc.LoadXml(System.Text.Encoding.Default.GetString(Convert.FromBase64String(System.IO.File.ReadAllText(m_FileName))))
                End If

                Return xDoc
            Catch ex As Exception
                Return Nothing
            End Try
        Else
            Return m_xDoc
        End If
    End Function

    ''' <summary>
    ''' Saves the given document to m_FileName without touching m_xDoc. With no file name the save
    ''' throws and the method returns False.
    ''' </summary>
    Public Function Write(ByVal XML As XmlDocument) As Boolean
        Try
            If Not Encrypted Then
                XML.Save(m_FileName)
            Else
                System.IO.File.WriteAllText(m_FileName, System.Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(XML.OuterXml)))
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns only the first match. A bad XPath or a failed load yields Nothing instead of an
    ''' exception.
    ''' </summary>
    Public Function XPathQuery(ByVal Query As String) As XmlNode
        Dim xDoc As XmlDocument
        Try
            If m_xDoc Is Nothing Then
                xDoc = New XmlDocument

                If Not Encrypted Then
                    xDoc.Load(m_FileName)
                Else
                    xDoc.LoadXml(System.Text.Encoding.Default.GetString(Convert.FromBase64String(System.IO.File.ReadAllText(m_FileName))))
                End If
            Else
                xDoc = m_xDoc
            End If

            Return xDoc.SelectSingleNode(Query)
        Catch ex As Exception
            Return Nothing
        Finally
            If m_xDoc Is Nothing Then xDoc = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loading errors are not caught here. DefaultValue covers only a missing node: if the node
    ''' exists but lacks the Key attribute, GetNamedItem returns Nothing and reading Value throws.
    ''' </summary>
    Public Function GetConfigValue(ByVal XPath As String, ByVal Key As String, Optional ByVal DefaultValue As String = "") As String
        Dim Value As String = ""

        Dim xDoc As XmlDocument
        If m_xDoc Is Nothing Then
            xDoc = New XmlDocument
            If Not Encrypted Then
                xDoc.Load(m_FileName)
            Else
                xDoc.LoadXml(System.Text.Encoding.Default.GetString(Convert.FromBase64String(System.IO.File.ReadAllText(m_FileName))))
            End If
        Else
            xDoc = m_xDoc
        End If

        If xDoc.SelectSingleNode(XPath) IsNot Nothing Then
            Value = xDoc.SelectSingleNode(XPath).Attributes.GetNamedItem(Key).Value
        Else
            Value = DefaultValue
        End If

        If m_xDoc Is Nothing Then xDoc = Nothing

        Return Value
    End Function

    ''' <summary>
    ''' Only changes an attribute that already exists; CreateAttribute adds new ones.
    ''' </summary>
    Public Function SetConfigValue(ByVal XPath As String, ByVal Key As String, ByVal Value As String) As Boolean
        Dim xDoc As XmlDocument
        If m_xDoc Is Nothing Then
            xDoc = New XmlDocument
            If Not Encrypted Then
                xDoc.Load(m_FileName)
            Else
                xDoc.LoadXml(System.Text.Encoding.Default.GetString(Convert.FromBase64String(System.IO.File.ReadAllText(m_FileName))))
            End If
        Else
            xDoc = m_xDoc
        End If

        If xDoc.SelectSingleNode(XPath) Is Nothing Then
            'XPath Does Not Exist Fail/Return.
            Return False
        End If

        Dim xWorking As XmlNode = xDoc.SelectSingleNode(XPath)
        xWorking.Attributes.GetNamedItem(Key).Value = Value
        xWorking = Nothing

        ' This condition holds only in file mode, so in-memory edits are never written to disk.
        If (m_xDoc Is Nothing) And (m_FileName <> "") Then
            If Not Encrypted Then
                xDoc.Save(m_FileName)
            Else
                System.IO.File.WriteAllText(m_FileName, System.Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(xDoc.OuterXml)))
            End If

            xDoc = Nothing
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns False without saving when the XPath matches nothing.
    ''' </summary>
    Public Function AppendNode(ByVal XPath As String, ByVal InnerXML As String) As Boolean
        Dim xDoc As XmlDocument
        If m_xDoc Is Nothing Then
            xDoc = New XmlDocument
            If Not Encrypted Then
                xDoc.Load(m_FileName)
            Else
                xDoc.LoadXml(System.Text.Encoding.Default.GetString(Convert.FromBase64String(System.IO.File.ReadAllText(m_FileName))))
            End If
        Else
            xDoc = m_xDoc
        End If

        If xDoc.SelectSingleNode(XPath) Is Nothing Then
            'XPath Does Not Exist Fail/Return.
            Return False
        End If

        Dim xWorking As XmlNode = xDoc.SelectSingleNode(XPath)
        ' The node's content is rebuilt from text, so InnerXML must be a well-formed fragment.
        ' Existing children are replaced by newly parsed copies, and any XmlNode references held
        ' to the old ones no longer belong to the document.
        xWorking.InnerXml = xWorking.InnerXml + InnerXML

        If (m_xDoc Is Nothing) And (m_FileName <> "") Then
            If Not Encrypted Then
                xDoc.Save(m_FileName)
            Else
                System.IO.File.WriteAllText(m_FileName, System.Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(xDoc.OuterXml)))
            End If

            xDoc = Nothing
        End If

        Return True
    End Function

    ''' <summary>
    ''' Section is the new element's name and Parent is an XPath. There is no duplicate check, so
    ''' calling this twice adds two sibling elements.
    ''' </summary>
    Public Function CreateXPath(ByVal Section As String, ByVal Parent As String, Optional ByVal DefaultAttribute As String = "", Optional ByVal DefaultAttributeValue As String = "") As Boolean
        Dim xDoc As XmlDocument
        If m_xDoc Is Nothing Then
            xDoc = New XmlDocument
            If Not Encrypted Then
                xDoc.Load(m_FileName)
            Else
                xDoc.LoadXml(System.Text.Encoding.Default.GetString(Convert.FromBase64String(System.IO.File.ReadAllText(m_FileName))))
            End If
        Else
            xDoc = m_xDoc
        End If

        Dim xNewNode As XmlNode
        ' When Parent matches nothing, the element goes under the document's root. For example, a
        ' missing "/config/db" puts the new element directly under "config".
        If xDoc.SelectSingleNode(Parent) Is Nothing Then
            xNewNode = xDoc.DocumentElement.AppendChild(xDoc.CreateNode(XmlNodeType.Element, Section, ""))
        Else
            xNewNode = xDoc.SelectSingleNode(Parent).AppendChild(xDoc.CreateNode(XmlNodeType.Element, Section, ""))
        End If

        ' The attribute is set on the element just added, wherever it went.
        If DefaultAttribute <> "" Then
            xNewNode.Attributes.Append(xDoc.CreateAttribute(DefaultAttribute))
            xNewNode.Attributes.GetNamedItem(DefaultAttribute).Value = DefaultAttributeValue
        End If

        If (m_xDoc Is Nothing) And (m_FileName <> "") Then
            If Not Encrypted Then
                xDoc.Save(m_FileName)
            Else
                System.IO.File.WriteAllText(m_FileName, System.Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(xDoc.OuterXml)))
            End If

            xDoc = Nothing
        End If

        Return True
    End Function

    Public Function CreateAttribute(ByVal XPath As String, ByVal Key As String, ByVal Value As String) As Boolean
        Dim xDoc As XmlDocument
        If m_xDoc Is Nothing Then
            xDoc = New XmlDocument
            If Not Encrypted Then
                xDoc.Load(m_FileName)
            Else
                xDoc.LoadXml(System.Text.Encoding.Default.GetString(Convert.FromBase64String(System.IO.File.ReadAllText(m_FileName))))
            End If
        Else
            xDoc = m_xDoc
        End If

        If xDoc.SelectSingleNode(XPath) Is Nothing Then
            'XPath Does Not Exist Fail/Return.
            Return False
        End If

        ' Appending an attribute with a name already present replaces the old one, so this also
        ' works as an upsert.
        xDoc.SelectSingleNode(XPath).Attributes.Append(xDoc.CreateAttribute(Key))
        xDoc.SelectSingleNode(XPath).Attributes.GetNamedItem(Key).Value = Value

        If (m_xDoc Is Nothing) And (m_FileName <> "") Then
            If Not Encrypted Then
                xDoc.Save(m_FileName)
            Else
                System.IO.File.WriteAllText(m_FileName, System.Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(xDoc.OuterXml)))
            End If

            xDoc = Nothing
        End If

        Return True
    End Function

    Public Function DeleteXPath(ByVal XPath As String) As Boolean
        Dim xDoc As XmlDocument
        If m_xDoc Is Nothing Then
            xDoc = New XmlDocument
            If Not Encrypted Then
                xDoc.Load(m_FileName)
            Else
                xDoc.LoadXml(System.Text.Encoding.Default.GetString(Convert.FromBase64String(System.IO.File.ReadAllText(m_FileName))))
            End If
        Else
            xDoc = m_xDoc
        End If

        If xDoc.SelectSingleNode(XPath) Is Nothing Then
            'XPath Does Not Exist Fail/Return.
            Return False
        End If

        ' Only the first matching node is removed; further matches stay.
        xDoc.SelectSingleNode(XPath).ParentNode.RemoveChild(xDoc.SelectSingleNode(XPath))

        If (m_xDoc Is Nothing) And (m_FileName <> "") Then
            If Not Encrypted Then
                xDoc.Save(m_FileName)
            Else
                System.IO.File.WriteAllText(m_FileName, System.Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(xDoc.OuterXml)))
            End If

            xDoc = Nothing
        End If

        Return True
    End Function

    ''' <summary>
    ''' Gives the file name in file mode and the full XML text in memory mode.
    ''' </summary>
    Public Overrides Function ToString() As String
        If m_xDoc Is Nothing Then
            Return m_FileName
        Else
            Return m_xDoc.OuterXml
        End If
    End Function
#End Region

#Region " Create & Modify XML Files "
    ''' <summary>
    ''' A text node's OuterXml is its escaped form, so markup characters are turned into entities:
    ''' "a&lt;b&amp;c" becomes "a&amp;lt;b&amp;amp;c".
    ''' </summary>
    Public Shared Function MakeSafeXML(ByVal StrXML As String) As String
        Dim xDoc As New XmlDocument

        Dim xTextNode As XmlNode = xDoc.CreateTextNode(StrXML)
        MakeSafeXML = xTextNode.OuterXml
        xTextNode = Nothing
        xDoc = Nothing
    End Function

    ''' <summary>
    ''' Builds a declaration plus an empty root element and overwrites m_FileName in the chosen
    ''' format. m_xDoc is left as it was, so an in-memory instance keeps its own document.
    ''' </summary>
    Public Function Create(ByVal Root As String) As Boolean
        Dim xDoc As New XmlDocument()
        xDoc.AppendChild(xDoc.CreateXmlDeclaration("1.0", "utf-8", ""))
        xDoc.AppendChild(xDoc.CreateNode(XmlNodeType.Element, "", Root, ""))

        If Not Encrypted Then
            xDoc.Save(m_FileName)
        Else
            System.IO.File.WriteAllText(m_FileName, System.Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(xDoc.OuterXml)))
        End If

        Return True
    End Function
#End Region

#Region " IDisposable Support "
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' No resources are held; the flag only records that Dispose ran.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
End Namespace
