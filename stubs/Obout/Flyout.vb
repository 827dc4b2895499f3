' Stand-in for Obout's Flyout (OboutInc.Flyout2.Flyout), the panel that the recipe viewer's language
' button opens. Only what the viewer uses: the controls inside it, and AttachTo, the id of the
' control beside it whose click shows and hides it.

Namespace OboutInc.Flyout2
    <ParseChildren(False), PersistChildren(True)>
    Public Class Flyout
        Inherits WebControl

        Public Property AttachTo As String = ""

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Div)
            Style("display") = "none"
        End Sub

        Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
            MyBase.OnPreRender(e)
            Dim target As IAttributeAccessor = TryCast(NamingContainer.FindControl(AttachTo), IAttributeAccessor)
            If target IsNot Nothing Then
                target.SetAttribute("onclick", String.Format("var f=document.getElementById('{0}');f.style.display=f.style.display=='none'?'block':'none';", ClientID))
            End If
        End Sub
    End Class
End Namespace
