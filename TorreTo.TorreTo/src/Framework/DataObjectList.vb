Imports System.Reflection

Namespace Global.TorreTo.Data

    ''' <summary>
    ''' A list of data objects that saves and deletes its items. Items removed or cleared with
    ''' DeleteFromDataSource are deleted on the next Save (or Delete) of the list.
    ''' </summary>
    Public Class DataObjectList(Of T As DataObject)
        Inherits List(Of T)

        Private m_Removed As New List(Of T)

        ''' <summary>
        ''' Adds the item and returns it.
        ''' </summary>
        Public Overloads Function Add(ByVal Item As T) As T
            MyBase.Add(Item)
            Return Item
        End Function

        Public Overloads Sub Remove(ByVal Item As T, ByVal DeleteFromDataSource As Boolean)
            If Item Is Nothing Then Return
            MyBase.Remove(Item)
            If DeleteFromDataSource Then m_Removed.Add(Item)
        End Sub

        Public Overloads Sub Clear(ByVal DeleteFromDataSource As Boolean)
            If DeleteFromDataSource Then m_Removed.AddRange(Me)
            MyBase.Clear()
        End Sub

        ''' <summary>
        ''' Deletes the removed items, then saves each item, first setting its parent ID property (the
        ''' one marked DataObjectListParentId) to ParentId unless that is Guid.Empty.
        ''' </summary>
        Public Function Save(ByVal ParentId As Guid, Optional ByVal SaveAll As Boolean = True) As Boolean
            Dim result As Boolean = DeleteRemoved()
            For Each item As T In Me.ToArray()
                If ParentId <> Guid.Empty Then
                    Dim parent As PropertyInfo = ParentIdProperty(item.GetType())
                    If parent IsNot Nothing Then parent.SetValue(item, ParentId, Nothing)
                End If
                result = item.Save(SaveAll) And result
            Next
            Return result
        End Function

        ''' <summary>
        ''' Deletes every item, with its associated objects, and empties the list.
        ''' </summary>
        Public Function Delete() As Boolean
            Dim result As Boolean = DeleteRemoved()
            For Each item As T In Me.ToArray()
                result = item.Delete() And result
            Next
            MyBase.Clear()
            Return result
        End Function

        Public Function Dump(ByVal Title As String, ByVal Indent As Integer) As String
            Dim sb As New System.Text.StringBuilder
            sb.AppendLine(New String(" "c, Math.Max(Indent, 0)) & Title)
            For Each item As T In Me
                sb.Append(item.DumpObject(Indent))
            Next
            Return sb.ToString()
        End Function

        Private Function DeleteRemoved() As Boolean
            Dim result As Boolean = True
            For Each item As T In m_Removed.ToArray()
                ' An item that was never saved has nothing to delete.
                If item.Delete() = False AndAlso Not item.IsNew Then result = False
            Next
            m_Removed.Clear()
            Return result
        End Function

        Private Shared Function ParentIdProperty(ByVal itemType As Type) As PropertyInfo
            For Each p As PropertyInfo In itemType.GetProperties(BindingFlags.Public Or BindingFlags.Instance)
                If p.CanWrite AndAlso Attribute.IsDefined(p, GetType(DataObjectListParentIdAttribute), True) Then Return p
            Next
            Return Nothing
        End Function

    End Class

End Namespace
