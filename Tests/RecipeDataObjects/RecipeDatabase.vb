Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports CyvoFen.Recipe.DataObjects

''' <summary>
''' The recipe database of the recipe data objects' tests, made from the shipped scripts in the SQL Server stand-in.
''' The process user has an account, so saves are stamped with it.
''' </summary>
Public NotInheritable Class RecipeDatabase

    Private Shared s_ConnectionString As String

    ''' <summary>Makes the database on the first call of the run and points the data objects at it.</summary>
    Public Shared Sub Open(ByVal server As SqlServerFixture)
        Dim cs As String = server.ConnectionString("dataobjects_recipe")
        If cs <> TorreTo.Data.Connectivity.Connection.ConnectionString Then
            s_ConnectionString = cs
            For Each script As String In {"RecipeSystemSchema.sql", "CyvoFen_Recipe_Update.sql"}
                For Each batch As String In Regex.Split(File.ReadAllText(Path.Combine(Folder, "sql", script)), "^\s*GO\s*$", RegexOptions.Multiline)
                    If batch.Trim().Length > 0 Then Scalar(batch)
                Next
            Next
            Scalar("INSERT INTO [Security.Users.Accounts] (UserId, UserName) VALUES (@p0, @p1)", Guid.NewGuid(), Environment.UserName)
            TorreTo.Data.Connectivity.Connection.ConnectionString = cs
        End If
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
    End Sub

    ''' <summary>The test files' folder in the output.</summary>
    Public Shared ReadOnly Property Folder() As String
        Get
            Return Path.Combine(Path.GetDirectoryName(New Uri(GetType(RecipeDatabase).Assembly.CodeBase).LocalPath), "RecipeDataObjects")
        End Get
    End Property

    ''' <summary>Runs SQL on the database directly; the values are @p0, @p1, ...</summary>
    Public Shared Function Scalar(ByVal sql As String, ByVal ParamArray values() As Object) As Object
        Using cn As New SqlConnection(s_ConnectionString), cmd As New SqlCommand(sql, cn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Shared Function Rows(ByVal table As String, ByVal keyColumn As String, ByVal id As Guid) As Integer
        Return CInt(Scalar("SELECT COUNT(*) FROM [" & table & "] WHERE " & keyColumn & "=@p0", id))
    End Function

    ''' <summary>A saved system; its first save gives it the default language English.</summary>
    Public Shared Function NewSystem(ByVal name As String, ByVal ParamArray languages() As String) As RecipeSystem
        Dim s As New RecipeSystem(name)
        s.Save()
        For Each language As String In languages
            s.AppendLanguage(language)
        Next
        If languages.Length > 0 Then s.Save()
        Return s
    End Function

End Class
