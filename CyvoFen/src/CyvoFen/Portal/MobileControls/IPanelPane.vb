' Declares a pane that exposes its title and visibility and writes its own markup to a given
' writer.
Imports System

Namespace CyvoFen.Portal.MobileControls
Public Interface IPanelPane
    ReadOnly Property Title() As String
    ReadOnly Property Visible() As Boolean
    Sub RenderControl(ByVal writer As HtmlTextWriter)
End Interface
End Namespace
