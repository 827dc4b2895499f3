Imports Microsoft.Win32


''' <summary>
''' Holds methods to access normal registry functions not available in the framework. 
''' </summary>
''' <remarks>
''' Mostly include methods to deal with the application path and system.
''' </remarks>
Public Class Registry

    ''' <summary>
    ''' Gets a registry key value with the given path and key.
    ''' </summary>
    ''' <param name="Hive">Registry Hive Class to use.</param>
    ''' <param name="Path">Path to Registry Key.</param>
    ''' <param name="Key">Registry Key to retrieve</param>
    ''' <returns>Value of Registry Key.</returns>
    Public Shared Function GetRegKey(ByVal Hive As RegistryHive, ByVal Path As String, ByVal Key As String) As Object

        Dim oBaseKey As RegistryKey = Nothing
        Dim oSubKey As RegistryKey = Nothing
        Dim oReturn As Object = Nothing

        ' A Hive value not listed here leaves oBaseKey as Nothing. OpenSubKey then throws, and
        ' the Catch returns Nothing.
        Select Case Hive
            Case RegistryHive.ClassesRoot
                oBaseKey = Microsoft.Win32.Registry.ClassesRoot
            Case RegistryHive.CurrentConfig
                oBaseKey = Microsoft.Win32.Registry.CurrentConfig
            Case RegistryHive.CurrentUser
                oBaseKey = Microsoft.Win32.Registry.CurrentUser
            Case RegistryHive.DynData
                oBaseKey = Microsoft.Win32.Registry.DynData
            Case RegistryHive.LocalMachine
                oBaseKey = Microsoft.Win32.Registry.LocalMachine
            Case RegistryHive.PerformanceData
                oBaseKey = Microsoft.Win32.Registry.PerformanceData
            Case RegistryHive.Users
                oBaseKey = Microsoft.Win32.Registry.Users
        End Select

        Try

            ' OpenSubKey with one argument opens the key read-only. A missing path and a
            ' missing value both end with Nothing returned, so the result cannot tell them
            ' apart. Values that exist come back in their registry type, for example Integer
            ' for a DWORD.
            oSubKey = oBaseKey.OpenSubKey(Path)
            If Not oSubKey Is Nothing Then
                oReturn = oSubKey.GetValue(Key)
            End If
            oSubKey.Close()

        Catch ex As Exception

            oReturn = Nothing

        Finally

            oSubKey = Nothing
            oBaseKey = Nothing

        End Try

        Return oReturn

    End Function

End Class
