' Stand-in for AjaxControlToolkit's AsyncFileUpload, which NuGet does not serve. It renders a file
' input; choosing a file shows the throbber and calls the OnClientUploadStarted function.
Public Class AsyncFileUpload
    Inherits WebControl

    Public Property ThrobberID As String
    Public Property OnClientUploadStarted As String
    Public Property OnClientUploadComplete As String
    Public Property OnClientUploadError As String

    Public Sub New()
        MyBase.New(HtmlTextWriterTag.Input)
    End Sub

    Protected Overrides Sub AddAttributesToRender(ByVal writer As HtmlTextWriter)
        MyBase.AddAttributesToRender(writer)
        writer.AddAttribute(HtmlTextWriterAttribute.Type, "file")
        writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID)
        Dim Throbber As Control = NamingContainer.FindControl(ThrobberID)
        Dim OnChange As String = ""
        If Throbber IsNot Nothing Then OnChange = "document.getElementById('" & Throbber.ClientID & "').style.display = '';"
        If Not String.IsNullOrEmpty(OnClientUploadStarted) Then OnChange &= "if (window." & OnClientUploadStarted & ") " & OnClientUploadStarted & "(this, event);"
        writer.AddAttribute("onchange", OnChange)
    End Sub
End Class
