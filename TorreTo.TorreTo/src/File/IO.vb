Imports System.IO
Imports System.Reflection

Namespace File
''' <summary>
''' Classe de gestion de fichier et interface d’accès aux assembleurs
''' </summary>
''' <remarks></remarks>
Public Class IO
    ''' <summary>
    ''' Retourne le contenu d'un fichier
    ''' </summary>
    ''' <param name="FileName">Nom du fichier</param>
    ''' <returns>Contenu du fichier</returns>
    ''' <remarks></remarks>
    Public Shared Function GetFileContents(ByVal FileName As String) As Byte()
        Dim objStreamReader As StreamReader = Nothing

        Try
            ' The StreamReader is used only for its BaseStream. No text decoding takes place, so
            ' the bytes come back raw, including any BOM.
            objStreamReader = New StreamReader(FileName)

            SyncLock objStreamReader

                ' An upper bound of Length - 1 gives exactly Length bytes, so a 10-byte file gives
                ' indexes 0 to 9 and an empty file a zero-length array. Files over
                ' Integer.MaxValue bytes overflow CInt.
                Dim objFileContents(CInt(objStreamReader.BaseStream.Length - 1)) As Byte
                objStreamReader.BaseStream.Read(objFileContents, 0, CInt(objStreamReader.BaseStream.Length))
                objStreamReader.Close()

                Return (objFileContents)

            End SyncLock

        Catch ex As Exception

            Throw ex

        Finally
            If (Not objStreamReader Is Nothing) Then
                objStreamReader.Close()
            End If
            objStreamReader = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Retourne le contenu d'une ressource
    ''' </summary>
    ''' <param name="ResourceName">Nom de la ressource</param>
    ''' <returns>Contenu de la ressource</returns>
    ''' <remarks>Voir Réflexion .NET</remarks>
    Public Shared Function GetResourceContents(ByVal ResourceName As String) As Byte()
        Dim CurrentAssembly As [Assembly] = Nothing
        Dim ResourceContent() As Byte = Nothing
        Dim stResource As Stream = Nothing

        Try
            CurrentAssembly = [Assembly].GetExecutingAssembly
            ' The resource name is looked up in this library's assembly, not the caller's. An
            ' unknown name gives a Nothing stream, and Length then throws into the Catch below.
            stResource = CurrentAssembly.GetManifestResourceStream(ResourceName)
            ReDim ResourceContent(CInt(stResource.Length - 1))
            stResource.Read(ResourceContent, 0, CInt(stResource.Length))
            stResource.Close()
        Catch ex As Exception
            stResource = Nothing
        Finally
            CurrentAssembly = Nothing
            stResource = Nothing
        End Try

        ' Nothing on any failure, so callers must check before use.
        Return (ResourceContent)
    End Function
    ''' <summary>
    ''' Retourne un objet Stream sur une ressource
    ''' </summary>
    ''' <param name="ResourceName">Nom de la ressource</param>
    ''' <returns>Objet Stream ainsi créé</returns>
    ''' <remarks></remarks>
    Public Shared Function GetResourceStream(ByVal ResourceName As String) As Stream
        Dim objAssembly As [Assembly]

        Try
            objAssembly = [Assembly].GetExecutingAssembly
            ' Nothing for an unknown name. The caller owns the stream and must close it.
            Return (objAssembly.GetManifestResourceStream(ResourceName))
        Catch ex As Exception
            Return (Nothing)
        Finally
            objAssembly = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Retourne un objet Stream sur un fichier
    ''' </summary>
    ''' <param name="FileName">Chemin d'acces au fichier</param>
    ''' <returns>Objet Stream ainsi créé</returns>
    ''' <remarks></remarks>
    Public Shared Function GetFileStream(ByVal FileName As String) As Stream
        Dim objStreamReader As StreamReader

        Try
            objStreamReader = New StreamReader(FileName)
            ' The caller must close the returned stream, since it is the file handle. Nothing is
            ' returned if the file cannot be opened.
            Return (objStreamReader.BaseStream)

        Catch ex As Exception
            Return (Nothing)

        End Try
    End Function
    ''' <summary>
    ''' Ecrit un fichier a partir d'un contenu
    ''' </summary>
    ''' <param name="FileName">Chemin d'acces au fichier</param>
    ''' <param name="Contents">Contenu a ecrire</param>
    ''' <param name="Append">true pour ajouter en fin de fichier, false pour ecraser le fichier s'il existe.</param>
    ''' <returns>True/False - Etat de la sauvegarde</returns>
    ''' <remarks></remarks>
    Public Shared Function WriteFileContents(ByVal FileName As String, _
                ByVal Contents() As Byte, ByVal Append As Boolean) As Boolean
        Dim objFileContentWriter As System.IO.StreamWriter = Nothing
        Dim ReturnCode As Boolean = False

        Try
            'Ouverture du fichier et positionnement sur la fin (Append)
            objFileContentWriter = New System.IO.StreamWriter(FileName, Append)

            SyncLock objFileContentWriter
                ' False is returned only when the stream is not writable. A failing Write throws
                ' rather than returning False.
                If objFileContentWriter.BaseStream.CanWrite() Then
                    ReturnCode = True
                    'Ecriture du contenu
                    objFileContentWriter.BaseStream.Write(Contents, 0, Contents.Length)
                    objFileContentWriter.Flush()
                End If
            End SyncLock

        Catch ex As Exception
            Throw ex

        Finally
            If (Not objFileContentWriter Is Nothing) Then
                ' Runs on the failure path too, so the file is closed even when the write throws.
                objFileContentWriter.Close()
                objFileContentWriter = Nothing
            End If
        End Try

        Return (ReturnCode)
    End Function
End Class
End Namespace
