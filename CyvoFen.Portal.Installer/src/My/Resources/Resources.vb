Namespace My.Resources

    ''' <summary>
    ''' The installer's resources, embedded in its assembly: the database scripts from their one source
    ''' (CyvoFen/sql and CyvoFen.Recipe.DataObjects/sql) and the banner of the wizard dialogs.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        ''' <summary>The portal database's tables.</summary>
        Friend ReadOnly Property RecipePortalSchema As String
            Get
                Return Text("RecipePortalSchema.sql")
            End Get
        End Property

        ''' <summary>The portal database's seed data.</summary>
        Friend ReadOnly Property RecipePortalData As String
            Get
                Return Text("RecipePortalData.sql")
            End Get
        End Property

        ''' <summary>The recipe database's tables.</summary>
        Friend ReadOnly Property RecipeSystemSchema As String
            Get
                Return Text("RecipeSystemSchema.sql")
            End Get
        End Property

        ''' <summary>The update of the recipe database, run on every install.</summary>
        Friend ReadOnly Property CyvoFen_Recipe_Update As String
            Get
                Return Text("CyvoFen_Recipe_Update.sql")
            End Get
        End Property

        ''' <summary>The banner across the top of the wizard dialogs.</summary>
        Friend ReadOnly Property RecipeInstallBanner As Global.System.Drawing.Bitmap
            Get
                Return New Global.System.Drawing.Bitmap(GetType(Resources).Assembly.GetManifestResourceStream("RecipeInstallBanner.png"))
            End Get
        End Property

        Private Function Text(ByVal name As String) As String
            Using reader As New Global.System.IO.StreamReader(GetType(Resources).Assembly.GetManifestResourceStream(name))
                Return reader.ReadToEnd()
            End Using
        End Function

    End Module

End Namespace
