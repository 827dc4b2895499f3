' Stand-in for Xceed.Zip.ZipArchive (Xceed Zip): a zip file seen as a folder, which
' AbstractFolder.CopyFilesTo fills or empties. The work is handed on to System.IO.Compression.
Imports System.IO.Compression
Imports Xceed.FileSystem

Namespace Xceed.Zip
    ''' <summary>
    ''' Treats a zip file as a folder by handing each call to System.IO.Compression: GetFilePaths
    ''' lists file entries with backslashes turned to slashes, and only top-level ones unless
    ''' recursive; OpenFile copies one entry into memory; WriteFiles adds entries, skipping or
    ''' replacing existing ones.
    ''' </summary>
    Public Class ZipArchive
        Inherits AbstractFolder

        Private ReadOnly m_zipFile As AbstractFile

        Public Sub New(ByVal zipFile As AbstractFile)
            m_zipFile = zipFile
        End Sub

        Private Function OpenArchive(ByVal mode As ZipArchiveMode) As System.IO.Compression.ZipArchive
            If mode = ZipArchiveMode.Read AndAlso Not m_zipFile.Exists Then Throw New FileNotFoundException("The zip file does not exist.")
            Dim stream As Stream = If(mode = ZipArchiveMode.Read, m_zipFile.Open(FileMode.Open, FileAccess.Read), m_zipFile.Open(FileMode.OpenOrCreate, FileAccess.ReadWrite))
            Return New System.IO.Compression.ZipArchive(stream, mode)
        End Function

        Friend Overrides Function GetFilePaths(ByVal recursive As Boolean) As IList(Of String)
            Dim paths As New List(Of String)
            Using archive = OpenArchive(ZipArchiveMode.Read)
                For Each entry As ZipArchiveEntry In archive.Entries
                    Dim path As String = entry.FullName.Replace("\"c, "/"c)
                    If entry.Name <> "" AndAlso (recursive OrElse Not path.Contains("/")) Then paths.Add(path)
                Next
            End Using
            Return paths
        End Function

        Friend Overrides Function OpenFile(ByVal path As String) As Stream
            Dim copy As New MemoryStream()
            Using archive = OpenArchive(ZipArchiveMode.Read), entry As Stream = archive.GetEntry(path).Open()
                entry.CopyTo(copy)
            End Using
            copy.Position = 0
            Return copy
        End Function

        ''' <summary>Creates the zip file when it is missing, even when there is nothing to add.</summary>
        Friend Overrides Sub WriteFiles(ByVal source As AbstractFolder, ByVal paths As IList(Of String), ByVal replace As Boolean)
            Using archive = OpenArchive(ZipArchiveMode.Update)
                For Each path As String In paths
                    Dim existing As ZipArchiveEntry = archive.GetEntry(path)
                    If existing IsNot Nothing Then
                        If Not replace Then Continue For
                        existing.Delete()
                    End If
                    Using input As Stream = source.OpenFile(path), output As Stream = archive.CreateEntry(path).Open()
                        input.CopyTo(output)
                    End Using
                Next
            End Using
        End Sub
    End Class
End Namespace
