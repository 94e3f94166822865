' Stand-in for the iControls library: a button that asks for confirmation and posts once, and a
' control that keeps the page's scroll position across postbacks.
Namespace iControls

    Public Class SingleClickConfirmationButton
        Inherits Button

        Public Property ConfirmText As String
            Get
                Return If(CStr(ViewState("ConfirmText")), "Are you sure?")
            End Get
            Set(value As String)
                ViewState("ConfirmText") = value
            End Set
        End Property

        Protected Overrides Sub OnPreRender(e As EventArgs)
            ' Posts through __doPostBack (set before the base registers the postback script), so
            ' the button can be disabled after the first click and still post.
            UseSubmitBehavior = False
            OnClientClick = "if (!confirm('" & HttpUtility.JavaScriptStringEncode(ConfirmText) & "')) return false; this.disabled = true;"
            MyBase.OnPreRender(e)
        End Sub
    End Class

    Public Class ScrollMem
        Inherits Control

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            Dim pos As String = If(Page.Request.Form(UniqueID), "0")
            writer.Write("<input type=""hidden"" id=""" & ClientID & """ name=""" & UniqueID & """ value=""" & HttpUtility.HtmlAttributeEncode(pos) & """ />")
            writer.Write("<script type=""text/javascript"">window.scrollTo(0, " & Val(pos) & ");" &
                         "window.onscroll = function () { document.getElementById('" & ClientID & "').value = document.documentElement.scrollTop || document.body.scrollTop; };</script>")
        End Sub
    End Class

End Namespace
