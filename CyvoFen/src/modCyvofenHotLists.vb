''' <summary>
''' The parts of modCyvoFen that its other members and the hot-list and organisation editors call:
''' the signed-in user, the organisation data, and a module's hot list by name.
''' </summary>
Partial Public Module modCyvoFen

    Public ReadOnly Property CurrentUser() As PortalUser
        Get
            Return PortalUser.CurrentUser
        End Get
    End Property

    Public ReadOnly Property CurrentUserID() As Integer
        Get
            Return PortalUser.CurrentUserID
        End Get
    End Property

    ''' <summary>
    ''' The organisation types, organisations, roles and rights that PortalGlobals keeps.
    ''' </summary>
    Public ReadOnly Property RolesAndRights() As DataSet
        Get
            Return PortalGlobals.RolesAndRights(False)
        End Get
    End Property

    ''' <summary>
    ''' The HotLists/HotList element whose Name is HotListName; with Create, a missing one is added.
    ''' Else Nothing when there is none.
    ''' </summary>
    Public Function HotListNode(ByVal doc As XMLDocumentEx, ByVal HotListName As String, ByVal Create As Boolean) As System.Xml.XmlNode
        Dim lists As System.Xml.XmlNode = doc.GetNodeOrCreate(doc.GetRootNode(), "HotLists")
        For Each node As System.Xml.XmlNode In doc.GetNodes(lists, "HotList")
            If CStr(doc(node, "Name")) = HotListName Then Return node
        Next
        If Not Create Then Return Nothing
        Dim newNode As System.Xml.XmlNode = doc.AppendChildElement(lists, "HotList")
        doc(newNode, "Name") = HotListName
        Return newNode
    End Function

End Module
