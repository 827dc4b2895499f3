Imports TorreTo.TorreTo.Data
Imports TorreTo.TorreTo.Exceptions

Public Class DataTests

    ''' <summary>
    ''' Each call writes a new file in a new folder, so the inserts, updates and deletes of one test
    ''' never show up in another.
    ''' </summary>
    Private Shared Function Menu() As Database.XML
        Dim name = Path.Combine(NewDir(), "menu.xml")
        File.WriteAllText(name, "<menu><dish><id>1</id><name>Soup</name><price>4</price></dish>" &
                                "<dish><id>2</id><name>Stew</name><price>9</price></dish></menu>")
        Return New Database.XML() With {.ConnectionString = name}
    End Function

    <Fact>
    Public Sub XmlDatabaseAnswersQueriesAndKeepsChanges()
        Dim db = Menu()
        ' GetDataValue gives the first column of the matching row, so the match on Stew returns
        ' its id, "2".
        Assert.Equal("2", db.GetDataValue("name = 'Stew'"))
        Assert.Equal("Stew", db.GetDataRow("price > '5'")("name"))
        Assert.Single(db.GetDataTable("id <> '2'").Rows)
        ' A filter that matches nothing gives Nothing from both GetDataRow and GetDataValue, not
        ' an empty row or an empty string.
        Assert.Null(db.GetDataRow("name = 'Curry'"))
        Assert.Null(db.GetDataValue("name = 'Curry'"))

        Assert.True(db.SimpleInsert("dish", {"id", "name", "price"}, {"3", "Pie", "6"}))
        Assert.True(db.SimpleUpdate("dish", {"price"}, {"7"}, "id = '1'"))
        Assert.True(db.SimpleDelete("dish", "id = '2'"))

        ' Worked through: Soup's price went from 4 to 7, Pie was added at 6 and Stew was deleted,
        ' so "price > '5'" leaves Pie and Soup.
        Dim names = db.SimpleQuery("dish", {"name"}, "price > '5'")
        ' Only the requested column comes back, not the whole dish row.
        Assert.Equal("name", names.Columns.Cast(Of DataColumn)().Single().ColumnName)
        Assert.Equal({"Pie", "Soup"}, names.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub XmlDatabaseRefusesWhatItCannotDo()
        Dim db = Menu()
        ' Each of these throws GenericException: an insert that gives only an id, ExecuteNonQuery
        ' on the XML database, and a Datahandler built for CSV.
        Assert.Throws(Of GenericException)(Function() db.SimpleInsert("dish", {"id"}, {"3"}))
        Assert.Throws(Of GenericException)(Function() db.ExecuteNonQuery("DELETE FROM dish"))
        Assert.Throws(Of GenericException)(Function() New Datahandler(Datahandler.Databases.CSV))
    End Sub

End Class
