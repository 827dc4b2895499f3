Namespace ASPNET.StarterKit.Portal.MobileControls

	''' <summary>
	''' Mobile content panel base interface
	''' </summary>
	Public Interface IPanelPane

		''' <Summary>
		''' Gets title of the panel
		''' </Summary>
		ReadOnly Property Title() As String

	End Interface
	
	''' <summary>
	''' Mobile content pane interface
	''' </summary>
	Public Interface IContentsPane
		Inherits IPanelPane

		''' <summary>
		''' Takes no arguments and returns nothing, so the pane switches its own display state.
		''' </summary>
		Sub OnSetSummaryMode()

	End Interface

End Namespace
