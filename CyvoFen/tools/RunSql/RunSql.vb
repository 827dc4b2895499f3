''' <summary>
''' Start step of the portal (CyvoFen/start.sh): creates a database on the SQL server and runs
''' T-SQL scripts on it, batch by batch (batches end at GO lines).
'''
'''   mono RunSql.exe "server=127.0.0.1,PORT;uid=...;pwd=...;" database script.sql...
'''
''' With --update it runs the portal's database update (Utilities.Versioning of the site's App.dll) on
''' the portal and the recipe database and lists the versions of their objects:
'''
'''   mono RunSql.exe --update "server=127.0.0.1,PORT;uid=...;pwd=...;" portal-database recipe-database
'''
''' With --resx (a build step of the portal) it writes the parts of update scripts, each from its
''' "-- SQL_name" line to the next, as the string resources "SQL_name" of a .resx; a versioned part,
''' "-- SQL_name (TYPE object, version n)", as the XML that Versioning reads.
'''
'''   mono RunSql.exe --resx Resources.resx update.sql...
''' </summary>
Public Module Program

    Public Function Main(ByVal args As String()) As Integer
        If args.Length >= 2 AndAlso args(0) = "--resx" Then Return WriteResx(args(1), args.Skip(2))
        If args.Length = 4 AndAlso args(0) = "--update" Then Return Update(args(1), args(2), args(3))
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: mono RunSql.exe <connection string> <database> <script>...")
            Return 2
        End If
        Using cn As New SqlConnection(args(0) & "database=master;")
            cn.Open()
            Using cmd As New SqlCommand("CREATE DATABASE [" & args(1).Replace("]", "]]") & "]", cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Using cn As New SqlConnection(args(0) & "database=" & args(1) & ";")
            cn.Open()
            For i As Integer = 2 To args.Length - 1
                For Each batch As String In Regex.Split(File.ReadAllText(args(i)), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    If batch.Trim() = "" Then Continue For
                    Using cmd As New SqlCommand(batch, cn)
                        cmd.ExecuteNonQuery()
                    End Using
                Next
            Next
        End Using
        Return 0
    End Function

    Private Function WriteResx(ByVal resx As String, ByVal scripts As IEnumerable(Of String)) As Integer
        Dim marker As New Regex("^-- (SQL_\w+)(?: \((\w+) ([^,()]+), version (\d+)\))?")
        Using writer As New ResXResourceWriter(resx)
            For Each script As String In scripts
                Dim lines As String() = File.ReadAllLines(script)
                Dim i As Integer = 0
                Do While i < lines.Length
                    Dim m As Match = marker.Match(lines(i))
                    If Not m.Success Then i += 1 : Continue Do
                    Dim part As New Text.StringBuilder
                    Do
                        part.AppendLine(lines(i))
                        i += 1
                    Loop While i < lines.Length AndAlso Not marker.IsMatch(lines(i))
                    If m.Groups(2).Success Then
                        Dim doc As New XmlDocument
                        Dim root As XmlElement = doc.AppendChild(doc.CreateElement("sqlDML"))
                        Dim version As XmlElement = root.AppendChild(doc.CreateElement("version"))
                        version.SetAttribute("type", m.Groups(2).Value)
                        version.InnerText = m.Groups(4).Value
                        root.AppendChild(doc.CreateElement("name")).InnerText = m.Groups(3).Value
                        root.AppendChild(doc.CreateElement("dml")).AppendChild(doc.CreateCDataSection(part.ToString()))
                        writer.AddResource(m.Groups(1).Value, doc.OuterXml)
                    Else
                        writer.AddResource(m.Groups(1).Value, part.ToString())
                    End If
                Loop
            Next
        End Using
        Return 0
    End Function

    Private Function Update(ByVal server As String, ByVal portal As String, ByVal recipe As String) As Integer
        Dim app As Reflection.Assembly = Reflection.Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../site/bin/App.dll"))
        Dim versioning As Type = app.GetType("Utilities.Versioning", True)
        Dim result As Integer = 0
        For Each database As String() In {New String() {"UpdatePortalDatabase", portal}, New String() {"UpdateRecipeDatabase", recipe}}
            Dim connection As String = server & "database=" & database(1) & ";"
            If Not CBool(versioning.GetMethod(database(0)).Invoke(Nothing, New Object() {connection})) Then result = 1
            Console.WriteLine(database(1) & ":")
            Using cn As New SqlConnection(connection), cmd As New SqlCommand("SELECT o.name, p.value FROM sys.extended_properties p INNER JOIN sys.objects o ON o.object_id = p.major_id WHERE p.name = N'Version' ORDER BY o.name", cn)
                cn.Open()
                Using reader As SqlDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        Console.WriteLine("  " & reader.GetString(0) & " " & reader.GetValue(1).ToString())
                    End While
                End Using
            End Using
        Next
        Return result
    End Function

End Module
