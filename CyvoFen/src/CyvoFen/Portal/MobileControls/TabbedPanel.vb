Imports System.Web.UI.MobileControls

Namespace CyvoFen.Portal.MobileControls

    ''' <summary>
    ''' A mobile panel that shows one of its panes (the child controls that are IPanelPane) at a time.
    ''' The device adapters (ChtmlTabbedPanelAdapter, WmlTabbedPanelAdapter) render the panes' titles
    ''' and the active pane; a chosen title posts back the pane's index in Panes.
    ''' </summary>
    Public Class TabbedPanel
        Inherits Panel
        Implements IPostBackEventHandler

        ''' <summary>
        ''' The child controls that are panes, in their order.
        ''' </summary>
        Public ReadOnly Property Panes() As ArrayList
            Get
                Dim list As New ArrayList
                For Each child As Control In Controls
                    If TypeOf child Is IPanelPane Then list.Add(child)
                Next
                Return list
            End Get
        End Property

        ''' <summary>
        ''' The index in Panes of the pane shown, kept across postbacks; the first pane at first.
        ''' </summary>
        Public Property ActivePaneIndex() As Integer
            Get
                If ViewState("ActivePaneIndex") Is Nothing Then Return 0
                Return CInt(ViewState("ActivePaneIndex"))
            End Get
            Set(ByVal Value As Integer)
                ViewState("ActivePaneIndex") = Value
            End Set
        End Property

        Public ReadOnly Property ActivePane() As IPanelPane
            Get
                Return CType(Panes(ActivePaneIndex), IPanelPane)
            End Get
        End Property

        Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            ActivePaneIndex = CInt(eventArgument)
        End Sub

    End Class

End Namespace
