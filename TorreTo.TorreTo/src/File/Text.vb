Namespace File
''' <summary>
''' Wraps one file path and reads or writes the whole file as ASCII. Characters above 127 become "?"
''' in both directions.
''' </summary>
Public Class Text
    Implements IDisposable

    Dim m_FileName As String = ""

    Public Sub New(ByVal FileName As String)
        m_FileName = FileName
    End Sub

#Region " Text 'Stream' Read/Write Hell "
    'Read Text From File
    Public Function Read() As String
        Return System.Text.Encoding.ASCII.GetString(IO.GetFileContents(m_FileName))
    End Function

    'Write Text To File
    Public Function Write(ByVal Text As String, ByVal Append As Boolean) As Boolean
        ' Append False replaces the file contents. True adds to the end.
        Return IO.WriteFileContents(m_FileName, System.Text.Encoding.ASCII.GetBytes(Text), Append)
    End Function
#End Region

#Region " IDisposable Support "
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
End Namespace
