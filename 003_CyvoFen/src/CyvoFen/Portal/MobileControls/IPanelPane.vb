Imports System

Namespace CyvoFen.Portal.MobileControls
''' <summary>
''' A pane shown in a panel, exposing the title it displays.
''' </summary>
Public Interface IPanelPane
    ReadOnly Property Title() As String
End Interface
End Namespace
