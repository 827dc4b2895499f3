Namespace Data
''' <summary>
''' Classe définissant les actions sur les bases de données
''' </summary>
''' <remarks></remarks>
Public Class Datahandler
    Implements IData
    Implements IDisposable

    ''' <summary>
    ''' Liste des bases de données gérées par la librairie
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum Databases
        ''' <summary>
        ''' Only MSAccess, MSSQL2000 and MSSQL2005 can be constructed. The other members throw in
        ''' the constructor.
        ''' </summary>
        MSAccess = 1
        MSSQL2000 = 2
        MYSQL = 3
        ORACLE = 4
        MSSQL2005 = 5
        [XML] = 6
        [CSV] = 7
    End Enum

    ''' <summary>
    ''' This is the only state. Every IData member forwards to it unchanged, with no checks of its
    ''' own.
    ''' </summary>
    Private db As IData

    ''' <summary>
    ''' Instance d'un d'overture de base suivant son type
    ''' </summary>
    ''' <param name="DatabaseType"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal DatabaseType As Databases)
        ' A value outside the enum, such as CType(0, Databases), matches no Case and leaves db
        ' Nothing. Every member then throws NullReferenceException.
        Select Case DatabaseType
            Case Databases.MSAccess
                db = New Database.MSAccess
            Case Databases.MSSQL2000
                db = New Database.MSSQL2000
            Case Databases.MSSQL2005
                db = New Database.MSSQL2005
            Case Databases.MYSQL
                ' Unsupported types fail at construction, so any Datahandler that exists wraps one
                ' of the three supported types.
                Throw New Exceptions.GenericException("MYSQL Database Type is not yet supported", "Sub New(DatabaseType = " & DatabaseType.ToString & "  DataHandler.vb")
            Case Databases.ORACLE
                Throw New Exceptions.GenericException("Oracle Database Type is not yet supported", "Sub New(DatabaseType = " & DatabaseType.ToString & "  DataHandler.vb")
            Case Databases.XML
                Throw New Exceptions.GenericException("XML Database Type is not yet supported", "Sub New(DatabaseType = " & DatabaseType.ToString & "  DataHandler.vb")
            Case Databases.CSV
                Throw New Exceptions.GenericException("CSV Database Type is not yet supported", "Sub New(DatabaseType = " & DatabaseType.ToString & "  DataHandler.vb")
        End Select
    End Sub

    ''' <summary>
    ''' chaine de connexion
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ConnectionString() As String Implements IData.ConnectionString
        Get
            Return db.ConnectionString
        End Get
        Set(ByVal value As String)
            db.ConnectionString = value
        End Set
    End Property
    ''' <summary>
    ''' Execute une requette SQL
    ''' </summary>
    ''' <param name="Expression"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ExecuteNonQuery(ByVal Expression As String) As Integer Implements IData.ExecuteNonQuery
        Return db.ExecuteNonQuery(Expression)
    End Function
    ''' <summary>
    ''' Récuparation d'une première ligne du résultat d'une requete
    ''' </summary>
    ''' <param name="Query"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDataRow(ByVal Query As String) As System.Data.DataRow Implements IData.GetDataRow
        Return db.GetDataRow(Query)
    End Function
    ''' <summary>
    ''' Récupération d'un résultat sous forme de tableau
    ''' </summary>
    ''' <param name="Query"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDataTable(ByVal Query As String) As System.Data.DataTable Implements IData.GetDataTable
        Return db.GetDataTable(Query)
    End Function
    ''' <summary>
    ''' Récupération d'une valeur de colonne sur la première ligne du résultat
    ''' </summary>
    ''' <param name="Query"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDataValue(ByVal Query As String) As Object Implements IData.GetDataValue
        Return db.GetDataValue(Query)
    End Function
    ''' <summary>
    ''' Execute une requete de suppression d'une table
    ''' </summary>
    ''' <param name="Table"></param>
    ''' <param name="Where"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SimpleDelete(ByVal Table As String, Optional ByVal Where As String = "") As Boolean Implements IData.SimpleDelete
        ' An empty Where is forwarded as is. What an empty condition means is left to the wrapped
        ' implementation.
        Return db.SimpleDelete(Table, Where)
    End Function
    ''' <summary>
    ''' Execute une requete d'insertion de données dans une table
    ''' </summary>
    ''' <param name="Table"></param>
    ''' <param name="Fields"></param>
    ''' <param name="Values"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SimpleInsert(ByVal Table As String, ByVal Fields() As String, ByVal Values() As String) As Boolean Implements IData.SimpleInsert
        ' Nothing checks here that Fields and Values have the same length or that their entries
        ' pair up in order.
        Return db.SimpleInsert(Table, Fields, Values)
    End Function
    ''' <summary>
    ''' execute une requete et retourne le résultat sous forme de table
    ''' </summary>
    ''' <param name="Table"></param>
    ''' <param name="Fields"></param>
    ''' <param name="Where"></param>
    ''' <param name="OrderBy"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SimpleQuery(ByVal Table As String, Optional ByVal Fields() As String = Nothing, Optional ByVal Where As String = "", Optional ByVal OrderBy As String = "") As System.Data.DataTable Implements IData.SimpleQuery
        ' A Fields of Nothing is forwarded unchanged.
        Return db.SimpleQuery(Table, Fields, Where, OrderBy)
    End Function
    ''' <summary>
    ''' Execute une requete de mise a jour des données d'une table
    ''' </summary>
    ''' <param name="Table"></param>
    ''' <param name="Fields"></param>
    ''' <param name="Values"></param>
    ''' <param name="Where"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SimpleUpdate(ByVal Table As String, ByVal Fields() As String, ByVal Values() As String, Optional ByVal Where As String = "") As Boolean Implements IData.SimpleUpdate
        Return db.SimpleUpdate(Table, Fields, Values, Where)
    End Function
    ''' <summary>
    ''' Type de la base de données actuellement supportée par cette instance
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Database() As Databases Implements IData.Database
        Get
            ' The type is reported by the wrapped object rather than stored from the constructor
            ' argument.
            Return db.Database
        End Get
    End Property

#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    ''' <summary>
    ''' Destructeur d'objet
    ''' </summary>
    ''' <param name="disposing"></param>
    ''' <remarks></remarks>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Only the flag is set. No member checks it, and db and its connection are left as they
        ' are.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' IDisposable
    ''' <summary>
    ''' Destructeur d'objet
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ne changez pas ce code. Mettez le code de nettoyage dans Dispose(ByVal disposing As Boolean).
        Dispose(True)
        ' No finalizer is declared here. This call matters only for a derived class that adds one.
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region

    ''' <summary>
    ''' Connexion équivalente de la chaine de connexion
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Connection() As System.Data.Common.DbConnection Implements IData.Connection
        Get
            Return db.Connection
        End Get
    End Property
End Class
End Namespace
