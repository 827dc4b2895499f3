Imports System.IO
Imports System.Text

Imports Xceed.Compression.Formats
Imports Xceed.Zip
Imports Xceed.FileSystem

Namespace Utilities

    ''' <summary>
    ''' A compression utility class. Can compress objects as well as actual files and directories.
    ''' </summary>
    ''' <remarks>
    ''' It uses the GZip format for the data. Specifically, the GZipCompressedStream class from Xceed.
    ''' </remarks>
    Public Class Compression

#Region "Constructor"

        ''' <summary>
        ''' Runs once, before the first use of any shared member, so both licences are set before
        ''' GZipCompressedStream or ZipArchive is used.
        ''' </summary>
        Shared Sub New()

            Xceed.Zip.Licenser.LicenseKey = "<XCEED-ZIP-LICENSE-KEY>"
            Xceed.Compression.Formats.Licenser.LicenseKey = "<XCEED-COMPRESSION-LICENSE-KEY>"


        End Sub
#End Region

#Region "Data Compression and Decompression"

        ''' <summary>
        ''' Compresses the data in a byte stream.
        ''' </summary>
        ''' <param name="Data">The data compress.</param>
        ''' <returns>A compressed Byte Array.</returns>
        Public Shared Function Compress(ByVal Data As Byte()) As Byte()

            ' The output is GZip data, and Decompress reverses it.
            Return GZipCompressedStream.Compress(Data)

        End Function

        ''' <summary>
        ''' Compresses a dataset to a byte array.
        ''' </summary>
        ''' <param name="Data">DataSet</param>
        ''' <returns>Compressed Byte Array.</returns>
        Public Shared Function Compress(ByVal Data As DataSet) As Byte()

            Dim res As Byte()

            Dim strw As New StringWriter

            ' WriteSchema embeds the table and column definitions so that ReadXml in Decompress
            ' can rebuild them in an empty DataSet.
            Data.WriteXml(strw, XmlWriteMode.WriteSchema)

            ' UTF-8 keeps every character, and Decompress decodes the same way.
            res = Encoding.UTF8.GetBytes(strw.ToString)

            res = Compression.Compress(res)

            Return res

        End Function

        ''' <summary>
        ''' Compresses a datatable to a byte array.
        ''' </summary>
        ''' <param name="Data">DataTable</param>
        ''' <returns>Compressed Byte Array.</returns>
        Public Shared Function Compress(ByVal Data As DataTable) As Byte()

            Dim dset As New DataSet

            ' A copy is added, as Tables.Add throws for a table that already belongs to a DataSet.
            dset.Tables.Add(Data.Copy)

            Return Compress(dset)

        End Function

        ''' <summary>
        ''' Uncompresses data from a compressed dataset.
        ''' </summary>
        ''' <param name="Data">Compressed Byte Array.</param>
        ''' <returns>The uncompressed data in its original byte stream form.</returns>
        Public Shared Function Decompress(ByVal Data As Byte()) As Byte()

            Return GZipCompressedStream.Decompress(Data)

        End Function

        ''' <summary>
        ''' Uncompresses compressed data into the DataSet object.
        ''' </summary>
        ''' <param name="DataRef">A DataSet with the correct dataset structure.</param>
        ''' <param name="Data">Compressed Byte Array.</param>
        ''' <returns>True when the data was read.</returns>
        Public Shared Function Decompress(ByRef DataRef As DataSet, ByVal Data As Byte()) As Boolean

            'Decompress first
            Data = Decompress(Data)

            ' DataRef must not be Nothing. Errors surface as exceptions, and True is the only
            ' value this returns.
            DataRef.ReadXml(New StringReader(Encoding.UTF8.GetString(Data)))

            Return True

        End Function

        ''' <summary>
        ''' Uncompresses compressed data into the DataTable object.
        ''' </summary>
        ''' <param name="DataRef">A DataTable with the correct dataset structure.</param>
        ''' <param name="Data">Compressed Byte Array.</param>
        ''' <returns>True when the data was read.</returns>
        Public Shared Function Decompress(ByRef DataRef As DataTable, ByVal Data As Byte()) As Boolean

            Dim decread As New DataSet

            Decompress(decread, Data)

            ' The ByRef argument is replaced by a new table, not filled. Tables(0) throws if the
            ' data held no table, and Copy detaches the result from the temporary DataSet.
            DataRef = decread.Tables(0).Copy

            Return True

        End Function
#End Region

#Region "File Compression and Decompression"

        ''' <summary>
        ''' Compresses a directory into a Zip file.
        ''' </summary>
        ''' <param name="InputDirectory">Input directory to compress.</param>
        ''' <param name="OutputZipFile">Output Zip file in the disk.</param>
        ''' <returns>True if successful, false if error.</returns>
        Public Shared Function ZipDirectory(ByVal InputDirectory As String, ByVal OutputZipFile As String) As Boolean

            Dim InDir As AbstractFolder
            Dim OutFile As AbstractFile

            Dim ZipArc As ZipArchive

            Try

                ' A missing input folder is created, so zipping it yields an empty archive rather
                ' than False.
                If Not Directory.Exists(InputDirectory) Then
                    Directory.CreateDirectory(InputDirectory)
                End If

                ' Deleting the old file first means the archive holds only this run's files.
                If System.IO.File.Exists(OutputZipFile) Then
                    System.IO.File.Delete(OutputZipFile)
                End If

                InDir = New DiskFolder(InputDirectory)
                OutFile = New DiskFile(OutputZipFile)

                ZipArc = New ZipArchive(OutFile)

                ' The two True arguments turn on recursion into subfolders and replacement of
                ' existing entries.
                InDir.CopyFilesTo(ZipArc, True, True)

                ' Success means only that the output file exists. Any exception gives False.
                Return System.IO.File.Exists(OutputZipFile)

            Catch ex As Exception

                Return False

            Finally
                ZipArc = Nothing
                InDir = Nothing
                OutFile = Nothing

            End Try

        End Function

        ''' <summary>
        ''' Compresses a file into a zip file.
        ''' </summary>
        ''' <param name="Files">Input File.</param>
        ''' <param name="OutputZipFile">Output Zip File</param>
        ''' <returns>True if successful, false otherwise.</returns>
        Public Shared Function ZipFiles(ByVal Files As String, ByVal OutputZipFile As String) As Boolean


            Dim InDir As AbstractFolder
            Dim OutFile As AbstractFile

            Dim ZipArc As ZipArchive

            Try

                ' Files is a single path, and its folder is the source. That folder is created if
                ' it is missing.
                If Not Directory.Exists(System.IO.Path.GetDirectoryName(Files)) Then
                    Directory.CreateDirectory(System.IO.Path.GetDirectoryName(Files))
                End If

                If System.IO.File.Exists(OutputZipFile) Then
                    System.IO.File.Delete(OutputZipFile)
                End If

                InDir = New DiskFolder(System.IO.Path.GetDirectoryName(Files))
                OutFile = New DiskFile(OutputZipFile)

                ZipArc = New ZipArchive(OutFile)

                ' The file name acts as a filter. Recursion is off, so only the file in this folder
                ' is zipped, not same-named files in subfolders.
                InDir.CopyFilesTo(ZipArc, False, True, System.IO.Path.GetFileName(Files))

                Return System.IO.File.Exists(OutputZipFile)

            Catch ex As Exception

                Return False

            Finally
                ZipArc = Nothing
                InDir = Nothing
                OutFile = Nothing

            End Try

        End Function

        ''' <summary>
        ''' Uncompresses a zip file.
        ''' </summary>
        ''' <param name="OutputDirectory">Output directory for the extracted zip files.</param>
        ''' <param name="InputZipFile">Input Zip File.</param>
        ''' <returns>True if successful, false otherwise.</returns>
        Public Shared Function UnZipFile(ByVal OutputDirectory As String, ByVal InputZipFile As String) As Boolean

            Dim OutDir As DiskFolder

            Dim ZipArc As ZipArchive

            Try

                If Not Directory.Exists(OutputDirectory) Then
                    Directory.CreateDirectory(OutputDirectory)
                End If

                ZipArc = New ZipArchive(New DiskFile(InputZipFile))

                OutDir = New DiskFolder(OutputDirectory)

                ' Files in OutputDirectory with the same names are overwritten.
                ZipArc.CopyFilesTo(OutDir, True, True)

                ' True means only that the zip file still exists. Extraction errors are reported
                ' through the Catch instead.
                Return System.IO.File.Exists(InputZipFile)

            Catch ex As Exception

                Return False

            Finally
                ZipArc = Nothing
                OutDir = Nothing

            End Try

        End Function

#End Region

    End Class

End Namespace
