' Reports facts about the running machine through shared read-only properties, each worked out
' again on every access with nothing cached. Operating system details come from
' System.Environment, processor and video details from registry values under HKEY_LOCAL_MACHINE
' read through the Registry.GetRegKey helper, and memory totals from the kernel32
' GlobalMemoryStatus call filling a MemoryStatus structure. The video properties first look up the
' card's own key in the device map, then read a value under it.
Imports Microsoft.Win32

Public Class Environment

    ''' <summary>
    ''' Passing the structure ByRef hands the API a pointer to it, so the fields are filled in place
    ''' and then read back by the memory properties.
    ''' </summary>
    Private Declare Sub GlobalMemoryStatus Lib "kernel32" (ByRef lpBuffer As MemoryStatus)

Public Shared ReadOnly Property OSName() As String
        Get
            ' Picks a name from the platform family, then from the version numbers.
            Select Case System.Environment.OSVersion.Platform
                Case System.PlatformID.Win32S
                    Return "Win 3.1"

                Case System.PlatformID.Win32Windows
                    Dim Build As Integer = System.Environment.OSVersion.Version.Minor
                    If Build = 0 Then Return "Win95"
                    If Build = 10 Then Return "Win98"
                    If Build = 90 Then Return "WinME"

                    Return "Unknown"

                Case System.PlatformID.Win32NT
                    ' Subtracting 3 turns the major version into a case index. For example,
                    ' version 5.1 gives 5 - 3 = 2, and minor 1 then gives "WinXP". Version 6.1
                    ' gives 3 and lands in Case Else.
                    Select Case System.Environment.OSVersion.Version.Major - 3
                        Case 0
                            Return "NT 3.51"

                        Case 1
                            Return "NT 4.0"

                        Case 2
                            ' A 5.x minor other than 0, 1 or 2 matches no case and leaves this
                            ' Select. It then reaches the final "Unknown OS" return below.
                            Select Case System.Environment.OSVersion.Version.Minor
                                Case 0
                                    Return "Win2000"

                                Case 1
                                    Return "WinXP"

                                Case 2
                                    Return "Win2003"

                            End Select

                        Case Else
                            Return "Unknown OS"
                    End Select

                Case System.PlatformID.WinCE
                    Return "Win CE"

                Case Else
                    Return "Unknown OS"
            End Select

            Return "Unknown OS"
        End Get
    End Property

    Public Shared ReadOnly Property OSMajorVersion() As Integer
        Get
            Return System.Environment.OSVersion.Version.Major
        End Get
    End Property

    Public Shared ReadOnly Property OSMinorVersion() As Integer
        Get
            Return System.Environment.OSVersion.Version.Minor
        End Get
    End Property

    Public Shared ReadOnly Property OSBuildNumber() As Integer
        Get
            Return System.Environment.OSVersion.Version.Build
        End Get
    End Property

    Public Shared ReadOnly Property OSLanguage() As String
        Get
            Return System.Globalization.CultureInfo.CurrentCulture.Name
        End Get
    End Property

    Public Shared ReadOnly Property SystemDirectory() As String
        Get
            Return System.Environment.SystemDirectory
        End Get
    End Property

    Public Shared ReadOnly Property SystemUptime() As Integer
        Get
            ' TickCount counts milliseconds since system start in a signed 32-bit value, so after
            ' about 24.9 days of uptime it wraps to negative.
            Return System.Environment.TickCount
        End Get
    End Property

    Public Shared ReadOnly Property CPUModel() As String
        Get
            ' Only the first processor's key (index 0) is read.
            Return CType(Registry.GetRegKey(RegistryHive.LocalMachine, "HARDWARE\DESCRIPTION\SYSTEM\CentralProcessor\0", "Identifier"), String)
        End Get
    End Property

    Public Shared ReadOnly Property CPUSpeed() As String
        Get
            Return CType(Registry.GetRegKey(RegistryHive.LocalMachine, "HARDWARE\DESCRIPTION\SYSTEM\CentralProcessor\0", "~MHz"), String)
        End Get
    End Property

    Public Shared ReadOnly Property PageFileSize() As Long
        Get
            Dim Buffer As MemoryStatus

            GlobalMemoryStatus(Buffer)

            ' The pointer-sized count goes through UInt64, so the same conversion works in 32- and
            ' 64-bit processes before it becomes a Long.
            Return CLng(Buffer.dwTotalPageFile.ToUInt64)
        End Get
    End Property

    Public Shared ReadOnly Property PhysicalMemory() As Long
        Get
            Dim Buffer As MemoryStatus

            GlobalMemoryStatus(Buffer)

            Return CLng(Buffer.dwTotalPhys.ToUInt64)
        End Get
    End Property

    Public Shared ReadOnly Property AvailableMemory() As Long
        Get
            Dim Buffer As MemoryStatus

            GlobalMemoryStatus(Buffer)

            Return CLng(Buffer.dwAvailPhys.ToUInt64)
        End Get
    End Property

    Public Shared ReadOnly Property VidCardModel() As String
        Get
            ' The Video0 entry holds a kernel-style path beginning with \Registry\Machine\.
            ' Removing that prefix leaves a key path relative to LocalMachine, so
            ' "\Registry\Machine\System\X" becomes "System\X".
            Dim VGA As String = CType(Registry.GetRegKey(RegistryHive.LocalMachine, "HARDWARE\DEVICEMAP\VIDEO", "\Device\Video0"), String)
            Return CType(Registry.GetRegKey(RegistryHive.LocalMachine, VGA.Replace("\Registry\Machine\", ""), "Device Description"), String)
        End Get
    End Property

    Public Shared ReadOnly Property VidCardDriver() As String
        Get
            Dim VGA As String = CType(Registry.GetRegKey(RegistryHive.LocalMachine, "HARDWARE\DEVICEMAP\VIDEO", "\Device\Video0"), String)
            ' This value is read as a string array, and only its first entry is returned.
            Return CType(Registry.GetRegKey(RegistryHive.LocalMachine, VGA.Replace("\Registry\Machine\", ""), "InstalledDisplayDrivers"), String())(0)
        End Get
    End Property

    Public Shared ReadOnly Property VidCardVidMemory() As Integer
        Get
            Dim VGA As String = CType(Registry.GetRegKey(RegistryHive.LocalMachine, "HARDWARE\DEVICEMAP\VIDEO", "\Device\Video0"), String)
            ' The first four bytes of the binary value are read as an Int32 byte count and divided
            ' twice by 1024 to give megabytes, so 268435456 bytes gives 256. The division yields a
            ' Double, which CType rounds to an Integer.
            Return CType(System.BitConverter.ToInt32(CType(Registry.GetRegKey(RegistryHive.LocalMachine, VGA.Replace("\Registry\Machine\", ""), "HardwareInformation.MemorySize"), Byte()), 0) / 1024 / 1024, Integer)
        End Get
    End Property

    Public Shared ReadOnly Property UserName() As String
        Get
            Return System.Environment.UserName
        End Get
    End Property

    Public Shared ReadOnly Property DomainName() As String
        Get
            Return System.Environment.UserDomainName
        End Get
    End Property

    Public Shared ReadOnly Property ComputerName() As String
        Get
            Return System.Environment.MachineName
        End Get
    End Property

    ''' <summary>
    ''' Two 32-bit fields, then six byte counts that are pointer-sized (SIZE_T), in native order.
    ''' </summary>
    Private Structure MemoryStatus
        Public dwLength As Integer
        Public dwMemoryLoad As Integer
        Public dwTotalPhys As UIntPtr
        Public dwAvailPhys As UIntPtr
        Public dwTotalPageFile As UIntPtr
        Public dwAvailPageFile As UIntPtr
        Public dwTotalVirtual As UIntPtr
        Public dwAvailVirtual As UIntPtr
    End Structure
End Class
