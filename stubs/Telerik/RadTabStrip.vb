' Stand-in for Telerik's RadTabStrip (namespace Telerik.WebControls), a commercial web control that
' no registry serves. It holds what the portal's tabbed controls use: the tabs written inside the
' strip, SelectedIndex (kept across postbacks), the TabClick event raised when a tab is clicked (a
' postback), and the strip as the naming container of every control inside its tabs.

Namespace Telerik.WebControls

    ''' <summary>
    ''' A row of tab links above the tabs' contents. Every visible tab's contents are rendered, those
    ''' of the tabs not selected hidden, so all of their fields post back.
    ''' </summary>
    <ParseChildren(False), PersistChildren(True)>
    Public Class RadTabStrip
        Inherits System.Web.UI.WebControls.WebControl
        Implements INamingContainer, IPostBackEventHandler

        Public Event TabClick(ByVal sender As Object, ByVal e As TabStripEventArgs)

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Div)
        End Sub

        ''' <summary>
        ''' The tabs, by position or by ID.
        ''' </summary>
        Public ReadOnly Property TabCollection As TabCollection
            Get
                Return New TabCollection(Me)
            End Get
        End Property

        Public Property SelectedIndex As Integer
            Get
                Return If(ViewState("SelectedIndex"), 0)
            End Get
            Set(ByVal value As Integer)
                ViewState("SelectedIndex") = value
            End Set
        End Property

        ''' <summary>
        ''' The argument is the clicked tab's position; a disabled or unknown tab is ignored.
        ''' </summary>
        Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            Dim index As Integer
            Dim tabs As TabCollection = TabCollection
            If Not Integer.TryParse(eventArgument, index) OrElse index < 0 OrElse index >= tabs.Count OrElse Not tabs(index).Enabled Then Return
            SelectedIndex = index
            RaiseEvent TabClick(Me, New TabStripEventArgs(tabs(index)))
        End Sub

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            Dim tabs As TabCollection = TabCollection
            writer.AddAttribute(HtmlTextWriterAttribute.Class, "RadTabs")
            writer.RenderBeginTag(HtmlTextWriterTag.Div)
            For i As Integer = 0 To tabs.Count - 1
                Dim tab As Tab = tabs(i)
                If Not tab.Visible Then Continue For
                writer.AddAttribute(HtmlTextWriterAttribute.Class, If(i = SelectedIndex, "RadTab RadTabSelected", If(tab.Enabled, "RadTab", "RadTab RadTabDisabled")))
                If tab.Enabled Then
                    writer.AddAttribute(HtmlTextWriterAttribute.Href, Page.ClientScript.GetPostBackClientHyperlink(Me, CStr(i), True))
                    writer.RenderBeginTag(HtmlTextWriterTag.A)
                Else
                    writer.RenderBeginTag(HtmlTextWriterTag.Span)
                End If
                writer.WriteEncodedText(tab.Text)
                writer.RenderEndTag()
            Next
            writer.RenderEndTag()
            For Each child As Control In Controls
                If TypeOf child Is Tab Then
                    If Not child.Visible Then Continue For
                    writer.AddAttribute(HtmlTextWriterAttribute.Class, "RadTabPage")
                    If CType(child, Tab).TabIndex <> SelectedIndex Then writer.AddStyleAttribute(HtmlTextWriterStyle.Display, "none")
                    writer.RenderBeginTag(HtmlTextWriterTag.Div)
                    child.RenderControl(writer)
                    writer.RenderEndTag()
                Else
                    child.RenderControl(writer)
                End If
            Next
        End Sub

    End Class

    ''' <summary>
    ''' One tab: its caption and, inside it, its contents.
    ''' </summary>
    <ParseChildren(False), PersistChildren(True)>
    Public Class Tab
        Inherits Control

        Public Property Text As String
            Get
                Return If(CStr(ViewState("Text")), "")
            End Get
            Set(ByVal value As String)
                ViewState("Text") = value
            End Set
        End Property

        Public Property Enabled As Boolean
            Get
                Return If(ViewState("Enabled"), True)
            End Get
            Set(ByVal value As Boolean)
                ViewState("Enabled") = value
            End Set
        End Property

        ''' <summary>
        ''' The tab's position in its strip.
        ''' </summary>
        Public ReadOnly Property TabIndex As Integer
            Get
                Dim strip As RadTabStrip = TryCast(Parent, RadTabStrip)
                If strip Is Nothing Then Return -1
                Return strip.TabCollection.IndexOf(Me)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The tabs of a strip, in order.
    ''' </summary>
    Public Class TabCollection
        Implements IEnumerable

        Private ReadOnly _tabs As New ArrayList

        Public Sub New(ByVal strip As RadTabStrip)
            For Each child As Control In strip.Controls
                If TypeOf child Is Tab Then _tabs.Add(child)
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _tabs.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As Tab
            Get
                Return CType(_tabs(index), Tab)
            End Get
        End Property

        ''' <summary>
        ''' The tab with that ID, or Nothing.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal id As String) As Tab
            Get
                For Each tab As Tab In _tabs
                    If String.Equals(tab.ID, id, StringComparison.OrdinalIgnoreCase) Then Return tab
                Next
                Return Nothing
            End Get
        End Property

        Public Function IndexOf(ByVal tab As Tab) As Integer
            Return _tabs.IndexOf(tab)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _tabs.GetEnumerator()
        End Function

    End Class

    Public Class TabStripEventArgs
        Inherits EventArgs

        Public ReadOnly ClickedTab As Tab

        Public Sub New(ByVal clickedTab As Tab)
            Me.ClickedTab = clickedTab
        End Sub

    End Class

End Namespace
