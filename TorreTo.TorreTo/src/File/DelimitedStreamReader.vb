Imports System.IO
Imports TorreTo

Namespace File
''' <summary>
''' Classe d'accès au données présentant un séparateurs caractère (CSV)
''' </summary>
''' <remarks></remarks>
Public Class DelimitedStreamReader
    Private m_Reader As StreamReader
    Private m_FileStream As FileStream
    Private m_strLine As String
    Private m_strColumns() As String
    Private m_charSeperator As Char
    Private m_blnEOF As Boolean

    ''' <summary>
    ''' Initialise un lecteur 
    ''' </summary>
    ''' <param name="strFile"></param>
    ''' <param name="tokenSeperator"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal strFile As String, ByVal tokenSeperator As Char)
        ' The file is opened read-only at construction, so a missing or locked file throws from
        ' New.
        m_FileStream = New FileStream(strFile, FileMode.Open, FileAccess.Read)
        m_Reader = New StreamReader(m_FileStream)
        m_charSeperator = tokenSeperator
        m_blnEOF = False
    End Sub
    ''' <summary>
    ''' Ligne courante du lecteur
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LineText() As String
        Get
            Return m_strLine
        End Get
    End Property
    ''' <summary>
    ''' Representation sous forme de colonnes (champs, propriétés) de la ligne courante du lecteur
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Columns() As String()
        Get
            Return m_strColumns
        End Get
    End Property
    ''' <summary>
    ''' Caractère de separation des colonnes dans le fichier
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Seperator() As Char
        Get
            Return m_charSeperator
        End Get
        Set(ByVal value As Char)
            m_charSeperator = value
        End Set
    End Property
    ''' <summary>
    ''' Indique la fin du fichier
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property EOF() As Boolean
        Get
            Return m_blnEOF
        End Get
    End Property
    ''' <summary>
    ''' Lit une ligne dans le lecteur
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadLine() As Boolean
        ' EOF is set only by a call that finds nothing left. After the last line is read it stays
        ' False until ReadLine is called once more.
        If (m_Reader.Peek > -1) Then
            m_strLine = m_Reader.ReadLine
            ' Splitting has no quote handling, so a quoted separator still splits the line. An
            ' empty line gives one empty column. The current Seperator is used on each call.
            m_strColumns = m_strLine.Split(Seperator)
            Return True
        Else
            m_blnEOF = True
            Return False
        End If

    End Function

    ''' <summary>
    ''' Disposition du lecteur
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Dispose()
        ' The class does not implement IDisposable, so Using cannot call this. Repeated calls do
        ' nothing, because both fields are set to Nothing.
        If (Not m_Reader Is Nothing) Then
            m_Reader.Close()
            m_Reader = Nothing
        End If
        If (Not m_FileStream Is Nothing) Then
            m_FileStream.Close()
            m_FileStream = Nothing
        End If
    End Sub
End Class
End Namespace
