' Builds the cells of a grid template column that shows a boolean field as check boxes.
' InstantiateIn is called once for each row type: the header gets the column name in bold, item
' rows get a CheckBox whose DataBinding handler BindData reads the named field from the row's data
' item, edit rows get an empty TextBox, and the footer an empty Literal.
Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI
'will automatically render a string as the aspx Header and make the child column
'a boolean
Public Class BoolColumnTemplate 
  Implements ITemplate
   Private templateType As ListItemType
   Private columnName As String
  
   Sub New(ByVal type As ListItemType, ByVal ColName As String)
      templateType = type
      columnName   = ColName
   End Sub
    
   Public Sub InstantiateIn(ByVal container As Control) Implements ITemplate.InstantiateIn
      Dim lc As New CheckBox
      Dim ctl As New Literal
        
      ' Other row types, such as AlternatingItem or Separator, add no control.
      Select Case templateType
        Case ListItemType.Header
          ctl.Text = "<B>" & columnName & "</B>"
          container.Controls.Add(ctl)
        Case ListItemType.Item
          AddHandler lc.DataBinding, AddressOf BindData
          container.Controls.Add(lc)
        Case ListItemType.EditItem
          Dim tb As TextBox
          tb = New TextBox
          tb.Text = ""
          container.Controls.Add(tb)
        Case ListItemType.Footer
          ctl.Text = ""
          container.Controls.Add(ctl)
      End Select
    End Sub 'InstantiateIn 
    
   Public Sub BindData(ByVal sender As Object, ByVal e As EventArgs)
      Try
         Dim lc As CheckBox = CType(sender, CheckBox)
         Dim container As Object = lc.NamingContainer
         ' If the field cannot be converted to Boolean, for example DBNull, the exception is
         ' swallowed and the box stays unchecked.
         Dim Item As Boolean = CBool(DataBinder.Eval(container.DataItem, columnName))
         lc.Checked = Item
      Catch ex As Exception
      
      End Try
   End Sub
End Class
