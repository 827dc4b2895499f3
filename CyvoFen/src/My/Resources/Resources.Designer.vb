Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend ReadOnly Property SQL_Portal_UpdateScript() As String
            Get
                Return ResourceManager.GetString("SQL_Portal_UpdateScript", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SQL_Recipe_Group_ButtonColor() As String
            Get
                Return ResourceManager.GetString("SQL_Recipe_Group_ButtonColor", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SQL_Recipe_Recipes_ButtonColor() As String
            Get
                Return ResourceManager.GetString("SQL_Recipe_Recipes_ButtonColor", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SQL_Recipe_Recipes_Details_ExternalCode() As String
            Get
                Return ResourceManager.GetString("SQL_Recipe_Recipes_Details_ExternalCode", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SQL_Recipe_Recipes_Details_Notes() As String
            Get
                Return ResourceManager.GetString("SQL_Recipe_Recipes_Details_Notes", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SQL_Recipe_Recipes_Details_Steps_Ingredients() As String
            Get
                Return ResourceManager.GetString("SQL_Recipe_Recipes_Details_Steps_Ingredients", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SQL_Recipe_Recipes_Details_Steps_Ingredients_ImageId() As String
            Get
                Return ResourceManager.GetString("SQL_Recipe_Recipes_Details_Steps_Ingredients_ImageId", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SQL_Recipe_Recipes_Details_Steps_Procedure_ImageId() As String
            Get
                Return ResourceManager.GetString("SQL_Recipe_Recipes_Details_Steps_Procedure_ImageId", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SQL_Recipe_Recipes_Details_Utensils() As String
            Get
                Return ResourceManager.GetString("SQL_Recipe_Recipes_Details_Utensils", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SQL_Recipe_Recipes_Images_Notes() As String
            Get
                Return ResourceManager.GetString("SQL_Recipe_Recipes_Images_Notes", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SQL_Recipe_Recipes_RecipeLayoutMode() As String
            Get
                Return ResourceManager.GetString("SQL_Recipe_Recipes_RecipeLayoutMode", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SQL_Recipe_Recipes_ShowMediaFirst() As String
            Get
                Return ResourceManager.GetString("SQL_Recipe_Recipes_ShowMediaFirst", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SQL_Recipe_Tracking() As String
            Get
                Return ResourceManager.GetString("SQL_Recipe_Tracking", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SQL_Trigger_Recipe_Recipes_AuditTrail() As String
            Get
                Return ResourceManager.GetString("SQL_Trigger_Recipe_Recipes_AuditTrail", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SQL_Trigger_Recipe_Recipes_Details_AuditTrail() As String
            Get
                Return ResourceManager.GetString("SQL_Trigger_Recipe_Recipes_Details_AuditTrail", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SQL_Trigger_Recipe_Recipes_Details_Columns_AuditTrail() As String
            Get
                Return ResourceManager.GetString("SQL_Trigger_Recipe_Recipes_Details_Columns_AuditTrail", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SQL_Trigger_Recipe_Recipes_Details_Headers_AuditTrail() As String
            Get
                Return ResourceManager.GetString("SQL_Trigger_Recipe_Recipes_Details_Headers_AuditTrail", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SQL_Trigger_Recipe_Recipes_Details_Notes_AuditTrail() As String
            Get
                Return ResourceManager.GetString("SQL_Trigger_Recipe_Recipes_Details_Notes_AuditTrail", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SQL_Trigger_Recipe_Recipes_Details_Steps_Ingredients_AuditTrail() As String
            Get
                Return ResourceManager.GetString("SQL_Trigger_Recipe_Recipes_Details_Steps_Ingredients_AuditTrail", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SQL_Trigger_Recipe_Recipes_Details_Steps_Ingredients_Columns_AuditTrail() As String
            Get
                Return ResourceManager.GetString("SQL_Trigger_Recipe_Recipes_Details_Steps_Ingredients_Columns_AuditTrail", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SQL_Trigger_Recipe_Recipes_Details_Steps_Procedures_AuditTrail() As String
            Get
                Return ResourceManager.GetString("SQL_Trigger_Recipe_Recipes_Details_Steps_Procedures_AuditTrail", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SQL_Trigger_Recipe_Recipes_Details_Utensils_AuditTrail() As String
            Get
                Return ResourceManager.GetString("SQL_Trigger_Recipe_Recipes_Details_Utensils_AuditTrail", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SQL_Versioned_Portal_GetAnnouncements() As String
            Get
                Return ResourceManager.GetString("SQL_Versioned_Portal_GetAnnouncements", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SQL_Versioned_Portal_GetDocuments() As String
            Get
                Return ResourceManager.GetString("SQL_Versioned_Portal_GetDocuments", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SQL_Versioned_Recipe_FunctionStripHTML() As String
            Get
                Return ResourceManager.GetString("SQL_Versioned_Recipe_FunctionStripHTML", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SQL_Versioned_Recipe_FunctionStripHtmlFontTag() As String
            Get
                Return ResourceManager.GetString("SQL_Versioned_Recipe_FunctionStripHtmlFontTag", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SQL_Versioned_Recipe_GetRecipeByExternalCodes() As String
            Get
                Return ResourceManager.GetString("SQL_Versioned_Recipe_GetRecipeByExternalCodes", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SQL_Versioned_Recipe_GetRecipeDetail() As String
            Get
                Return ResourceManager.GetString("SQL_Versioned_Recipe_GetRecipeDetail", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SQL_Versioned_Recipe_GetRecipeImages() As String
            Get
                Return ResourceManager.GetString("SQL_Versioned_Recipe_GetRecipeImages", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SQL_Versioned_Recipe_UpdateViewCount() As String
            Get
                Return ResourceManager.GetString("SQL_Versioned_Recipe_UpdateViewCount", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
