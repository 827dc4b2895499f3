' Renders a TabbedPanel for WML devices in two steps: first a List of visible pane titles, then,
' after one is chosen, the active pane. OnInit inserts the list as the panel's first child. OnLoad
' rebuilds its items on each request, using each pane's index in Panes as the item value. Choosing
' an item hides the list and passes that index to the panel's postback handler, so Render then
' shows the active pane instead of the menu.
Imports Microsoft.VisualBasic
Imports System.Web.UI
Imports System.Web.UI.MobileControls
Imports System.Web.UI.MobileControls.Adapters


Namespace CyvoFen.Portal.MobileControls

  Public Class WmlTabbedPanelAdapter
    Inherits WmlControlAdapter


    Protected ReadOnly Property Control() As TabbedPanel
      Get
        Return CType(MyBase.Control, TabbedPanel)
      End Get
    End Property


    Private _menu As List

    Public Overrides Sub OnInit(ByVal e As EventArgs)
      _menu = New List()
      AddHandler _menu.ItemCommand, AddressOf OnListItemCommand
      Me.Control.Controls.AddAt(0, _menu)
    End Sub

    Public Overrides Sub OnLoad(ByVal e As EventArgs)
      _menu.Items.Clear()

      Dim index As Integer = 0

      For Each pane As IPanelPane In Me.Control.Panes

        If pane.Visible Then
          _menu.Items.Add(New MobileListItem(pane.Title, index.ToString()))
        End If

        ' Counting hidden panes too keeps each item's value equal to the pane's position in Panes,
        ' not its position in the menu.
        index += 1
      Next
    End Sub


    Public Overrides Sub Render(ByVal writer As WmlMobileTextWriter)
      ' The layout copies only wrapping and alignment from the adapter's style, each read with
      ' inheritance enabled.
      Dim buttonStyle As New Style()
      buttonStyle.Wrapping = CType(Me.Style(Style.WrappingKey, True), Wrapping)
      buttonStyle.Alignment = CType(Me.Style(Style.AlignmentKey, True), Alignment)

      writer.EnterLayout(buttonStyle)


      If _menu.Visible Then
        _menu.RenderControl(writer)
      Else
        Me.Control.ActivePane.RenderControl(writer)
      End If

      writer.ExitLayout(buttonStyle)
    End Sub

    Private Sub OnListItemCommand(ByVal sender As Object, ByVal e As ListCommandEventArgs)
      _menu.Visible = False

      Control.RaisePostBackEvent(e.ListItem.Value)
    End Sub
  End Class
End Namespace
