''' <summary>
''' Keeps a list of Image records with case-insensitive lookup by file name, where the first match
''' wins and ItemByFileName returns Nothing if nothing matches, plus GetVariations, which copies the
''' images flagged IsVariationImage into a new list.
''' </summary>
Public Class ImageList
    Inherits NamedTimestampedObjectList(Of Image)

    Public Function ContainsFileName(ByVal FileName As String) As Boolean
        Dim bRes As Boolean = False
        For Each im As Image In Me
            If (im.FileName.ToLower = FileName.ToLower) Then
                bRes = True
                Exit For
            End If
        Next

        Return bRes
    End Function

    Public Function ItemByFileName(ByVal FileName As String) As Image
        Dim i As Image = Nothing
        For Each im As Image In Me
            If (im.FileName.ToLower = FileName.ToLower) Then
                i = im
                Exit For
            End If
        Next

        Return i
    End Function

    Public Function GetVariations() As ImageList
        Dim res As New ImageList

        For Each im As Image In Me
            If (im.IsVariationImage) Then
                res.Add(im)
            End If
        Next

        Return res
    End Function

End Class
