' Renders a TabbedPanel for cHTML devices as a bracketed, pipe-separated tab strip, then a line
' break and the active pane's content, all inside the adapter's style. The active pane's title is
' shown in bold. Each other visible pane becomes a link that posts back its position among the
' panel's child controls as the event argument.
Imports Microsoft.VisualBasic
Imports System.Web.UI
Imports System.Web.UI.MobileControls.Adapters


Namespace CyvoFen.Portal.MobileControls
  Public Class ChtmlTabbedPanelAdapter
    Inherits HtmlControlAdapter

    Protected ReadOnly Property Control() As TabbedPanel
      Get
        Return CType(MyBase.Control, TabbedPanel)
      End Get
    End Property


    Public Overrides Sub Render(ByVal writer As HtmlMobileTextWriter)
      writer.EnterStyle(Me.Style)

      Dim activePane As IPanelPane = Me.Control.ActivePane

      writer.Write("[ ")

      Dim pane As IPanelPane
      Dim index As Integer = 0
      Dim first As Boolean = True

      For Each pane In Me.Control.Controls
        ' Hidden panes still advance index, so the posted-back argument stays the pane's position
        ' among all children; with the second pane hidden, the third pane's link posts "2".
        If Not pane.Visible Then
          index += 1
        Else
          ' The separator goes only between rendered tabs, so the strip has no leading pipe.
          If Not first Then
            writer.Write(" | ")
          End If

          If pane Is activePane Then
            writer.Write("<b>")
            writer.WriteText(pane.Title, True)
            writer.Write("</b>")
          Else
            writer.WriteBeginTag("a")
            Me.RenderPostBackEventAsAttribute(writer, "href", index.ToString())
            writer.Write(">")
            writer.WriteText(pane.Title, True)
            writer.WriteEndTag("a")
          End If

          index += 1
          first = False
        End If
      Next

      writer.Write(" ]")
      writer.WriteBreak()

      activePane.RenderControl(writer)

      writer.ExitStyle(Me.Style)
    End Sub
  End Class
End Namespace
