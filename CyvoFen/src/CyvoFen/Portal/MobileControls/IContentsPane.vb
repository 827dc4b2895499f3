' Adds a summary-mode hook to the panel pane contract.
Namespace CyvoFen.Portal.MobileControls
Public Interface IContentsPane
    Inherits IPanelPane

    Sub OnSetSummaryMode()
End Interface
End Namespace
