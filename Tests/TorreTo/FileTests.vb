Imports TT = TorreTo.TorreTo

Public Class FileTests

    <Fact>
    Public Sub TextAndIoHelpersWriteAppendAndReadFiles()
        Dim dir = NewDir(), name = Path.Combine(dir, "t.txt")
        Dim text As New TT.File.Text(name)
        ' The second argument chooses append, so "cd" is added after "ab" instead of replacing it.
        Assert.True(text.Write("ab", False))
        Assert.True(text.Write("cd", True))
        Assert.Equal("abcd", text.Read())

        Assert.True(TT.File.IO.WriteFileContents(name, {1, 2, 3}, False))
        Assert.Equal(New Byte() {1, 2, 3}, TT.File.IO.GetFileContents(name))
        File.WriteAllText(name, "")
        ' An empty file gives an empty array, not Nothing. A missing file, below, gives Nothing
        ' from GetFileStream.
        Assert.Empty(TT.File.IO.GetFileContents(name))
        Assert.Null(TT.File.IO.GetFileStream(Path.Combine(dir, "missing")))
    End Sub

    <Fact>
    Public Sub IniValuesSurviveSaveAndReload()
        Dim name = Path.Combine(NewDir(), "app.ini")
        ' Nothing is read back from this first instance; only what Save wrote to disk can reach
        ' the second INI instance opened below.
        Using ini As New TT.File.INI(name)
            Assert.True(ini.Write("db", "server", "host=1"))
            ini.Write("db", "key", New String("v"c, 300))
            Assert.True(ini.Save())
        End Using
        Using ini As New TT.File.INI(name)
            Assert.Equal("host=1", ini.Read("db", "server"))
            ' The stored value is 300 characters long, yet the test expects it back at 254 - 3
            ' characters.
            Assert.Equal(254 - 3, ini.Read("db", "key").Length)
            ' The third argument of Read is the default, returned both for a missing key in a
            ' known section and for a section that does not exist.
            Assert.Equal("none", ini.Read("db", "port", "none"))
            Assert.Equal("none", ini.Read("cache", "size", "none"))
        End Using
    End Sub

    <Fact>
    Public Sub XmlConfigFilesAreCreatedEditedAndReadPlainOrEncoded()
        ' Both passes run the same steps, so reading and writing must behave the same whether or
        ' not the file is encoded.
        For Each encrypted In {False, True}
            Dim name = Path.Combine(NewDir(), "app.config")
            Dim xml As New TT.File.XML(name) With {.Encrypted = encrypted}
            Assert.True(xml.Create("config"))
            Assert.True(xml.CreateXPath("db", "/config", "server", "a"))
            ' The parent path /config/nothing does not exist, yet the test expects the new node to
            ' be readable at /config/cache.
            Assert.True(xml.CreateXPath("cache", "/config/nothing", "size", "5"))
            Assert.Equal("5", xml.GetConfigValue("/config/cache", "size"))
            Assert.True(xml.SetConfigValue("/config/db", "server", "b"))
            Assert.Equal("b", xml.GetConfigValue("/config/db", "server"))
            Assert.Equal("none", xml.GetConfigValue("/config/nope", "server", "none"))
            ' SetConfigValue on a node that does not exist returns False and does not create it.
            Assert.False(xml.SetConfigValue("/config/nope", "server", "c"))
            ' An encoded file must not start with "<", and a plain one must, so this checks that
            ' Encrypted really changes what is written.
            Assert.Equal(encrypted, Not File.ReadAllText(name).StartsWith("<"))
        Next
    End Sub

    <Fact>
    Public Sub XmlInMemoryDocumentsChangeWithoutAFile()
        ' The file name argument is left out, so the document lives only in memory and is given by
        ' the string.
        Dim xml As New TT.File.XML(, "<menu><dish name=""soup""/></menu>")
        Assert.True(xml.AppendNode("/menu", "<dish name=""stew""/>"))
        Assert.True(xml.CreateAttribute("/menu/dish[@name='stew']", "price", "9"))
        Assert.True(xml.DeleteXPath("/menu/dish[@name='soup']"))
        ' ToString writes an empty element as " />", with a space before the slash, and keeps
        ' attributes in the order they were added.
        Assert.Equal("<menu><dish name=""stew"" price=""9"" /></menu>", xml.ToString())
        ' A malformed XPath gives Nothing instead of throwing.
        Assert.Null(xml.XPathQuery("/menu/["))
        Assert.Equal("a&lt;b&amp;c", TT.File.XML.MakeSafeXML("a<b&c"))
    End Sub

    <Fact>
    Public Sub DelimitedStreamReaderSplitsEachLineUntilTheEnd()
        Dim name = Path.Combine(NewDir(), "d.csv")
        ' The empty line between the two data lines shows that a blank line still counts as a
        ' line: it comes back as a single empty column.
        File.WriteAllText(name, "a;b;c" & vbCrLf & vbCrLf & "d;e")
        Dim reader As New TT.File.DelimitedStreamReader(name, ";"c)
        Assert.True(reader.ReadLine())
        Assert.Equal({"a", "b", "c"}, reader.Columns)
        Assert.True(reader.ReadLine())
        Assert.Equal({""}, reader.Columns)
        Assert.True(reader.ReadLine())
        Assert.Equal({"d", "e"}, reader.Columns)
        ' EOF stays False after the last line is read; only the next ReadLine, which returns
        ' False, sets it.
        Assert.False(reader.EOF)
        Assert.False(reader.ReadLine())
        Assert.True(reader.EOF)
        reader.Dispose()
    End Sub

    <Fact>
    Public Sub Crc32OfAFileIsTheStandardChecksum()
        Dim name = Path.Combine(NewDir(), "c.bin")
        File.WriteAllText(name, "123456789")
        ' "CBF43926" is the CRC-32 check value for "123456789", and an empty file gives eight
        ' zeros, so the result is always eight upper-case hex digits.
        Assert.Equal("CBF43926", TT.Utilities.Utilities.CRC32.GetCRC32(name))
        File.WriteAllText(name, "")
        Assert.Equal("00000000", TT.Utilities.Utilities.CRC32.GetCRC32(name))
    End Sub

End Class
