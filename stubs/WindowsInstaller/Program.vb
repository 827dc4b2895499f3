' Stand-in for Windows Installer (not on these machines) running the installer classes of an assembly as
' a custom action, the way a setup's custom action hands them its data. Mono's installutil can't stand in:
' it takes no /NAME=VALUE parameters and leaves the installers' Context unset.
'
'   mono WindowsInstaller.exe <assembly> [/NAME=VALUE ...]
'
' Each public class of the assembly that derives from Installer and is marked RunInstaller(True) gets a
' Context with the parameters as given (Mono's InstallContext would keep the slash in the names and
' change the values) and assemblypath, the assembly's full path; then Install and Commit. An exception
' rolls it back, is written to standard error and ends with exit code 1.

Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.IO
Imports System.Reflection

Public Module Program

    Public Function Main(ByVal args As String()) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: mono WindowsInstaller.exe <assembly> [/NAME=VALUE ...]")
            Return 2
        End If
        Dim assemblyPath As String = Path.GetFullPath(args(0))
        For Each type As Type In Assembly.LoadFrom(assemblyPath).GetExportedTypes()
            Dim run = CType(Attribute.GetCustomAttribute(type, GetType(RunInstallerAttribute)), RunInstallerAttribute)
            If Not type.IsSubclassOf(GetType(Installer)) OrElse run Is Nothing OrElse Not run.RunInstaller Then Continue For
            Dim state As New Hashtable
            Using installer As Installer = CType(Activator.CreateInstance(type), Installer)
                installer.Context = New InstallContext()
                For Each parameter As String In args.Skip(1)
                    Dim pair As String() = parameter.TrimStart("/"c, "-"c).Split({"="c}, 2)
                    installer.Context.Parameters(pair(0)) = If(pair.Length = 2, pair(1), "")
                Next
                installer.Context.Parameters("assemblypath") = assemblyPath
                Try
                    installer.Install(state)
                    installer.Commit(state)
                Catch ex As Exception
                    Console.Error.WriteLine(type.FullName & ": " & ex.Message)
                    installer.Rollback(state)
                    Return 1
                End Try
            End Using
        Next
        Return 0
    End Function

End Module
