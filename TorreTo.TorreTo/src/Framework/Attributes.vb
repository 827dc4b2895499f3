Namespace Global.TorreTo.Data

    ''' <summary>
    ''' Binds a property to a column of the object's table. DataObject.BindAttributes adds a schema row
    ''' (column, property, no flags) for each public property carrying it.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, Inherited:=True)> _
    Public Class DataFieldBindingAttribute
        Inherits Attribute

        Private m_ColumnName As String

        Public Sub New(ByVal ColumnName As String)
            m_ColumnName = ColumnName
        End Sub

        Public ReadOnly Property ColumnName() As String
            Get
                Return m_ColumnName
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Marks the property that DataObjectList.Save sets to the parent's ID on each item before saving it.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, Inherited:=True)> _
    Public Class DataObjectListParentIdAttribute
        Inherits Attribute
    End Class

End Namespace
