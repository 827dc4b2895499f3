Imports System.Collections
Imports System.ComponentModel
Imports TorreTo.Data
Imports System.IO
Imports System.Xml
Imports System.Xml.Xsl
Imports System.Xml.XPath

''' <summary>
''' Extends the EntityIntegration to provide functionality for integrations that store each entity as an XML document.
''' </summary>
Partial Public MustInherit Class XMLIntegration
    Inherits Integration

#Region "Enumerations"

    Public Enum XmlPropertyType
        Attribute
        InnerText
        InnerXML
    End Enum

#End Region

#Region "Properties"

    ''' <summary>
    ''' XSL Transformation to use transform the recipe document to our RecipeML.
    ''' </summary>
    Private m_XSLDocument As XmlDocument = Nothing
    Public Property XSLDocument() As XmlDocument
        Get
            Return m_XSLDocument
        End Get
        Set(ByVal value As XmlDocument)
            m_XSLDocument = value
        End Set
    End Property

#End Region

#Region "Functions"
    Protected Shared Function GetXMLValue(ByVal node As XmlNode, _
                                          ByVal path As String, _
                                          ByVal valueType As XmlPropertyType, _
                                          Optional ByVal defaultValue As String = "") As String
        Dim result As String = defaultValue
        ' A bare attribute name is read directly off the node. A path containing "/@", such as
        ' "notes/@title", and every non-attribute type go through XPath instead. If the node or
        ' attribute is missing, defaultValue is returned. A present but empty value is returned as
        ' empty.
        If valueType = XmlPropertyType.Attribute AndAlso Not path.Contains("/@") Then
            If Not node.Attributes(path) Is Nothing Then
                result = node.Attributes(path).Value.ToString
            End If
        Else
            If Not node.SelectSingleNode(path) Is Nothing Then
                Select Case valueType
                    Case XmlPropertyType.Attribute
                        result = node.SelectSingleNode(path).Value.ToString
                    Case XmlPropertyType.InnerText
                        result = node.SelectSingleNode(path).InnerText.ToString
                    Case XmlPropertyType.InnerXML
                        result = node.SelectSingleNode(path).InnerXml.ToString
                End Select
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Adds given recipe into a group and creates group if not existing
    ''' </summary>
    ''' <param name="groupName">The group name that the recipe is going to be added to</param>
    ''' <param name="addRecipe">The recipe to be setup for that group</param>
    ''' <remarks></remarks>
    Protected Overridable Sub AddRecipeToGroup(ByVal groupName As String, ByVal addRecipe As Recipe)
        Dim group As RecipeGroup = Nothing
        If RecipeSystem.RecipeGroups(groupName) Is Nothing Then
            group = New RecipeGroup(groupName)
            group.System = RecipeSystem
            group.Description = groupName
            RecipeSystem.RecipeGroups.Add(group)
            ' This event is raised only for groups created here, not for ones that already exist.
            OnRecipeGroupAdded(New RecipeGroupStatusEventArgs(group))
        Else
            group = RecipeSystem.RecipeGroups(groupName)
        End If

        ' The check avoids appending the recipe to the same group twice on re-import.
        If addRecipe.Groups(groupName) Is Nothing Then
            group.AppendRecipe(addRecipe)
        End If
    End Sub

    ''' <summary>
    ''' Transforms the input document to a document that our engine can consume
    ''' </summary>
    ''' <param name="vendorXML">The document to be transformed. By default, all import XML documents must be XML.</param>
    ''' <returns>An XML document that our Integration code (in this class) can process.  Since this class is generic,
    ''' a document format is needed for processing which is this resultant format.</returns>
    ''' <remarks>
    ''' Do not change !!
    ''' </remarks>
    Private Function TransformVendorXML(ByVal vendorXML As XmlDocument) As XmlDocument
        Dim result As XmlDocument = New XmlDocument
        ' With no resolver, loading the transformed output does not resolve external references.
        result.XmlResolver = Nothing
        If m_XSLDocument Is Nothing Then
            Throw New XMLIntegrationXSLNotDefinedException("You must define an XSL document.", Nothing)
        End If

        Dim xslTransform As XslCompiledTransform = New XslCompiledTransform()
        ' The stylesheet is compiled again on every call.
        xslTransform.Load(m_XSLDocument)
        Using memStream As MemoryStream = New MemoryStream
            Using sw As XmlTextWriter = New XmlTextWriter(memStream, System.Text.Encoding.UTF8)
                xslTransform.Transform(vendorXML, sw)
                ' The stream is rewound after the transform writes it. Otherwise Load would start
                ' reading at the end.
                memStream.Position = 0
                result.Load(memStream)
            End Using
        End Using
        Return result
    End Function

    Protected Overloads Function AddRecipeMedia(ByVal recipe As Recipe, ByVal mediaNode As XmlNode, ByVal imageName As String) As Image
        Dim fileName As String
        Dim imageType As Image.ImageTypes

        Dim image As Image = Nothing

        fileName = XMLIntegration.GetXMLValue(mediaNode, "fileName", XmlPropertyType.Attribute, "")

        ' When duplicate names are not allowed, an existing image with this file name is returned
        ' as is. No new media is added, and the caller then attaches the existing image to this
        ' recipe.
        If Not ImportDuplicateMediaName Then
            ' Check to see if the image name already exists.  
            ' Images names should be unique across the application
            image = RecipeSystem.Images.ItemByFileName(fileName)
        End If

        ' Get the image type enumerator
        imageType = Image.ImageTypes.Url
        ' The type is matched case-insensitively. A missing type reads as "", which falls to Case
        ' Else and throws.
        Select Case XMLIntegration.GetXMLValue(mediaNode, "type", XmlPropertyType.Attribute, "").ToLower
            Case "dataimage"
                imageType = Image.ImageTypes.DataImage
            Case "video"
                imageType = Image.ImageTypes.Video
            Case "flash"
                imageType = Image.ImageTypes.Flash
            Case "localimage"
                imageType = Image.ImageTypes.LocalImage
            Case "url"
                imageType = Image.ImageTypes.Url
            Case Else
                Throw New NotSupportedException("Image Format Not Supported")
        End Select

        ' Media with empty inner text produces no image, and Nothing is returned.
        If image Is Nothing AndAlso mediaNode.InnerText.Length > 0 Then
            If imageType = Image.ImageTypes.DataImage Then
                ' DataImage inner text must be base64. Invalid base64 throws a FormatException
                ' from Convert.FromBase64String.
                image = MyBase.AddRecipeMedia(recipe, imageName, fileName, imageType, New MemoryStream(Convert.FromBase64String(mediaNode.InnerText)))
            Else
                ' All non-data types take their location from the "content" child element.
                image = MyBase.AddRecipeMedia(recipe, imageName, mediaNode.SelectSingleNode("content").InnerText, imageType)
            End If
        End If

        Return image
    End Function

    Private Function AddRecipeColumnHeaders(ByVal columnHeaderNode As XmlNode) As List(Of RecipeDetailColumn)
        Dim results As List(Of RecipeDetailColumn) = New List(Of RecipeDetailColumn)
        Dim columnHeader As RecipeDetailColumn = Nothing
        Dim count As Integer = 0
        ' DisplayOrder is zero-based in document order. For example, three name elements give 0, 1
        ' and 2.
        For Each vendorNode As XmlNode In columnHeaderNode.SelectNodes("name")
            columnHeader = New RecipeDetailColumn
            columnHeader.Name = vendorNode.InnerText
            columnHeader.DisplayOrder = count
            results.Add(columnHeader)
            count += 1
        Next
        ' With no name elements, a single "Quantity" column is used.
        If results.Count = 0 Then
            ' Defaults to ingredient/quantity
            columnHeader = New RecipeDetailColumn
            columnHeader.Name = "Quantity"
            results.Add(columnHeader)
        End If

        Return results
    End Function

    Private Function AddRecipeDetailHeader(ByVal headerNode As XmlNode) As List(Of RecipeDetailHeader)
        Dim results As List(Of RecipeDetailHeader) = New List(Of RecipeDetailHeader)
        Dim header As RecipeDetailHeader = Nothing
        For Each vendorNode As XmlNode In headerNode.SelectNodes("header")
            header = New RecipeDetailHeader
            header.Name = XMLIntegration.GetXMLValue(vendorNode, "title", XmlPropertyType.InnerXML, "")
            header.Text = XMLIntegration.GetXMLValue(vendorNode, "text", XmlPropertyType.InnerXML, "")
            results.Add(header)
        Next
        Return results
    End Function

    Private Sub AddRecipeVariation(ByVal recipeID As Integer, ByVal vendorID As Integer)
        ' Each recipe key maps to a list of distinct linked vendor keys. Repeated links are
        ' ignored.
        If Not Me.RecipeVariations.ContainsKey(recipeID) Then
            Me.RecipeVariations.Add(recipeID, New List(Of Integer))
        End If

        If Not Me.RecipeVariations(recipeID).Contains(vendorID) Then
            Me.RecipeVariations(recipeID).Add(vendorID)
        End If
    End Sub

    ''' <summary>
    ''' Transforms the vendor document to our RecipeML document by way of using a previously created
    ''' XSL translation document.
    ''' </summary>
    ''' <remarks>
    ''' Postconditions:
    ''' When this method returns, the resulting and translated Recipe information has already been added to the recipeSystem.
    ''' </remarks>
    Protected Sub Transform(ByRef thisRecipe As Recipe, ByVal vendorXML As XmlDocument, Optional ByVal doXSLTransform As Boolean = True)
        Dim recipeNode As XmlNode

        Dim interimXmlDoc As XmlDocument
        If doXSLTransform Then
            ' Without the transform, vendorXML must already be in the house format with a "recipe"
            ' root.
            interimXmlDoc = TransformVendorXML(vendorXML)
        Else
            interimXmlDoc = vendorXML
        End If

        recipeNode = interimXmlDoc.SelectSingleNode("recipe")

        '' Begin Extracting name, language and values from the document so they can be inserted
        '' into the database.
        If thisRecipe Is Nothing Then
            ' Thanks to ByRef, a recipe created here is handed back to the caller.
            thisRecipe = New Recipe
        End If

        With thisRecipe
            .System = RecipeSystem
            Dim vendorKey As Integer = -1
            Dim newObject As Recipe = thisRecipe
            ' A missing or non-numeric id becomes -1.
            If Not Integer.TryParse(GetXMLValue(recipeNode, "id", XmlPropertyType.Attribute, ""), vendorKey) Then
                vendorKey = -1
            End If

            If Not newObject.IsLoaded Then
                ' Only recipes not yet loaded get a description, so re-importing keeps the stored
                ' one. The default text is the vendor key followed by the import time.
                .Description = GetXMLValue(recipeNode, "description", XmlPropertyType.InnerText, String.Format("{0}: Imported on {1}", vendorKey, Now.ToString))
                If .Description.Length > 255 Then .Description = .Description.Substring(0, 255)
            End If
            .Disabled = False
            ' Convert.ToDateTime uses the current culture. A missing date defaults to now, and an
            ' unparseable one throws.
            .UserCreatedDate = Convert.ToDateTime(GetXMLValue(recipeNode, "createdDate", XmlPropertyType.Attribute, System.DateTime.Now.ToString))
            .UserModifiedDate = Convert.ToDateTime(GetXMLValue(recipeNode, "modifiedDate", XmlPropertyType.Attribute, System.DateTime.Now.ToString))

            .Name = GetXMLValue(recipeNode, "name", XmlPropertyType.Attribute, "")

            ' Add media associated with the recipe
            Dim recipeImage As Image
            For Each mediaResourceNode As XmlNode In recipeNode.SelectNodes("mediaLibrary/media")
                recipeImage = AddRecipeMedia(thisRecipe, mediaResourceNode, .Name)
                If Not recipeImage Is Nothing Then
                    Dim recipeImageDescription As String = GetXMLValue(mediaResourceNode, "description", XmlPropertyType.Attribute, .Name)
                    ' Image descriptions are cut to 50 characters. If none is given, the recipe
                    ' name is used.
                    If recipeImageDescription.Length > 50 Then recipeImageDescription = recipeImageDescription.Substring(0, 50)
                    recipeImage.Description = recipeImageDescription
                    .AppendImage(recipeImage)
                End If
            Next

            '' Begin Extracting Recipe Detail (insures previous languages or translations are cleared)
            .Details.Clear(True)
            ' Details were cleared just before this, so each import leaves exactly one detail.
            Dim detail As RecipeDetail = .AppendDetail
            detail.Name = thisRecipe.Name
            detail.NoteTitle = GetXMLValue(recipeNode, "notes/@title", XmlPropertyType.Attribute, "Notes")
            detail.UtensilTitle = GetXMLValue(recipeNode, "utensils/@title", XmlPropertyType.Attribute, "Utensils")
            detail.ProcedureTitle = GetXMLValue(recipeNode, "headerColumns/@procedureTitle", XmlPropertyType.Attribute, "Procedures")
            detail.IngredientTitle = GetXMLValue(recipeNode, "headerColumns/@ingredientTitle", XmlPropertyType.Attribute, "Ingredients")

            detail.Columns.Clear(True)
            For Each columnHeader As RecipeDetailColumn In AddRecipeColumnHeaders(recipeNode.SelectSingleNode("headerColumns"))
                detail.Columns.Add(columnHeader)
            Next

            detail.Headers.Clear(True)
            For Each header As RecipeDetailHeader In AddRecipeDetailHeader(recipeNode.SelectSingleNode("headers"))
                detail.Headers.Add(header)
            Next

            '' Extract/insert ingredients into the detail.
            detail.Steps.Clear(True)
            ' Ingredients and procedures from every step element go into this one RecipeStep, in
            ' document order.
            Dim procedureStep As RecipeStep = detail.AppendStep
            Dim qtyList As List(Of String) = New List(Of String)
            For Each ingredientNode As XmlNode In recipeNode.SelectNodes("steps/step/ingredients/ingredient")
                qtyList.Clear()
                For Each qtyNode As XmlNode In ingredientNode.SelectNodes("quantity")
                    qtyList.Add(qtyNode.InnerText)
                Next

                ' ToArray copies the quantities, so clearing qtyList for the next ingredient
                ' leaves earlier ingredients intact.
                procedureStep.AppendIngredient(GetXMLValue(ingredientNode, "name", XmlPropertyType.InnerText, ""), qtyList.ToArray)
            Next

            '' Extract/insert procedures into the detail.
            For Each procedureNode As XmlNode In recipeNode.SelectNodes("steps/step/procedures/procedure")
                ' Whitespace-only procedures are skipped. Notes below skip only completely empty
                ' text.
                If procedureNode.InnerText.Trim.Length > 0 Then
                    procedureStep.AppendProcedure(procedureNode.InnerText)
                End If
            Next
            procedureStep = Nothing

            '' Extract/insert Notes into the detail.
            detail.Notes.Clear(True)
            For Each noteNode As XmlNode In recipeNode.SelectNodes("notes/note")
                If noteNode.InnerText.Length > 0 Then
                    detail.AppendNote(noteNode.InnerText)
                End If
            Next

            '' Extract/insert Utensil into the detail.
            detail.Utensils.Clear(True)
            For Each utensilNode As XmlNode In recipeNode.SelectNodes("utensils/utensil")
                If utensilNode.InnerText.Length > 0 Then
                    detail.AppendUtensil(utensilNode.InnerText)
                End If
            Next

            detail = Nothing
            newObject = Nothing
            '' Add Groups associated with this recipe.
            For Each groupNode As XmlNode In recipeNode.SelectNodes("groups/group")
                If groupNode.InnerText.Length > 0 Then
                    ' The group is found by name or created. The recipe joins it at most once.
                    AddRecipeToGroup(groupNode.InnerText, thisRecipe)
                End If
            Next

            'add the recipe Variation as it can be found on original xml
            For Each recipeVariationNode As XmlNode In recipeNode.SelectNodes("linkedRecipes/linkedRecipe")
                Dim variationVendorKey As Integer = 0
                ' Link ids that are not numeric are skipped. Each link is recorded under this
                ' recipe's vendorKey, which is -1 when the recipe id was missing.
                If Integer.TryParse(recipeVariationNode.Attributes("id").Value, variationVendorKey) Then
                    AddRecipeVariation(vendorKey, variationVendorKey)
                End If
            Next

            recipeNode = Nothing
        End With
    End Sub

#End Region

End Class
