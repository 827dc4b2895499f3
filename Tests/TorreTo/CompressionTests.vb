Imports System.Text
Imports TorreTo.TorreTo.Utilities

''' <summary>
''' Each test works in fresh folders from NewDir, so the zip files and unpacked trees of one test
''' never meet those of another.
''' </summary>
Public Class CompressionTests

    <Fact>
    Public Sub ZipDirectoryAndUnZipFileCarryAFolderTree()
        ' The zip goes in a third folder of its own, so it is not inside the tree being zipped and
        ' does not end up in its own archive.
        Dim src = NewDir(), dst = NewDir(), zip = Path.Combine(NewDir(), "out.zip")
        File.WriteAllText(Path.Combine(src, "a.txt"), "alpha")
        Directory.CreateDirectory(Path.Combine(src, "sub"))
        File.WriteAllText(Path.Combine(src, "sub", "b.txt"), "beta")

        ' The round trip must keep the subfolder: sub/b.txt has to come back under dst/sub, not
        ' flattened into dst.
        Assert.True(Compression.ZipDirectory(src, zip))
        Assert.True(Compression.UnZipFile(dst, zip))

        Assert.Equal("alpha", File.ReadAllText(Path.Combine(dst, "a.txt")))
        Assert.Equal("beta", File.ReadAllText(Path.Combine(dst, "sub", "b.txt")))
    End Sub

    ''' <summary>
    ''' The same name, report.csv, is placed both at the top and in a subfolder to show that
    ''' ZipFiles packs only the path it is given.
    ''' </summary>
    <Fact>
    Public Sub ZipFilesTakesOnlyThatFileNameAndAMissingZipDoesNotUnzip()
        Dim src = NewDir(), dst = NewDir(), zip = Path.Combine(NewDir(), "one.zip")
        Directory.CreateDirectory(Path.Combine(src, "sub"))
        File.WriteAllText(Path.Combine(src, "report.csv"), "1")
        File.WriteAllText(Path.Combine(src, "sub", "report.csv"), "2")
        File.WriteAllText(Path.Combine(src, "other.txt"), "3")

        Assert.True(Compression.ZipFiles(Path.Combine(src, "report.csv"), zip))
        Assert.True(Compression.UnZipFile(dst, zip))

        ' Paths are cut to be relative to dst, so the one expected entry, "report.csv", also
        ' proves that sub/report.csv and other.txt were left out.
        Assert.Equal({"report.csv"}, Directory.GetFiles(dst, "*", SearchOption.AllDirectories).Select(Function(f) f.Substring(dst.Length + 1)))
        ' A zip that does not exist gives False instead of an exception.
        Assert.False(Compression.UnZipFile(dst, Path.Combine(dst, "missing.zip")))
    End Sub

    <Fact>
    Public Sub CompressAndDecompressRoundTripBytesAndTables()
        Dim data = Encoding.UTF8.GetBytes(New String("x"c, 1000))
        Dim packed = Compression.Compress(data)
        ' The first two bytes 1F 8B are the gzip magic number, so Compress produces gzip data.
        Assert.Equal(New Byte() {&H1F, &H8B}, packed.Take(2))
        ' 1000 repeated "x" bytes have to shrink; data with no repetition could come out larger
        ' than it went in.
        Assert.True(packed.Length < data.Length)
        Assert.Equal(data, Compression.Decompress(packed))

        Dim table As New DataTable("dish")
        table.Columns.Add("id", GetType(Integer))
        table.Columns.Add("name", GetType(String))
        table.Rows.Add(1, "Soup")
        table.Rows.Add(2, "Stew")
        Dim back As DataTable = Nothing
        ' Decompress fills the ByRef table and returns True on success; the column type and row
        ' order both have to survive the round trip.
        Assert.True(Compression.Decompress(back, Compression.Compress(table)))
        Assert.Equal(GetType(Integer), back.Columns("id").DataType)
        Assert.Equal("Stew", back.Rows(1)("name"))
        ' Compressing it left the table free of any DataSet, so it can be compressed again.
        Assert.True(Compression.Decompress(back, Compression.Compress(table)))
    End Sub

End Class
