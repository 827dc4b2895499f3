' Extends XmlDataDocument with a late-bound helper layer that keeps a current node, loads and
' saves plain or encrypted XML, and reads and writes typed attributes. Most methods take a node
' argument in three forms: Nothing means the current node, which falls back to the root element, a
' String is an XPath resolved through GetNode, and any other value is used as the node itself.
' Mutating methods call StartUpdate first, which throws when CanUpdate is False and otherwise
' raises NeedsSave. The string LoadEx overload clears NeedsSave and the current node again. When
' IsCaseSensitive is False, paths, element names and attribute names are lowercased before use, so
' lookups then only match lowercase names.
Imports System.Xml

Imports System.Text

Public Class XMLDocumentEx
    Inherits XmlDataDocument


    ''' <summary>
    ''' Raised by StartUpdate before a change and cleared only by the string LoadEx overload or by
    ''' setting NeedsSave; saving does not clear it.
    ''' </summary>
    Private bNeedsSave As Boolean = False
    ''' <summary>
    ''' When False, StartUpdate throws, so mutators that call it raise an exception before changing
    ''' the tree.
    ''' </summary>
    Private bCanUpdate As Boolean = True


    ''' <summary>
    ''' Late-bound current node. Nothing means "use the root element", which CurrentNode substitutes
    ''' on demand. GetNodes reads this field directly rather than through CurrentNode.
    ''' </summary>
    Public currNode = Nothing
    Public DocLocation As String

    Public Function GetRootNode() As XmlElement
        Return DocumentElement
    End Function

    ''' <summary>
    ''' If DocumentElement is Nothing at this point, the current node stays unset and CurrentNode
    ''' falls back to the root later.
    ''' </summary>
    Public Sub New(ByVal DataSet As DataSet)
        MyBase.New(DataSet)
        SetCurrentNode(DocumentElement)
    End Sub

    ''' <summary>
    ''' InitialData containing "&lt;" anywhere is parsed as XML; any other non-empty value becomes
    ''' the name of a new root element, created in NameSpaceURI when given. For example,
    ''' New("Config") appends &lt;Config/&gt; to the empty document and makes it current, because no
    ''' parent resolves and AppendChildElement then appends to the document itself.
    ''' </summary>
    Public Sub New(Optional ByVal InitialData As String = "", Optional ByVal NameSpaceURI As String = "")
        MyBase.New()

        SetCurrentNode()

        If InitialData <> "" Then
            If InStr(InitialData, "<") >= 1 Then
                LoadEx(InitialData)
            Else
                AppendChildElement(Nothing, InitialData, NameSpaceURI, True)
            End If
        End If
    End Sub


    Private _caseSensitive As Boolean = True
    ''' <summary>
    ''' Changing this does not rewrite existing names; it only decides whether later arguments are
    ''' lowercased.
    ''' </summary>
    Public Property IsCaseSensitive() As Boolean
        Get
            Return _caseSensitive
        End Get
        Set(ByVal Value As Boolean)
            _caseSensitive = Value
        End Set
    End Property


    Public Property NeedsSave() As Boolean
        Get
            Return bNeedsSave
        End Get
        Set(ByVal Value As Boolean)
            bNeedsSave = Value
        End Set
    End Property

    Public Property CanUpdate() As Boolean
        Get
            Return bCanUpdate
        End Get
        Set(ByVal Value As Boolean)
            bCanUpdate = Value
        End Set
    End Property

    ''' <summary>
    ''' With updates disabled it passes the exception to Unexpected and throws it. Otherwise it
    ''' marks the document dirty before the change is tried, so NeedsSave can be True even when the
    ''' change then fails.
    ''' </summary>
    Private Sub StartUpdate()
        If Not bCanUpdate Then
            Dim ex As New Exception("Cannot set attribute on Read-Only document")
            Unexpected(ex)
            Throw ex
        Else
            NeedsSave = True
        End If
    End Sub

    ''' <summary>
    ''' Substitutes DocumentElement when no current node is set and stores it in currNode, so a
    ''' later replacement of the root is not followed automatically.
    ''' </summary>
    Public Function CurrentNode()
        If currNode Is Nothing Then currNode = DocumentElement
        Return currNode
    End Function

    ''' <summary>
    ''' A String is an XPath evaluated from the document node, so it must start at the root element,
    ''' as in "Cfg/Item". If it matches nothing, the current node becomes Nothing and falls back to
    ''' the root.
    ''' </summary>
    Public Sub SetCurrentNode(Optional ByVal Node = Nothing)
        Select Case TypeName(Node)
            Case "Nothing"
                currNode = Nothing
            Case "String"
                currNode = GetNode(, Node, False)
            Case Else
                currNode = Node
        End Select
    End Sub

    ''' <summary>
    ''' Any exception is swallowed and reported as False. Unlike the string overload, this one
    ''' leaves the current node and NeedsSave as they were.
    ''' </summary>
    Public Function LoadEx(ByVal inStream As System.IO.Stream, Optional ByVal Encryption As Object = Nothing) As Boolean
        Dim bSucceeded As Boolean = False

        Try

            If IsNothing(Encryption) Then
                Me.Load(inStream)
                DocLocation = ""
                bSucceeded = True

            Else
                ' Encryption is late-bound: Decrypt must write plaintext into memData and return
                ' its length. GetBuffer can be longer than the data written, so only the first len
                ' bytes are wrapped and loaded, unencrypted, through this same overload.
                Dim memData As New System.IO.MemoryStream
                Dim len As Integer = Encryption.Decrypt(inStream, memData)
                Dim stream As New System.IO.MemoryStream(memData.GetBuffer, 0, len)
                bSucceeded = LoadEx(stream)

                DataUtil.SafeClose(stream)

            End If

        Catch ex As Exception
            'this is expected
        End Try

        Return bSucceeded
    End Function

    ''' <summary>
    ''' Wraps the bytes in a MemoryStream and defers to the stream overload. DocLocation is cleared,
    ''' so a later SaveEx() without a file name has no stored path.
    ''' </summary>
    Public Function LoadEx(ByVal byteData() As Byte, Optional ByVal Encryption As Object = Nothing) As Boolean
        Dim bSucceeded As Boolean = False
        Try

            Dim ms As New System.IO.MemoryStream(byteData)
            bSucceeded = LoadEx(ms, Encryption)
            DataUtil.SafeClose(ms)
            DocLocation = ""

        Catch ex As Exception

        End Try

        Return bSucceeded
    End Function

    ''' <summary>
    ''' A "&lt;" anywhere in the argument means it is parsed as XML text. Otherwise it is a file
    ''' path or URL, and DocLocation records it so SaveEx() can write back. The text is trimmed
    ''' because LoadXml rejects anything before an XML declaration.
    ''' </summary>
    Public Function LoadEx(ByVal XMLorURL As String, Optional ByVal Encryption As Object = Nothing) As Boolean
        ' Starts True because the plain paths signal failure only by throwing; the encrypted path
        ' overwrites it with the stream overload's result.
        Dim bSucceeded As Boolean = True

        Try

            If InStr(XMLorURL, "<") >= 1 Then
                Me.LoadXml(Trim(XMLorURL))
            Else
                Dim FileName As String = XMLorURL
                If IsNothing(Encryption) Then
                    Me.Load(FileName)
                Else
                    Dim fs As New IO.FileStream(FileName, IO.FileMode.Open, IO.FileAccess.Read)
                    bSucceeded = LoadEx(fs, Encryption)
                    DataUtil.SafeClose(fs)
                End If
                DocLocation = XMLorURL
            End If

        Catch ex As Exception
            ' Returns before the current node and NeedsSave are reset.
            Return False
        End Try

        If ChildNodes.Count = 0 Then bSucceeded = False '<- This is in an effort to bullet-proof XML/Doc failures.

        ' Clearing the current node makes it fall back to the new root, and the freshly loaded
        ' document counts as unmodified.
        SetCurrentNode()
        NeedsSave = False
        Return bSucceeded
    End Function

    ''' <summary>
    ''' With Encryption, the whole document is serialized through GetBytes into a memory stream and
    ''' passed to the late-bound Encrypt(source, destination). Failures go to Unexpected and give
    ''' False.
    ''' </summary>
    Public Function SaveEx(ByVal outStream As System.IO.Stream, Optional ByVal Encryption As Object = Nothing) As Boolean
        Dim bSucceeded As Boolean = False
        Try
            If IsNothing(Encryption) Then
                Save(outStream)
            Else
                Encryption.Encrypt(New System.IO.MemoryStream(GetBytes), outStream)
            End If
            bSucceeded = True
        Catch ex As Exception
            Unexpected(ex)
        End Try

        Return bSucceeded
    End Function

    ''' <summary>
    ''' An empty FileName writes back to DocLocation, the path recorded by the string LoadEx
    ''' overload.
    ''' </summary>
    Public Function SaveEx(Optional ByVal FileName As String = "", Optional ByVal Encryption As Object = Nothing) As Boolean
        Dim bSucceeded As Boolean = False
        If FileName = "" Then FileName = DocLocation

        Try

            If IsNothing(Encryption) Then
                Me.Save(FileName)

            Else
                'save the raw data to an Outstream
                Dim fs As New System.IO.FileStream(FileName, System.IO.FileMode.Create, System.IO.FileAccess.Write)
                ' FileMode.Create truncates an existing file. The Finally closes the stream even
                ' when Encrypt throws, and the outer Catch then reports False.
                Try
                    Encryption.Encrypt(New System.IO.MemoryStream(GetBytes), fs)
                Finally
                    DataUtil.SafeClose(fs)
                End Try

            End If

            bSucceeded = True
        Catch ex As Exception
            Unexpected(ex)
        End Try
        Return bSucceeded
    End Function

    ''' <summary>
    ''' Resolves the node with GetNode, with ChildName taken relative to Node, and returns its
    ''' InnerText, or "" when nothing matches.
    ''' </summary>
    Public Function GetNodeText(Optional ByVal Node = Nothing, Optional ByVal ChildName = Nothing)
        Dim n = GetNode(Node, ChildName)
        If n Is Nothing Then
            Return ""
        Else
            Return GetValue(n)
        End If
    End Function

    ''' <summary>
    ''' Returns the node's own Value rather than InnerText, which is the text of an attribute or
    ''' text node; for an element node Value is Nothing. An unresolved node leaves the result ""
    ''' through On Error Resume Next.
    ''' </summary>
    Function GetText(Optional ByVal Node = Nothing) As String
        Dim n
        Select Case TypeName(Node)
            Case "Nothing"
                n = CurrentNode()
            Case "String"
                n = GetNode(, Node, False)
            Case Else
                n = Node
        End Select
        GetText = ""
        On Error Resume Next
        GetText = n.Value

    End Function

    ''' <summary>
    ''' Returns InnerText, the joined text of all descendants. A Nothing node or any other failure
    ''' jumps to L0 and gives "".
    ''' </summary>
    Public Function GetValue(Optional ByVal Node = Nothing) As String
        Dim n
        Select Case TypeName(Node)
            Case "Nothing"
                n = CurrentNode()
            Case "String"
                n = GetNode(, Node, False)
            Case Else
                n = Node
        End Select
        GetValue = ""
        On Error GoTo L0
        Return n.InnerText
L0:
        Return ""
    End Function

    ''' <summary>
    ''' Skips Nothing and empty values. The comparisons sit in Try blocks because comparing a
    ''' late-bound non-string with "" can throw. For a numeric 0, the comparison with "" fails to
    ''' convert, the error is ignored and the attribute is written as "0".
    ''' </summary>
    Public Sub SetAttributeNE(ByVal Node, ByVal AttributeName, ByVal varValue)
        Try
            If varValue Is Nothing Then Exit Sub
        Catch
        End Try
        Try
            If varValue = "" Then Exit Sub
        Catch
        End Try

        SetAttribute(Node, AttributeName, varValue)

    End Sub
    ''' <summary>
    ''' Skips Nothing and anything equal to "0" under late-bound comparison. Numeric 0, 0.0 and the
    ''' string "0" are skipped, while the string "00" is compared as text and written.
    ''' </summary>
    Public Sub SetAttributeNZ(ByVal Node, ByVal AttributeName, ByVal varValue)
        Try
            If varValue Is Nothing Then Exit Sub
        Catch
        End Try
        Try
            If varValue = "0" Then Exit Sub
        Catch
        End Try

        SetAttribute(Node, AttributeName, varValue)

    End Sub
    'Assigns the value to the specified attribute name in the specified Node. If Node is omitted, the
    'DocumentElement is used. If the attribute does not exist, one is created.
    Default Public Property Attribute(ByVal Node As XmlNode, ByVal AttributeName As String)
        Get
            ' A Nothing node reaches GetAttribute or SetAttribute as the current node, which is
            ' the root only while no other current node is set.
            Return GetAttribute(Node, AttributeName)
        End Get
        Set(ByVal Value)
            SetAttribute(Node, AttributeName, Value)
        End Set
    End Property

    ''' <summary>
    ''' Always targets the root element through the two-argument default property, whatever the
    ''' current node is.
    ''' </summary>
    Default Public Property Attribute(ByVal AttributeName As String)
        Get
            Return Me(GetRootNode, AttributeName)
        End Get

        Set(ByVal Value)
            Me(GetRootNode, AttributeName) = Value
        End Set

    End Property
    ''' <summary>
    ''' Writes CStr(Value), that is "True" or "False", which GetBoolAttribute reads back after
    ''' lowercasing.
    ''' </summary>
    Public Property BoolAttribute(ByVal Node As XmlNode, ByVal AttributeName As String) As Boolean
        Get
            Return GetBoolAttribute(Node, AttributeName)
        End Get
        Set(ByVal Value As Boolean)
            SetAttribute(Node, AttributeName, CStr(Value))
        End Set
    End Property

    Public Property BoolAttribute(ByVal AttributeName As String) As Boolean
        Get
            Return BoolAttribute(GetRootNode, AttributeName)
        End Get
        Set(ByVal Value As Boolean)
            BoolAttribute(GetRootNode, AttributeName) = Value
        End Set
    End Property

    ''' <summary>
    ''' A missing or non-numeric attribute reads as 0; the setter stores CStr of the value.
    ''' </summary>
    Public Property LongAttribute(ByVal Node As XmlNode, ByVal AttributeName As String) As Long
        Get
            Return GetLongAttribute(Node, AttributeName)
        End Get
        Set(ByVal Value As Long)
            SetAttribute(Node, AttributeName, Value)
        End Set
    End Property

    Public Property LongAttribute(ByVal AttributeName As String) As Long
        Get
            Return LongAttribute(GetRootNode, AttributeName)
        End Get
        Set(ByVal Value As Long)
            LongAttribute(GetRootNode, AttributeName) = Value
        End Set
    End Property


    Public Property DoubleAttribute(ByVal Node As XmlNode, ByVal AttributeName As String) As Double
        Get
            Return GetDblAttribute(Node, AttributeName)
        End Get
        Set(ByVal Value As Double)
            SetAttribute(Node, AttributeName, Value)
        End Set
    End Property

    Public Property DoubleAttribute(ByVal AttributeName As String) As Double
        Get
            Return DoubleAttribute(GetRootNode, AttributeName)
        End Get
        Set(ByVal Value As Double)
            DoubleAttribute(GetRootNode, AttributeName) = Value
        End Set
    End Property


    ''' <summary>
    ''' Written with CStr and parsed with CDate, both following the current culture. A missing
    ''' attribute reads as "", which CDate rejects, so the getter returns Nothing, the default Date.
    ''' </summary>
    Public Property DateAttribute(ByVal Node As XmlNode, ByVal AttributeName As String) As Date
        Get
            Try
                Return CDate(Me(Node, AttributeName))
            Catch
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As Date)
            SetAttribute(Node, AttributeName, Value)
        End Set
    End Property

    Public Property DateAttribute(ByVal AttributeName As String) As Date
        Get
            Return DateAttribute(GetRootNode, AttributeName)
        End Get
        Set(ByVal Value As Date)
            DateAttribute(GetRootNode, AttributeName) = Value
        End Set
    End Property


    ''' <summary>
    ''' In case-insensitive mode, both the node path and the attribute name are lowercased, so
    ''' SetAttribute(n, "Name", v) writes "name". An unresolved node leaves aNode as Nothing, and
    ''' the attribute access throws to the caller after StartUpdate has already set NeedsSave.
    ''' </summary>
    Public Sub SetAttribute(ByVal Node, ByVal AttributeName, ByVal varValue)
        StartUpdate()
        If IsCaseSensitive = False Then
            If TypeName(Node) = "String" Then Node = LCase(Node)
            If TypeName(AttributeName) = "String" Then AttributeName = LCase(AttributeName)
        End If
        Dim Attr, aNode
        Select Case TypeName(Node)
            Case "Nothing"
                aNode = CurrentNode()
            Case "String"
                aNode = GetNode(, Node, False)
            Case Else
                aNode = Node
        End Select

        Attr = aNode.Attributes.getNamedItem(AttributeName)
        ' A missing attribute is created and attached with setNamedItem, which returns the
        ' attached node here because nothing is replaced. The final assignment then covers both
        ' the new and the existing case.
        If Attr Is Nothing Then
            Attr = Me.CreateAttribute(AttributeName)
            Attr.Value = CStr(varValue)
            Attr = aNode.Attributes.setNamedItem(Attr)
        End If
        Attr.Value = CStr(varValue)
    End Sub
    ''' <summary>
    ''' Every error is suppressed, so a node path or attribute that does not exist leaves the
    ''' document unchanged without notice.
    ''' </summary>
    Public Sub RemoveAttribute(ByVal Node, ByVal AttributeName)
        On Error Resume Next
        StartUpdate()
        Dim Attr, aNode
        Select Case TypeName(Node)
            Case "Nothing"
                aNode = CurrentNode()
            Case "String"
                aNode = GetNode(, Node, False)
            Case Else
                aNode = Node
        End Select

        aNode.Attributes.removeNamedItem(AttributeName)

    End Sub
    ''' <summary>
    ''' Returns the attribute's string value, or "" when the node cannot be resolved or lacks the
    ''' attribute, because reading Value from a Nothing attribute jumps to L0.
    ''' </summary>
    Public Function GetAttribute(ByVal Node, ByVal AttributeName) As Object
        Dim Attr, aNode
        On Error GoTo L0

        If IsCaseSensitive = False Then
            If TypeName(Node) = "String" Then Node = LCase(Node)
            If TypeName(AttributeName) = "String" Then AttributeName = LCase(AttributeName)
        End If

        Select Case TypeName(Node)
            Case "Nothing"
                aNode = CurrentNode()
            Case "String"
                aNode = GetNode(, Node, False)
            Case Else
                aNode = Node
        End Select

        Attr = aNode.Attributes.getNamedItem(AttributeName)
        Return Attr.Value
L0:     Return ""
    End Function
    ''' <summary>
    ''' GetAttribute returns a string, which is lowercased and matched. "T", "True", "Y", "Yes", "1"
    ''' and "-1" give True; anything else, including "2" and "" for a missing attribute, gives
    ''' False.
    ''' </summary>
    Public Function GetBoolAttribute(Optional ByVal Node = Nothing, Optional ByVal AttributeName = "") As Boolean
        Dim tmpVar = GetAttribute(Node, AttributeName)
        Dim bVal As Boolean
        Dim ss

        On Error Resume Next
        bVal = False

        If TypeName(tmpVar) = "String" Then
            ss = LCase(tmpVar)
            If ss = "t" Or ss = "true" Or ss = "y" Or ss = "yes" Or ss = "1" Or ss = "-1" Then
                bVal = True
            Else
                bVal = False
            End If
        ElseIf TypeName(tmpVar) = "Integer" Or TypeName(tmpVar) = "Long" Then
            If tmpVar = 1 Or tmpVar = -1 Then
                bVal = True
            Else
                bVal = False
            End If

        Else
            bVal = CBool(tmpVar)
        End If

        GetBoolAttribute = bVal
    End Function

    ''' <summary>
    ''' Conversion failures, such as "" for a missing attribute or text outside the Long range,
    ''' leave 0 through On Error Resume Next.
    ''' </summary>
    Public Function GetLongAttribute(Optional ByVal Node = Nothing, Optional ByVal AttributeName = "") As Long

        Dim tmpVar = GetAttribute(Node, AttributeName)
        Dim lVal
        On Error Resume Next
        lVal = 0
        lVal = CLng(tmpVar)
        Return lVal

    End Function


    ''' <summary>
    ''' Works like GetLongAttribute but within CInt's 32-bit range: "3000000000" overflows, the
    ''' error is skipped, and 0 is returned.
    ''' </summary>
    Public Function GetIntAttribute(Optional ByVal Node = Nothing, Optional ByVal AttributeName = "") As Integer

        Dim tmpVar = GetAttribute(Node, AttributeName)
        Dim nVal
        On Error Resume Next
        nVal = 0
        nVal = CInt(tmpVar)
        Return nVal

    End Function
    ''' <summary>
    ''' Parses with CDbl; text that fails to convert gives 0.
    ''' </summary>
    Public Function GetDblAttribute(Optional ByVal Node = Nothing, Optional ByVal AttributeName = "") As Double

        Dim tmpVar = GetAttribute(Node, AttributeName)
        Dim dVal
        On Error Resume Next
        dVal = 0
        dVal = CDbl(tmpVar)
        Return dVal

    End Function

    ''' <summary>
    ''' OldElement defaults to the current node, and a String NewElement creates a new empty element
    ''' with that name. The new node takes the old node's place under its parent. Unless
    ''' bMakeCurrent is set, currNode keeps pointing at the detached old node when that node was
    ''' current.
    ''' </summary>
    Public Sub ReplaceElement(Optional ByVal NewElement As Object = Nothing, Optional ByVal OldElement As Object = Nothing, Optional ByVal bMakeCurrent As Boolean = False)
        Dim aNode, oNode, nNode

        StartUpdate()
        Select Case TypeName(OldElement)
            Case "Nothing"
                oNode = CurrentNode()
            Case "String"
                oNode = GetNode(, OldElement, False)
            Case Else
                oNode = OldElement
        End Select

        nNode = Nothing
        Select Case TypeName(NewElement)
            Case "Nothing"
            Case "String"
                nNode = Me.CreateElement(NewElement)
            Case Else
                nNode = NewElement
        End Select

        aNode = oNode.ParentNode
        aNode.replaceChild(nNode, oNode)

        If bMakeCurrent Then currNode = nNode

    End Sub

    ''' <summary>
    ''' Resolves the parent, where Nothing means the current node, then either reuses a given node
    ''' or creates an element named Node, inside NameSpaceURI when one is supplied. If no parent
    ''' resolves, as on an empty document, the element is appended to the document itself and
    ''' becomes the root.
    ''' </summary>
    Public Function AppendChildElement(ByVal ParentNode As Object, ByVal Node As Object, Optional ByVal NameSpaceURI As String = "", Optional ByVal bMakeCurrent As Boolean = False, Optional ByVal ID As String = "", Optional ByVal eValue As String = "") As XmlNode
        StartUpdate()

        If IsCaseSensitive = False Then
            If TypeName(ParentNode) = "String" Then ParentNode = LCase(ParentNode)
            If TypeName(Node) = "String" Then Node = LCase(Node)
        End If

        Dim pNode, aNode As XmlNode
        Select Case TypeName(ParentNode)
            Case "Nothing"
                pNode = CurrentNode()
            Case "String"
                pNode = GetNode(, ParentNode, False)
            Case Else
                pNode = ParentNode
        End Select

        aNode = Nothing

        Select Case TypeName(Node)
            Case "Nothing"
                Node = ""
            Case "String"
                aNode = Nothing
            Case Else
                aNode = Node
        End Select

        If aNode Is Nothing Then
            If NameSpaceURI <> "" Then
                aNode = Me.CreateNode("element", Node, NameSpaceURI)
            Else
                aNode = CreateElement(Node)
            End If
        End If

        If pNode Is Nothing Then
            Me.AppendChild(aNode)
        Else
            pNode.AppendChild(aNode)
        End If

        ' The first element appended while no current node is set becomes current, even without
        ' bMakeCurrent.
        If bMakeCurrent Or currNode Is Nothing Then currNode = aNode

        ' The ID attribute goes through SetAttribute, so in case-insensitive mode it is stored as
        ' "id".
        If ID <> "" Then SetAttribute(aNode, "ID", ID)

        ' Errors while setting the text are ignored, leaving the element attached but empty.
        Try
            If eValue <> "" Then aNode.InnerText = eValue
        Catch ex As Exception

        End Try

        Return aNode

    End Function

    ''' <summary>
    ''' If the removed node is the current node, currNode is cleared so CurrentNode falls back to
    ''' the root. Errors are suppressed, so a node without a parent is left alone.
    ''' </summary>
    Public Sub RemoveElement(ByVal Node As XmlNode)
        On Error Resume Next
        If IsNothing(Node) Then Exit Sub
        StartUpdate()
        Select Case Node
            Case currNode
                currNode = Nothing
        End Select
        Node.ParentNode.removeChild(Node)
    End Sub

    ''' <summary>
    ''' With both arguments, ChildName is an XPath evaluated from the document when Node is Nothing,
    ''' and otherwise relative to Node; a String Node is resolved first. With only Node, a String is
    ''' an XPath from the document and any other value is returned as is. For
    ''' &lt;Cfg&gt;&lt;Item/&gt;&lt;/Cfg&gt;, GetNode(,"Item") returns Nothing while
    ''' GetNode(,"Cfg/Item") finds the item. Bad XPath or an unresolved parent returns Nothing.
    ''' </summary>
    Public Function GetNode(Optional ByVal Node As Object = Nothing, Optional ByVal ChildName As Object = Nothing, Optional ByVal bCreateIfDoesntExist As Boolean = False) As XmlNode
        Dim sXPath As String = ""
        Dim aNode

        On Error GoTo L0

        ' Lowercasing the whole XPath also lowercases predicate values, so "Item[@Name='Foo']"
        ' becomes "item[@name='foo']".
        If IsCaseSensitive = False Then
            If TypeName(Node) = "String" Then Node = LCase(Node)
            If TypeName(ChildName) = "String" Then ChildName = LCase(ChildName)
        End If

        If TypeName(ChildName) <> "Nothing" Then
            If TypeName(Node) = "Nothing" Then
                Return SelectSingleNode(ChildName)
            ElseIf TypeName(Node) = "String" Then
                aNode = GetNode(Node)
            Else
                aNode = Node
            End If
            Return aNode.selectSingleNode(ChildName)

        ElseIf TypeName(Node) = "String" Then
            Return SelectSingleNode(Node)
        Else
            Return Node
        End If

L0:     Return Nothing

    End Function

    Public Function GetNodeOrCreate(ByVal ParentNode As Object, ByVal ChildName As Object, Optional ByVal MatchVar As String = "", Optional ByVal MatchValue As String = "") As XmlNode
        Dim tChildName = ChildName
        If IsCaseSensitive = False Then
            If TypeName(ParentNode) = "String" Then ParentNode = LCase(ParentNode)
            If TypeName(ChildName) = "String" Then ChildName = LCase(ChildName)
            MatchValue = LCase(MatchValue)
        End If
        If MatchVar <> "" Then tChildName = tChildName & "[@" & MatchVar & " = '" & MatchValue & "']"
        Dim aNode
        aNode = GetNode(ParentNode, tChildName)

        If aNode Is Nothing Then
            Try
                aNode = AppendChildElement(GetNode(ParentNode), ChildName)
                If MatchVar <> "" Then SetAttribute(aNode, MatchVar, MatchValue)
            Catch ex As Exception
                Unexpected(ex)
            End Try
        End If
        Return aNode
    End Function

    Public Function GetNodes(ByVal ChildName) As XmlNodeList
        Return GetNodes(Nothing, ChildName)
    End Function

    ''' <summary>
    ''' Unlike GetNode, a path is evaluated from the root element, not the document: with no current
    ''' node and &lt;Cfg&gt;&lt;Item/&gt;&lt;/Cfg&gt;, GetNodes("Item") returns the one Item. A
    ''' Nothing Node makes a set current node the context. A String Node without a ChildName is
    ''' itself the path, and non-string arguments return Nothing. On an empty document the failure
    ''' jumps to L0.
    ''' </summary>
    Public Function GetNodes(ByVal Node, ByVal ChildName) As XmlNodeList
        Dim sXPath As String
        Dim aNode
        On Error GoTo L0

        If IsCaseSensitive = False Then
            If TypeName(Node) = "String" Then Node = LCase(Node)
            If TypeName(ChildName) = "String" Then ChildName = LCase(ChildName)
        End If

        sXPath = ""
        If TypeName(ChildName) = "String" Then
            sXPath = ChildName
            If Node Is Nothing Then
                aNode = currNode
            ElseIf TypeName(Node) = "String" Then
                aNode = GetNode(Node)
            Else
                aNode = Node
            End If
        ElseIf TypeName(Node) = "String" Then
            sXPath = Node
            aNode = Nothing
        Else
            Return Nothing

        End If
        If aNode Is Nothing Then
            Return DocumentElement.SelectNodes(sXPath)
        Else
            Return aNode.selectNodes(sXPath)
        End If
L0:     Return Nothing
    End Function

    ''' <summary>
    ''' Appends a new element named ContainerName under ParentNode and fills it by parsing Node's
    ''' OuterXml as its InnerXml. The container therefore holds a text-built copy of Node itself, so
    ''' copying &lt;b x="1"/&gt; into "c" gives &lt;c&gt;&lt;b x="1"/&gt;&lt;/c&gt;. Because it
    ''' copies through text, Node may belong to another document. A Nothing ParentNode leaves the
    ''' document unchanged.
    ''' </summary>
    Public Sub CopyElement(ByRef ParentNode As Object, ByRef Node As Object, ByVal ContainerName As Object, Optional ByVal bDeepCopy As Boolean = False)
        If IsNothing(ParentNode) Then Exit Sub
        Dim newNode
        Dim strXML
        Dim strXMLData

        newNode = AppendChildElement(ParentNode, ContainerName)

        strXML = Node.InnerXML
        strXMLData = Node.Outerxml


        newNode.InnerXML = Node.OuterXml
    End Sub


    ''' <summary>
    ''' The whole document serialized as text; any error gives "".
    ''' </summary>
    Public Function xml() As String
        xml = ""

        On Error Resume Next

        xml = OuterXml

    End Function

    ''' <summary>
    ''' Reads the root's "Reference" attribute, which is "" when missing.
    ''' </summary>
    Public Function GetReference() As String

        Try
            Return CStr(GetAttribute(GetRootNode, "Reference"))
        Catch
            Return String.Empty
        End Try

    End Function

    Public ReadOnly Property GetBytes() As Byte()
        Get
            ' UTF-8, the encoding that LoadEx reads a document without a declaration in.
            Dim encoding As New System.Text.UTF8Encoding
            ' Encoding.GetBytes writes only the encoded characters, with no byte order mark.
            Return encoding.GetBytes(xml)
        End Get
    End Property


    Public ReadOnly Property XMLString() As String
        Get
            Return xml()
        End Get
    End Property

    ''' <summary>
    ''' Builds a hand-formatted copy of the tree through TrimString, starting at the root.
    ''' </summary>
    Public ReadOnly Property POSiXML() As String
        Get
            Dim retStr As New StringBuilder
            TrimString(GetRootNode, retStr)
            Return retStr.ToString
        End Get
    End Property

    ''' <summary>
    ''' Recursively appends Node to sb. Text nodes become their escaped value and return False; any
    ''' other node is written as a tag on a new line with escaped attributes and returns True. A
    ''' closing tag gets its own line only when some child was not text, so
    ''' &lt;a&gt;&lt;b&gt;x&lt;/b&gt;&lt;/a&gt; gives
    ''' CRLF&lt;a&gt;CRLF&lt;b&gt;x&lt;/b&gt;CRLF&lt;/a&gt;.
    ''' </summary>
    Private Function TrimString(ByVal Node As XmlNode, ByRef sb As StringBuilder) As Integer
        Dim bMoreNodes As Boolean
        Dim child As XmlNode
        Dim attr As XmlAttribute


        ' SecurityElement.Escape replaces <, >, &, quotes and apostrophes with entities, both here
        ' and in attribute values.
        If Node.Name = "#text" And IsNothing(Node.Attributes) Then
            sb.Append(System.Security.SecurityElement.Escape(Node.Value))
            Return False
        End If

        sb.Append(vbCrLf + "<" + Node.Name)
        Try
            If Not IsNothing(Node.Attributes) Then
                For Each attr In Node.Attributes
                    sb.Append(" " + attr.Name + "=""" & System.Security.SecurityElement.Escape(attr.Value) & """")
                Next
            End If
        Catch

        End Try

        sb.Append(">")
        bMoreNodes = False
        Try
            If Not IsNothing(Node.ChildNodes) Then
                For Each child In Node.ChildNodes
                    bMoreNodes = (bMoreNodes Or TrimString(child, sb))
                Next
            End If

        Catch
        End Try
        If bMoreNodes Then
            sb.Append(vbCrLf)
        End If
        sb.Append("</" & Node.Name & ">")

        Return True

    End Function

    ''' <summary>
    ''' Strips control characters below code 32 except tab, CR and LF. Each pass stops at the first
    ''' such character, removes all its occurrences with Replace and starts over, until a full pass
    ''' finds none. For example, "a" &amp; Chr(1) &amp; "b" &amp; Chr(1) becomes "ab" after one
    ''' removal and one clean pass. An empty string comes back unchanged.
    ''' </summary>
    Public Shared Function CleanXML(ByVal sXML As String) As String
        Dim bDirty As Boolean
        Dim i As Integer
        Dim AscCode As Integer
        Dim s As String

        bDirty = True

        While bDirty
            bDirty = False

            For i = 1 To sXML.Length
                AscCode = Asc(Mid(sXML, i, 1))

                If AscCode < 32 Then
                    s = Chr(AscCode)
                    Select Case s
                        Case ControlChars.Tab, ControlChars.Cr, ControlChars.Lf, ControlChars.CrLf
                        Case Else
                            sXML = Replace(sXML, s, "")
                            bDirty = True
                            Exit For
                    End Select
                End If
            Next
        End While

        Return sXML

    End Function


End Class
