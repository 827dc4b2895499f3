' Stand-in for Xceed.FileSystem (Xceed Zip): AbstractFile, DiskFile, AbstractFolder, DiskFolder and
' AbstractFolder.CopyFilesTo, the members the utility library calls. Files on disk go through System.IO.
Imports System.Text.RegularExpressions

Namespace Xceed.FileSystem

    ''' <summary>
    ''' Carries out file and folder work through System.IO, passing paths between folders as
    ''' relative paths joined by "/". CopyFilesTo turns each filter into an anchored,
    ''' case-insensitive regex and keeps the source paths whose file name matches any of them, or
    ''' all paths when no filter is given. It hands that list to the destination's WriteFiles, which
    ''' creates any missing folders and reads each file through the source's OpenFile.
    ''' </summary>
    Public MustInherit Class AbstractFile
        Friend MustOverride ReadOnly Property Exists As Boolean
        Friend MustOverride Function Open(ByVal mode As FileMode, ByVal access As FileAccess) As Stream
    End Class

    Public Class DiskFile
        Inherits AbstractFile

        Private ReadOnly m_fullName As String

        Public Sub New(ByVal fullName As String)
            m_fullName = fullName
        End Sub

        Friend Overrides ReadOnly Property Exists As Boolean
            Get
                Return System.IO.File.Exists(m_fullName)
            End Get
        End Property

        Friend Overrides Function Open(ByVal mode As FileMode, ByVal access As FileAccess) As Stream
            Return New FileStream(m_fullName, mode, access)
        End Function
    End Class

    Public MustInherit Class AbstractFolder

        ''' <summary>Paths of the files in this folder, relative to it, with "/" between folder names.</summary>
        Friend MustOverride Function GetFilePaths(ByVal recursive As Boolean) As IList(Of String)
        Friend MustOverride Function OpenFile(ByVal path As String) As Stream
        Friend MustOverride Sub WriteFiles(ByVal source As AbstractFolder, ByVal paths As IList(Of String), ByVal replace As Boolean)

        ''' <summary>
        ''' Copies this folder's files into destinationFolder, keeping their relative paths. Each filter
        ''' is a file name mask ("*" and "?") matched against the file name; with none, all files go.
        ''' A file that exists in the destination is kept unless replaceExistingFiles is True.
        ''' </summary>
        Public Sub CopyFilesTo(ByVal destinationFolder As AbstractFolder, ByVal recursive As Boolean, ByVal replaceExistingFiles As Boolean, ByVal ParamArray filters() As Object)
            Dim masks As New List(Of Regex)
            For Each filter As Object In filters
                masks.Add(New Regex("^" & Regex.Escape(CStr(filter)).Replace("\*", ".*").Replace("\?", ".") & "$", RegexOptions.IgnoreCase))
            Next

            Dim paths As New List(Of String)
            For Each path As String In GetFilePaths(recursive)
                Dim name As String = path.Substring(path.LastIndexOf("/"c) + 1)
                If masks.Count = 0 OrElse masks.Exists(Function(m) m.IsMatch(name)) Then paths.Add(path)
            Next

            destinationFolder.WriteFiles(Me, paths, replaceExistingFiles)
        End Sub
    End Class

    Public Class DiskFolder
        Inherits AbstractFolder

        Private ReadOnly m_fullName As String

        Public Sub New(ByVal fullName As String)
            m_fullName = System.IO.Path.GetFullPath(fullName)
        End Sub

        Friend Overrides Function GetFilePaths(ByVal recursive As Boolean) As IList(Of String)
            Dim paths As New List(Of String)
            For Each file As String In Directory.GetFiles(m_fullName, "*", If(recursive, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly))
                paths.Add(file.Substring(m_fullName.Length).TrimStart(System.IO.Path.DirectorySeparatorChar).Replace(System.IO.Path.DirectorySeparatorChar, "/"c))
            Next
            Return paths
        End Function

        Friend Overrides Function OpenFile(ByVal path As String) As Stream
            Return System.IO.File.OpenRead(LocalPath(path))
        End Function

        Friend Overrides Sub WriteFiles(ByVal source As AbstractFolder, ByVal paths As IList(Of String), ByVal replace As Boolean)
            For Each path As String In paths
                Dim target As String = LocalPath(path)
                If System.IO.File.Exists(target) AndAlso Not replace Then Continue For
                Directory.CreateDirectory(System.IO.Path.GetDirectoryName(target))
                Using input As Stream = source.OpenFile(path), output As Stream = System.IO.File.Create(target)
                    input.CopyTo(output)
                End Using
            Next
        End Sub

        Private Function LocalPath(ByVal path As String) As String
            Return System.IO.Path.Combine(m_fullName, path.Replace("/"c, System.IO.Path.DirectorySeparatorChar))
        End Function
    End Class

End Namespace
