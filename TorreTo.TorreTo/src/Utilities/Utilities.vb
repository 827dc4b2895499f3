Imports System
Imports System.IO
Imports System.Diagnostics
Imports System.Threading
Imports System.Reflection
Imports System.Security
Imports System.Security.Cryptography

Namespace Utilities
    ''' <summary>
    ''' Shared helpers; the class holds no state.
    ''' </summary>
    Public Class Utilities

        ''' <summary>
        ''' A blocking shell command. set to wait for the process to be completed.
        ''' </summary>
        ''' <param name="Application">The application to run</param>
        ''' <param name="Args">The argument to pass to the application</param>
        ''' <param name="Wait">If the shell should wait for the application to end before continueing</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function Shell(ByVal Application As String, ByVal Args As String, Optional ByVal Wait As Boolean = False) As Boolean

            Try

                Using p As New Process()
                Dim spInfo As New ProcessStartInfo()

                ' UseShellExecute defaults to True here, so Application may be a document or a
                ' program the shell can find.
                spInfo.FileName = Application
                spInfo.Arguments = Args
                p.StartInfo = spInfo
                p.Start()

                ' Polls HasExited about once a millisecond, blocking the calling thread until the
                ' process ends.
                If Wait Then
                    While Not p.HasExited
                        Thread.Sleep(1)
                    End While
                End If
                End Using

                ' True means the process started, not that it succeeded; the exit code is not
                ' read.
                Return True

            Catch
                ' Any failure to start, such as a missing file, returns False instead of throwing.
                Return False
            End Try

        End Function


        ''' <summary>
        ''' Sends an email via smtp
        ''' </summary>
        ''' <param name="SMTPServer">The smtp server to use</param>
        ''' <param name="To">The To addresses</param>
        ''' <param name="From">The From addresses</param>
        ''' <param name="Subject">The email subject</param>
        ''' <param name="Body">The Emails Body</param>
        ''' <param name="IsHTML">If the body is in HTML format</param>
        ''' <returns>Returns a success value</returns>
        ''' <remarks>This function will not proccess To: by \t, ;, space. Only by commas.</remarks>
        Public Shared Function SendEmail(ByVal SMTPServer As String, ByVal [To] As String, ByVal From As String, ByVal Subject As String, ByVal Body As String, Optional ByVal IsHTML As Boolean = False) As Boolean

            Try

                ' This MailMessage constructor accepts several recipients separated by commas; a
                ' malformed address throws and the function returns False.
                Using newMsg As New System.Net.Mail.MailMessage(From, [To], Subject, Body)
                newMsg.IsBodyHtml = IsHTML
                ' Only the server name is given, so the port and credentials come from SmtpClient
                ' defaults and the application configuration.
                Using newMail As New System.Net.Mail.SmtpClient(SMTPServer)
                newMail.Send(newMsg)
                End Using
                End Using

                Return True

            Catch

                ' Any send failure, including an unreachable server, returns False.
                Return False

            End Try

        End Function

        ''' <summary>
        ''' Runs a function from within a custom dll.
        ''' </summary>
        ''' <param name="Path">The path to the dll</param>
        ''' <param name="Function">The function within the dll to launch</param>
        ''' <param name="Args">The argument to pass to the dll.</param>
        ''' <returns>Returns, false on error, and other on success.</returns>
        ''' <remarks></remarks>
        Public Shared Function DLLFunction(ByVal Path As String, ByVal [Function] As String, ByVal Args() As Object) As Object

            Return Nothing 'fail

        End Function

        ''' <summary>
        ''' Compiles a visual basic code into a assembly<BR></BR>
        ''' Supports dynamically creating new .dll within a folder.
        ''' </summary>
        ''' <param name="Code">Code to compile to assembly</param>
        ''' <param name="OutputDLL">If to include a dll in a directory with code within</param>
        ''' <returns>Returns the assembly</returns>
        ''' <remarks></remarks>
        Public Shared Function CompileToAssembly(ByVal Code As String, ByVal OutputDLL As Boolean) As Assembly

            Return Nothing

        End Function

        ''' <summary>
        ''' Returns an object from a dll within a path.
        ''' </summary>
        ''' <param name="ObjectName">The object to return.</param>
        ''' <param name="Path">The path to the .dll</param>
        ''' <returns>Returns nothing on failure.</returns>
        ''' <remarks></remarks>
        Public Shared Function GetObject(ByVal ObjectName As String, ByVal Path As String, Optional ByVal Args() As Object = Nothing) As Object

            Dim thisAssembly As System.Reflection.Assembly

            'see if file exists
            If Not ObjectName = "" And IO.File.Exists(Path) Then
                ' LoadFile requires an absolute path; a relative Path that File.Exists accepts
                ' still throws here, and nothing catches it.
                thisAssembly = System.Reflection.Assembly.LoadFile(Path)
                If Not Args Is Nothing Then

                    ' With arguments, the type name is matched ignoring case and a constructor
                    ' matching Args is chosen.
                    Return thisAssembly.CreateInstance(ObjectName, True, BindingFlags.Default, Nothing, Args, Nothing, Nothing)

                Else
                    ' Without arguments the lookup is case-sensitive and needs the full name with
                    ' namespace; an unknown name returns Nothing.
                    GetObject = thisAssembly.CreateInstance(ObjectName) 'objectname = the name of the actual object declared in the .dll
                    Exit Function

                End If

            End If

            'else return nothing
            Return Nothing

        End Function

        ''' <summary>
        ''' Creates an new instance of a object. Handles contructor procedures without the new needing
        ''' to be passed for an overloaded object.
        ''' </summary>
        ''' <param name="ObjectType">The type of object to create.</param>
        ''' <param name="args">Arguments to the constructor.</param>
        ''' <returns>Returns an object if created, nothing otherwise.</returns>
        ''' <remarks>If you want to create a new object from a string without a type, or from a DLL, try the GetObject function!</remarks>
        Public Shared Function CreateObject(ByVal ObjectType As Type, Optional ByVal args() As Object = Nothing) As Object

            ' create a new object based on the type we got passed
            If Not args Is Nothing Then
                ' Needs a public constructor matching args; exceptions from Activator are not
                ' caught here.
                Return Activator.CreateInstance(ObjectType, args)
            Else
                ' Nothing for args selects the public parameterless constructor.
                Return Activator.CreateInstance(ObjectType)
            End If

        End Function

        ''' <summary>
        ''' Determines if a previous instance of processes "ApplicationName.exe" or "ApplicationName" (no extension) is running.
        ''' </summary>
        ''' <param name="ApplicationName">The application to check if already running (usually Process.GetCurrentProcess.Name (locating and also calling .ToLower</param>
        ''' <returns>Returns a value indicating whether or not the previous instance exists.</returns>
        ''' <remarks></remarks>
        Public Shared Function PrevInstance(ByVal ApplicationName As String) As Boolean

            Dim processes() As Process = Nothing

            Try

                ' get a list of all processes in the task manager
                processes = Process.GetProcessesByName(ApplicationName)

                ' GetProcessesByName matches names without the .exe extension. The calling process
                ' is not counted, so passing its own name looks only for other instances.
                Dim currentId As Integer = Process.GetCurrentProcess().Id
                Dim others As Integer = 0
                For Each proc As Process In processes
                    If proc.Id <> currentId Then others += 1
                Next
                If Not others < 1 Then


                    ' previous instance
                    Return True

                Else

                    ' one doesnt exist
                    Return False


                End If

            Catch ex As Exception

                ' Any error while listing processes is reported as no previous instance.
                Return False

            Finally

                ' deep destroy
                processes = Nothing

            End Try

        End Function


        ''' <summary>
        ''' Class to obtain CRC32 value of single file.<BR></BR>
        ''' Public Class CRC32, uses a private class derived from the crypto algorithim.
        ''' </summary>
        ''' <remarks></remarks>
        Public Class CRC32


            Public Shared Function GetCRC32(ByVal FileName As String) As String

                'Code needs usage of classes data, IO, Text, Security and Security.Crytography.

                Dim clsCRC32 As New CRC32Algorithm()

                Dim CRCcode As String
                Dim CRCnum As Integer


                ' FileMode.Open fails if the file does not exist. The file is opened for reading
                ' only.
                Dim oFileStream As New FileStream(FileName, FileMode.Open, FileAccess.Read)

                ' ComputeHash returns the four bytes BitConverter made from the final value, so
                ' ToInt32 on the same machine restores it.
                CRCnum = BitConverter.ToInt32(clsCRC32.ComputeHash(oFileStream), 0)

                oFileStream.Close()

                ' Eight uppercase hex digits with leading zeros: &HABCD gives 0000ABCD, and -1
                ' gives FFFFFFFF.
                CRCcode = String.Format("{0:X8}", CRCnum)

                Return CRCcode

            End Function

            Private Class CRC32Algorithm
                Inherits HashAlgorithm

                ''' <summary>
                ''' As unsigned this is &amp;HEDB88320, the bit-reversed form of the standard CRC-32
                ''' polynomial.
                ''' </summary>
                Private Const _DefaultPolynomial As Integer = -306674912
                Dim _Table() As Integer
                Dim _CRC32 As Integer = -1
                Dim _Polynomial As Integer

                Public Sub New()
                    ' A 32-bit hash, so HashFinal returns four bytes.
                    Me.HashSizeValue = 32
                    _Polynomial = _DefaultPolynomial

                    Initialize()
                End Sub

                Public Sub New(ByVal Polynomial As Integer)
                    _Polynomial = Polynomial
                End Sub

                ' This method is defined by the abstract base class HashAlgorithm
                Protected Overrides Sub HashCore(ByVal array As Byte(), ByVal ibStart As Integer, ByVal cbSize As Integer)

                    Dim i As Integer

                    Dim count As Integer = (cbSize - 1)

                    For i = 0 To count

                        ' The table index is the low byte of the register XORed with the input
                        ' byte.
                        Dim pos As Integer = (_CRC32 And &HFF) Xor array(i)
                        ' VB has no unsigned shift on Integer. Clearing the low byte makes \ &H100
                        ' exact, and the &HFFFFFF mask drops the copied sign bits, giving a
                        ' logical shift right by 8. For example, &HFFFFFFFF becomes &H00FFFFFF.
                        _CRC32 = ((_CRC32 And &HFFFFFF00) \ &H100) And &HFFFFFF
                        _CRC32 = _CRC32 Xor _Table(pos)

                    Next
                End Sub


                Protected Overrides Function HashFinal() As Byte()
                    ' Inverting the register is the final all-ones XOR.
                    Dim hashBuffer As Byte() = BitConverter.GetBytes(Not _CRC32)

                    Return hashBuffer
                End Function


                Public Overrides Sub Initialize()
                    ' &HFFFFFFFF is -1 as an Integer, so the register starts with all bits set.
                    _CRC32 = &HFFFFFFFF
                    _Table = BuildTable(_Polynomial)
                End Sub

                Private Shared Function BuildTable(ByVal Polynomial As Integer) As Integer()
                    Dim i As Integer
                    Dim j As Integer

                    ' Upper bound 255 gives one entry per byte value.
                    Dim table(255) As Integer

                    For i = 0 To 255

                        Dim value As Integer = i

                        For j = 0 To 7

                            If (value And 1) = 1 Then
                                ' The same logical shift, by one bit: the Long mask keeps the low
                                ' 31 bits of the sign-extended quotient, so the top bit becomes 0.
                                value = CInt(((value And &HFFFFFFFE) \ 2L) And &H7FFFFFFFL)
                                ' XOR in the polynomial only when the bit shifted out was 1.
                                value = value Xor Polynomial
                            Else
                                value = CInt(((value And &HFFFFFFFE) \ 2L) And &H7FFFFFFFL)
                            End If

                        Next

                        table(i) = value

                    Next
                    Return table
                End Function

            End Class

        End Class

    End Class

End Namespace
