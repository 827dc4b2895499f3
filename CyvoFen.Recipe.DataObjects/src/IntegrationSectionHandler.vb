' Opens a plug-in .config file and builds the Integration it names. LoadIntegration calls
' GetConfig, reads the section named Integration as this type, then calls Create, which loads the
' assembly file from Common2\Bin under the current directory and instantiates the class given by
' the type attribute.
Imports System.Configuration

''' <summary>
''' Derives from ConfigurationSection to create a reusable and scalable way of defining where the Plug-In Assembly resides.
''' </summary>
Public Class IntegrationSectionHandler
    Inherits ConfigurationSection

    Public Shared Function GetConfig(ByVal filePath As String) As System.Configuration.Configuration
        Dim program As System.Configuration.Configuration = Nothing

        ' Set the configuration file path
        Dim fileMap As New ExeConfigurationFileMap()
        fileMap.ExeConfigFilename = filePath

        ' Get the mapped configuration file
        program = ConfigurationManager.OpenMappedExeConfiguration(fileMap, _
          ConfigurationUserLevel.None)

        Return program
    End Function

    <ConfigurationProperty("type")> _
    Public Property AssemblyType() As String
        Get
            Return CStr(Me("type"))
        End Get
        Set(ByVal value As String)
            Me("type") = value
        End Set
    End Property

    <ConfigurationProperty("assembly")> _
    Public Property AssemblyFile() As String
        Get
            Return CStr(Me("assembly"))
        End Get
        Set(ByVal value As String)
            Me("assembly") = value
        End Set
    End Property

    Public Function Create() As Integration
        Dim integrationAssembly As System.Reflection.Assembly

        ' The path follows Environment.CurrentDirectory, not the config file's folder, so a
        ' different working directory means a different Bin folder is searched.
        integrationAssembly = System.Reflection.Assembly.LoadFile(IO.Path.Combine(String.Format("{0}\Common2\Bin", Environment.CurrentDirectory), AssemblyFile))
        ' An unknown type name yields Nothing, and a type that does not derive from Integration
        ' throws InvalidCastException.
        Return DirectCast(integrationAssembly.CreateInstance(AssemblyType), Integration)
    End Function

End Class
