Imports System
Imports System.Data.SqlClient

Namespace Data.Database
    ''' <summary>
    ''' Microsoft SQL 2005 handler
    ''' </summary>
    ''' <remarks>
    ''' Uses ADO.NET
    ''' </remarks>
    Public Class MSSQL2005
        Inherits TorreTo.Data.Database.MSSQL2000

        ''' <summary>
        ''' Returns the databasetype
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property Database() As Datahandler.Databases
            Get
                Return Datahandler.Databases.MSSQL2005
            End Get
        End Property
    End Class
End Namespace
