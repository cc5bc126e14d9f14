' Stand-in for AjaxControlToolkit's ModalPopupExtender, which NuGet does not serve. It renders a
' client component, found by $find(ClientID), whose show and hide put the popup panel and a
' background element of BackgroundCssClass in view and out of it; a click on the target opens it.
Public Class ModalPopupExtender
    Inherits Control

    Public Property PopupControlID As String
    Public Property TargetControlID As String
    Public Property BackgroundCssClass As String

    Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
        writer.Write("<script type=""text/javascript"">Sys.Application.add_init(function() {" &
            "var f = $get('" & ClientIdOf(PopupControlID) & "'), t = $get('" & ClientIdOf(TargetControlID) & "'), b = document.createElement('div');" &
            "b.className = '" & BackgroundCssClass & "'; b.style.display = 'none'; b.style.position = 'fixed'; b.style.left = b.style.top = '0px'; b.style.width = b.style.height = '100%';" &
            "document.body.appendChild(b);" &
            "var p = { get_id: function() { return '" & ClientID & "'; }, _backgroundElement: b, _foregroundElement: f," &
            "show: function() { b.style.display = ''; f.style.display = ''; f.style.position = 'fixed'; }," &
            "hide: function() { b.style.display = 'none'; f.style.display = 'none'; } };" &
            "Sys.Application.addComponent(p);" &
            "if (t) $addHandler(t, 'click', function(e) { e.preventDefault(); p.show(); });" &
            "});</script>")
    End Sub

    Private Function ClientIdOf(ByVal Id As String) As String
        Dim Found As Control = NamingContainer.FindControl(Id)
        Return If(Found Is Nothing, Id, Found.ClientID)
    End Function
End Class
