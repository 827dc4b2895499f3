Imports System.Data.SqlClient
Imports TorreTo.TorreTo.Data
Imports TorreTo.TorreTo.Data.Database

''' <summary>
''' The "SqlServer" collection shares one server for the whole test run, and each test takes a
''' database name of its own.
''' </summary>
<Collection("SqlServer")>
Public Class SqlServerDataTests
    Private ReadOnly Server As SqlServerFixture

    Public Sub New(ByVal server As SqlServerFixture)
        Me.Server = server
    End Sub

    <Fact>
    Public Sub DatahandlerKeepsRowsInSqlServer2005()
        Using dh As New Datahandler(Datahandler.Databases.MSSQL2005)
            dh.ConnectionString = Server.ConnectionString("torreto_mssql2005")
            Assert.Equal(Datahandler.Databases.MSSQL2005, dh.Database)
            ' IDENTITY(1,1) numbers the rows from 1, so Apple gets Id 1, which the check after the
            ' deletes relies on.
            dh.ExecuteNonQuery("CREATE TABLE [Items] ([Id] int IDENTITY(1,1) PRIMARY KEY, [Name] nvarchar(50), [Price] money)")
            Assert.True(dh.SimpleInsert("Items", {"Name", "Price"}, {"Apple", "1.50"}))
            Assert.True(dh.SimpleInsert("Items", {"Name", "Price"}, {"Pear", "2.25"}))

            ' Of Apple at 1.50 and Pear at 2.25, only Pear passes "Price > 2", and money comes
            ' back as a value that converts to 2.25D.
            Dim found = dh.SimpleQuery("Items", {"Name", "Price"}, "Price > 2", "Name")
            Assert.Equal(1, found.Rows.Count)
            Assert.Equal("Pear", found.Rows(0)("Name"))
            Assert.Equal(2.25D, CDec(found.Rows(0)("Price")))

            Assert.True(dh.SimpleUpdate("Items", {"Price"}, {"3"}, "Name='Apple'"))
            Assert.Equal(3D, CDec(dh.GetDataValue("select Price from Items where Name='Apple'")))
            Assert.True(dh.SimpleDelete("Items", "Name='Pear'"))
            ' Pear is already gone, so the second delete affects no rows and returns False.
            Assert.False(dh.SimpleDelete("Items", "Name='Pear'"))
            Assert.Equal(1, CInt(dh.GetDataRow("select * from Items")("Id")))
            ' A query with no rows gives Nothing here, not an empty table.
            Assert.Null(dh.GetDataTable("select * from Items where Id > 1"))
        End Using
    End Sub

    <Fact>
    Public Sub SqlServer2000ReportsWhatFails()
        Dim db As New MSSQL2000 With {.ConnectionString = Server.ConnectionString("torreto_mssql2000")}
        ' 208 is SQL Server's error number for an invalid object name. The SqlException reaches
        ' the caller unwrapped, so its Number can be checked.
        Dim ex = Assert.Throws(Of SqlException)(Function() db.ExecuteNonQuery("insert into [Missing] (Name) values ('x')"))
        Assert.Equal(208, ex.Number)
        Assert.Equal(208, Assert.Throws(Of SqlException)(Function() db.GetDataRow("select * from [Missing]")).Number)
        ' Two column names and one value make SimpleInsert throw GenericException.
        Assert.Throws(Of TorreTo.TorreTo.Exceptions.GenericException)(Function() db.SimpleInsert("Missing", {"a", "b"}, {"x"}))
    End Sub
End Class
