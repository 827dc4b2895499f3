Namespace ASPNET.StarterKit.Portal

    ''' <summary>
    ''' The contacts of a Contacts module, in the portal database (table Contacts).
    ''' </summary>
    Public Class ContactsDB

        ''' <summary>
        ''' Columns ItemID, Name, Role, Email, Contact1, Contact2, by name.
        ''' </summary>
        Public Function GetContacts(ByVal moduleId As Integer) As DataTable
            Return PortalData.GetTable("select ItemID, Name, Role, Email, Contact1, Contact2 from Contacts where ModuleID = @ModuleID order by Name, ItemID", "@ModuleID", moduleId)
        End Function

    End Class

End Namespace
