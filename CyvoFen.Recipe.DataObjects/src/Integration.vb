Imports System.IO
Imports System.Reflection

''' <summary>
''' The <c>Integration</c> class is an abstract class (MustInherit) to provide a structure for integration type classes.
''' </summary>
''' <example>The following example shows the minimum code implementation required to get an integration to retrieve recipes
'''    <code>
'''Imports System.Collections.Generic
'''Imports System.Diagnostics
'''Imports System.Xml
''' 
'''Namespace CyvoFen.Recipe.DataObjects
'''    Public Class ExampleIntegration
'''        Inherits CyvoFen.Recipe.DataObjects.Integration
''' 
'''        Public Overrides Function GetRecipes(ByRef MessagesList As List(Of String), ByRef WarningsList As List(Of String), ByRef ErrorsList As List(Of String)) As CyvoFen.Recipe.DataObjects.NamedTimestampedObjectList(Of Recipe)
'''            Return New NamedTimestampedObjectList(Of Recipe)
'''        End Function
''' 
'''    End Class
'''End Namespace
'''    </code>
'''</example>

Public MustInherit Class Integration

    ''' <summary>
    ''' SaveRecipes raises only the three recipe events, just before each save. The group,
    ''' viewer-group and integration events fire only through the protected On methods below.
    ''' </summary>
    Public Event RecipeAdded(ByVal sender As Object, ByVal e As CyvoFen.Recipe.DataObjects.RecipeStatusEventArgs)
    Public Event RecipeUpdated(ByVal sender As Object, ByVal e As CyvoFen.Recipe.DataObjects.RecipeStatusEventArgs)
    Public Event RecipeDisabled(ByVal sender As Object, ByVal e As CyvoFen.Recipe.DataObjects.RecipeStatusEventArgs)
    Public Event RecipeGroupAdded(ByVal sender As Object, ByVal e As CyvoFen.Recipe.dataobjects.RecipeGroupStatusEventArgs)
    Public Event RecipeGroupUpdated(ByVal sender As Object, ByVal e As CyvoFen.Recipe.dataobjects.RecipeGroupStatusEventArgs)
    Public Event RecipeGroupDisabled(ByVal sender As Object, ByVal e As CyvoFen.Recipe.dataobjects.RecipeGroupStatusEventArgs)
    Public Event ViewerGroupAdded(ByVal sender As Object, ByVal e As CyvoFen.Recipe.dataobjects.ViewerGroupStatusEventArgs)
    Public Event ViewerGroupUpdated(ByVal sender As Object, ByVal e As CyvoFen.Recipe.dataobjects.ViewerGroupStatusEventArgs)
    Public Event ViewerGroupDisabled(ByVal sender As Object, ByVal e As CyvoFen.Recipe.dataobjects.ViewerGroupStatusEventArgs)
    Public Event RecipeIntegrationError(ByVal sender As Object, ByVal e As RecipeStatusEventArgs, ByVal ex As Exception)
    Public Event RecipeIntegrationWarning(ByVal sender As Object, ByVal message As String)
    Public Event RecipeIntegrationMessage(ByVal sender As Object, ByVal message As String)


    ''' <summary>
    ''' SaveRecipes needs this set and stored. AddRecipeMedia reads it through the
    ''' overridable RecipeSystem property.
    ''' </summary>
    Private m_RecipeSystem As RecipeSystem = Nothing
    ''' <summary>
    ''' Within the Audit code this will be a private variable we can set that is to return what is retrieved the first time we call it.
    ''' Then we can define a public interface for it, as below.
    ''' </summary>
    ''' <remarks></remarks>
    Private m_RetrievedRecipes As NamedTimestampedObjectList(Of Recipe) = Nothing


    ''' <summary>
    ''' Named in this way to make sure that code will not funciton with it unless it is completely thought out 
    ''' (i.e. all it does is decide what to do about named recipes after the import)
    ''' </summary>
    ''' <remarks></remarks>
    Private m_ImportDuplicateMediaName As Boolean = True


    ''' <summary>
    ''' Each instance gets its own dictionaries. The ReadOnly properties hand out these same
    ''' instances, so callers change them in place.
    ''' </summary>
    Private m_RecipeVariations As New Dictionary(Of Integer, List(Of Integer))
    Private m_RecipeGroups As New Dictionary(Of Integer, RecipeGroup)
    Private m_ViewerGroups As New Dictionary(Of Integer, ViewerGroup)

    ''' <summary>
    ''' Stays Guid.Empty until a caller assigns one.
    ''' </summary>
    Private m_DefaultVariationImageId As Guid = Guid.Empty

    ''' <summary>
    ''' Must be overriden in the child classes and returns the system specific ConfigurationPage
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>This is only way we can work around interfaces with creatable shared methods as its not possible in VB.NET to define interfaces and Shared methods at the moment</remarks>
    Public MustOverride ReadOnly Property ConfigPage() As Type

    ''' <summary>
    ''' Function responsible for seeking out and creating RecipeObjects from the target integration. 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public MustOverride Function GetRecipes(ByRef MessagesList As List(Of String), ByRef WarningsList As List(Of String), ByRef ErrorsList As List(Of String)) As NamedTimestampedObjectList(Of Recipe)


    Public Overridable Property RecipeSystem() As RecipeSystem
        Get
            Return m_RecipeSystem
        End Get
        Set(ByVal value As RecipeSystem)
            m_RecipeSystem = value
        End Set
    End Property

    Public Overridable ReadOnly Property Description() As String
        Get
            ' The plug-in assembly must carry an AssemblyDescriptionAttribute. Without one,
            ' indexing (0) on the empty array throws.
            Return (DirectCast(Me.GetType().Assembly.GetCustomAttributes(GetType(System.Reflection.AssemblyDescriptionAttribute), True)(0), System.Reflection.AssemblyDescriptionAttribute)).Description
        End Get
    End Property

    Public Overridable ReadOnly Property Version() As System.Version
        Get
            Return New System.Version((DirectCast(Me.GetType().Assembly.GetCustomAttributes(GetType(System.Reflection.AssemblyFileVersionAttribute), True)(0), System.Reflection.AssemblyFileVersionAttribute)).Version)
        End Get
    End Property

    Public Overridable ReadOnly Property FullName() As String
        Get
            ' This comes from the subclass's assembly, not from this base assembly, because
            ' GetType() returns the runtime type.
            Return Me.GetType().Assembly.FullName
        End Get
    End Property

    Public Overridable Property RetrievedRecipes()
        Get
            ' GetRecipes runs on first read only. Its messages, warnings and errors go to
            ' throwaway lists. Setting Nothing makes the next read fetch again.
            If m_RetrievedRecipes Is Nothing Then
                m_RetrievedRecipes = GetRecipes(New List(Of String), New List(Of String), New List(Of String))
            End If
            Return m_RetrievedRecipes
        End Get
        Set(ByVal value)
            m_RetrievedRecipes = value
        End Set
    End Property

    ''' <summary>
    ''' Flags whether or not to import duplicate media be named the same as that already in the database
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Property ImportDuplicateMediaName() As Boolean
        Get
            Return m_ImportDuplicateMediaName
        End Get
        Set(ByVal value As Boolean)
            m_ImportDuplicateMediaName = value
        End Set
    End Property
    ''' <summary>
    ''' Containing Dictionary of RecipeVariations by RecipeId
    ''' key = recipeId
    ''' value = list of variationIds
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property RecipeVariations() As Dictionary(Of Integer, List(Of Integer))
        Get
            Return m_RecipeVariations
        End Get
    End Property
    ''' <summary>
    ''' Containing Dictionary of RecipeGroups by RecipeGroupId
    ''' key = RecipeGroupId
    ''' value = RecipeGroup
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property RecipeGroups() As Dictionary(Of Integer, RecipeGroup)
        Get
            Return m_RecipeGroups
        End Get
    End Property
    ''' <summary>
    ''' Containing Dictionary of ViewerGroups by ViewerGroupId
    ''' key = ViewerGroupId
    ''' value = ViewerGroup
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ViewerGroups() As Dictionary(Of Integer, ViewerGroup)
        Get
            Return m_ViewerGroups
        End Get
    End Property


    ''' <summary>
    ''' defines the DefaultVariationImageId that can be used when saving recipe
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DefaultVariationImageId() As Guid
        Get
            Return m_DefaultVariationImageId
        End Get
        Set(ByVal value As Guid)
            m_DefaultVariationImageId = value
        End Set
    End Property

    ''' <summary>
    ''' Flags whether the integration performs post processing
    ''' Overriden in the inherited integrtation to do its own processing 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property PostProcess()
        Get
            Return False
        End Get
    End Property


    ''' <summary>
    ''' find all .config files in directory, read the config section handler and create that object
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetIntegrations(ByVal directory As String) As List(Of Integration)
        Dim IntegrationList As New List(Of Integration)
        Dim fileName As String
        Dim loadedIntegration As Integration
        ' Only the top level of the directory is scanned. An exception from one file stops the
        ' scan, and nothing is returned for any file.
        For Each fileName In System.IO.Directory.GetFiles(directory, "*.config")
            loadedIntegration = LoadIntegration(fileName)
            ' Files without a usable Integration section return Nothing and are skipped.
            If Not (loadedIntegration Is Nothing) Then IntegrationList.Add(loadedIntegration)
        Next
        Return IntegrationList

    End Function

    ''' <summary>
    ''' Determine whether the plug-in exists; if so, load the Integration object from it
    ''' </summary>
    ''' <param name="filePath">Fully qualified path pointing to the plug-in config file</param>
    ''' <returns>An Integration object if successful (or any exceptions generated by the Integration)
    ''' otherwise, Nothing</returns>
    ''' <remarks>The plug-in assembly must exist in the Common2\Bin directory below the current directory</remarks>
    Public Shared Function LoadIntegration(ByVal filePath As String) As Integration
        Dim loadedIntegration As Integration = Nothing
        Dim s As System.Configuration.Configuration = IntegrationSectionHandler.GetConfig(filePath)

        If Not s Is Nothing Then
            ' The config file must declare the "Integration" section with this handler type. A
            ' section of another type gives Nothing through TryCast.
            Dim settings As IntegrationSectionHandler = TryCast(s.GetSection("Integration"), IntegrationSectionHandler)
            ' Load and cast errors from Create are not caught here and reach the caller.
            If Not (settings Is Nothing) Then loadedIntegration = settings.Create
        End If

        Return loadedIntegration
    End Function

    ''' <summary>
    ''' Calls GetRecipes() then iterates through the objects, saving each one
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function SaveRecipes() As Boolean
        Dim result As Boolean = True

        ' This check sits outside the Try, so the exception reaches the caller instead of turning
        ' into a False result.
        If m_RecipeSystem Is Nothing OrElse m_RecipeSystem.IsNew Then
            Throw New RecipeSystemNotDefinedException
        End If


        Try

            ' This calls GetRecipes directly, so the cache behind RetrievedRecipes is neither used
            ' nor updated.
            For Each r As Recipe In GetRecipes(New List(Of String), New List(Of String), New List(Of String))
                ' The system is assigned before the events, so handlers see it.
                r.System = m_RecipeSystem
                If r.IsNew Then
                    ' Handlers run before Save, so a new recipe is not stored yet when they see it.
                    OnRecipeAdded(New RecipeStatusEventArgs(r))
                ElseIf Not r.IsNew Then
                    If r.Disabled Then
                        ' A disabled recipe raises RecipeDisabled and then RecipeUpdated.
                        OnRecipeDisabled(New RecipeStatusEventArgs(r))
                    End If
                    OnRecipeUpdated(New RecipeStatusEventArgs(r))
                End If

                r.Save(True)
            Next
        Catch ex As Exception
            ' Debug.Assert shows only in debug builds. In release builds the failure is visible
            ' only as the False result. Recipes saved before the failing one stay saved.
            Debug.Assert(False, ex.ToString)
            result = False
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Default implementation that returns true and performs no actions
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Can be overridden for integrations implementing post processing</remarks>
    Public Overridable Function DoPostProcess() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' mediaName and fileName must not be Nothing, because their Length is read before any check.
    ''' Any image returned has been added only to RecipeSystem.Images. Linking it to the recipe is
    ''' left to the caller. Nothing means the recipe already references the media, or that a
    ''' data image was requested without a stream.
    ''' </summary>
    Protected Overridable Function AddRecipeMedia(ByVal recipe As Recipe, ByVal mediaName$, ByVal fileName$, ByVal mediaType As Image.ImageTypes, Optional ByVal mediaStream As Stream = Nothing) As Image
        Dim imageInSystem As Image = Nothing
        Dim imageInRecipe As RecipeImage


        ' Trimming the File Name and Media Name to the size available in the Database if it is more than that. This would help preventing exceptions
        If mediaName.Length > 50 Then
            ' For example, a 60-character name keeps its first 50 characters.
            mediaName = mediaName.Substring(0, 50)
        End If
        If fileName.Length > 1000 Then
            fileName = fileName.Substring(0, 1000)
        End If


        ' See if the media is represented already
        If ImportDuplicateMediaName = False Then
            ' The lookup uses the shortened file name. With the default of True this lookup is
            ' skipped, and every call adds a new image.
            imageInSystem = RecipeSystem.Images.ItemByFileName(fileName)
        End If


        ' If the media doesn't exist in general, create it and add it to the common images collection
        If imageInSystem Is Nothing Then
            Select Case mediaType
                Case Image.ImageTypes.DataImage
                    If Not mediaStream Is Nothing Then
                        imageInSystem = RecipeSystem.Images.Add(New Image(fileName))
                        imageInSystem.ImageType = Image.ImageTypes.DataImage
                        ' System.Drawing keeps reading from the stream, so the caller must keep
                        ' mediaStream open while the image is in use.
                        imageInSystem.Image = System.Drawing.Image.FromStream(mediaStream)
                    End If
                Case Image.ImageTypes.Video
                    imageInSystem = RecipeSystem.Images.Add(New Image(fileName))
                    imageInSystem.ImageType = Image.ImageTypes.Video
                Case Image.ImageTypes.Flash
                    imageInSystem = RecipeSystem.Images.Add(New Image(fileName))
                    imageInSystem.ImageType = Image.ImageTypes.Flash
                Case Image.ImageTypes.LocalImage
                    imageInSystem = RecipeSystem.Images.Add(New Image(fileName))
                    imageInSystem.ImageType = Image.ImageTypes.LocalImage
                Case Image.ImageTypes.Url
                    imageInSystem = RecipeSystem.Images.Add(New Image(fileName))
                    imageInSystem.ImageType = Image.ImageTypes.Url
                Case Else
                    ' Thrown before anything has been added to the system's images.
                    Throw New NotSupportedException("Image Format Not Supported")
            End Select

            If Not imageInSystem Is Nothing Then
                imageInSystem.FileName = fileName
                imageInSystem.Name = mediaName
            End If
        Else
            ' The media is represented in the global collection, so check whether this recipe already references it
            For Each imageInRecipe In recipe.Images
                ' Matching is by image ID, not by file name.
                If imageInRecipe.Image.ID = imageInSystem.ID Then
                    ' Media has already been associated with this recipe
                    imageInSystem = Nothing
                    Exit For
                End If
            Next
        End If

        Return imageInSystem
    End Function

    ''' <summary>
    ''' Raises the RecipeAdded event
    ''' </summary>
    ''' <param name="e">The arguments for the event</param>
    ''' <remarks></remarks>
    Protected Overridable Sub OnRecipeAdded(ByVal e As RecipeStatusEventArgs)
        RaiseEvent RecipeAdded(Me, e)

    End Sub

    ''' <summary>
    ''' Raises the RecipeUpdated event
    ''' </summary>
    ''' <param name="e">The arguments for the event</param>
    ''' <remarks></remarks>
    Protected Overridable Sub OnRecipeUpdated(ByVal e As RecipeStatusEventArgs)
        RaiseEvent RecipeUpdated(Me, e)
    End Sub

    ''' <summary>
    ''' Raises the RecipeDisabled event
    ''' </summary>
    ''' <param name="e">The arguments for the event</param>
    ''' <remarks></remarks>
    Protected Overridable Sub OnRecipeDisabled(ByVal e As RecipeStatusEventArgs)
        RaiseEvent RecipeDisabled(Me, e)
    End Sub

    ''' <summary>
    ''' Raises the RecipeGroupAdded event
    ''' </summary>
    ''' <param name="e">The arguments for the event</param>
    ''' <remarks></remarks>
    Protected Overridable Sub OnRecipeGroupAdded(ByVal e As RecipeGroupStatusEventArgs)
        RaiseEvent RecipeGroupAdded(Me, e)
    End Sub

    ''' <summary>
    ''' Raises the RecipeGroupUpdated event
    ''' </summary>
    ''' <param name="e">The arguments for the event</param>
    ''' <remarks></remarks>
    Protected Overridable Sub OnRecipeGroupUpdated(ByVal e As RecipeGroupStatusEventArgs)
        RaiseEvent RecipeGroupUpdated(Me, e)
    End Sub


    ''' <summary>
    ''' Raises the RecipeGroupDisabled event
    ''' </summary>
    ''' <param name="e">The arguments for the event</param>
    ''' <remarks></remarks>
    Protected Overridable Sub OnRecipeGroupDisabled(ByVal e As RecipeGroupStatusEventArgs)
        RaiseEvent RecipeGroupDisabled(Me, e)
    End Sub

    ''' <summary>
    ''' Raises the ViewerGroupAdded event
    ''' </summary>
    ''' <param name="e">The arguments for the event</param>
    ''' <remarks></remarks>
    Protected Overridable Sub OnViewerGroupAdded(ByVal e As ViewerGroupStatusEventArgs)
        RaiseEvent ViewerGroupAdded(Me, e)
    End Sub

    ''' <summary>
    ''' Raises the ViewerGroupUpdated event
    ''' </summary>
    ''' <param name="e">The arguments for the event</param>
    ''' <remarks></remarks>
    Protected Overridable Sub OnViewerGroupUpdated(ByVal e As ViewerGroupStatusEventArgs)
        RaiseEvent ViewerGroupUpdated(Me, e)
    End Sub

    ''' <summary>
    ''' Raises the ViewerGroupDisabled event
    ''' </summary>
    ''' <param name="e">The arguments for the event</param>
    ''' <remarks></remarks>
    Protected Overridable Sub OnViewerGroupDisabled(ByVal e As ViewerGroupStatusEventArgs)
        RaiseEvent ViewerGroupDisabled(Me, e)
    End Sub


    ''' <summary>
    ''' Raises the RecipeIntegrationError event
    ''' </summary>
    ''' <param name="e"></param>
    ''' <param name="integrationException">The exception that caused the error</param>
    ''' <remarks></remarks>
    Protected Overridable Sub OnRecipeIntegrationError(ByVal e As RecipeStatusEventArgs, ByVal integrationException As Exception)
        RaiseEvent RecipeIntegrationError(Me, e, integrationException)
    End Sub
    ''' <summary>
    ''' Raises the RecipeIntegrationWarning event
    ''' </summary>
    ''' <param name="message">Containing exception data</param>
    ''' <remarks></remarks>
    Protected Overridable Sub OnRecipeIntegrationWarning(ByVal message As String)
        RaiseEvent RecipeIntegrationWarning(Me, message)
    End Sub

    ''' <summary>
    ''' Raises the RecipeIntegrationMessage event
    ''' </summary>
    ''' <param name="message">Informational message to be sent to the client</param>
    ''' <remarks></remarks>
    Protected Overridable Sub OnRecipeIntegrationMessage(ByVal message As String)
        RaiseEvent RecipeIntegrationMessage(Me, message)
    End Sub
End Class
