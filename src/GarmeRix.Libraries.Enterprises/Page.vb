' Forum base page that builds shared client-side controls into the page's form each time the page
' loads. AddBaseControls first adds a script defining begin-request and page-loaded handlers. Next
' come a ToolkitScriptManager with partial rendering and a reference to ~/Forum/ForumWs.asmx, then
' a second script that hooks those handlers to the PageRequestManager. After these it adds hidden
' input fields and two modal popups: one shows a wait message during slow partial postbacks, and
' one holds an AsyncFileUpload. The scripts reach the popups through the ClientID of each
' ModalPopupExtender, so script text and control IDs must change together.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Partial Public Class Enterprise
    Partial Public Class Domain
        Partial Public Class Forum
            Partial Public Class Page
                Inherits System.Web.UI.Page

                ''' <summary>
                ''' AddBaseControls assigns a freshly created control to each of these fields on
                ''' every call.
                ''' </summary>
                Dim ScriptForm As HtmlGenericControl
                Dim ScriptManager1 As AjaxControlToolkit.ToolkitScriptManager
                Dim ScriptForm2 As HtmlGenericControl
                Dim hUploadType As HtmlInputHidden
                Dim hUploadTypeName As HtmlInputHidden
                Dim hUploadTypeLanguage As HtmlInputHidden
                Dim hUserId As HtmlInputHidden
                Dim hErrorText As HtmlInputHidden
                Dim lnkControls_LOADING As LinkButton
                Dim pnlControls_LOADING As Panel
                Dim LoadingBgText As HtmlGenericControl
                Dim LoadingBgText2 As HtmlGenericControl
                Dim LoadingBgTextImg As HtmlImage
                Dim LoadingBgText3 As HtmlGenericControl
                Dim LoadingBgTextDetails As HtmlGenericControl
                Dim mpeControls_LOADING As AjaxControlToolkit.ModalPopupExtender
                Dim UploadType As HtmlInputHidden
                Dim lnkControls_UPLOADS As LinkButton
                Dim pnlControls_UPLOADS As Panel
                Dim UploadPictureLabel As Label
                Dim UploadPictureDetailsLabel As Label
                Dim Throbber As Image
                Dim AsyncFileUpload1 As AjaxControlToolkit.AsyncFileUpload
                Dim mpeControls_UPLOADS As AjaxControlToolkit.ModalPopupExtender

                ''' <summary>
                ''' Must run once per request. A second call would add controls under IDs already in
                ''' use, and Form must exist because every control is added to it.
                ''' </summary>
                Public Sub AddBaseControls()
                    AddHeaderControls()

                    ScriptForm = New HtmlGenericControl("script")
                    ScriptForm.Attributes.Add("type", "text/Javascript")

                    ' Created before the script text because the script embeds its ClientID. The
                    ' extender joins Form only later, after its target link and panel.
                    mpeControls_LOADING = New AjaxControlToolkit.ModalPopupExtender
                    mpeControls_LOADING.ID = "mpeControls_LOADING"
                    mpeControls_LOADING.PopupControlID = "pnlControls_LOADING"
                    mpeControls_LOADING.BackgroundCssClass = "LoadingBackground"
                    mpeControls_LOADING.TargetControlID = "lnkControls_LOADING"

                    ' AjaxBeginRequest marks a request as running and shows the loading popup only
                    ' if it is still running 2100 ms later, lifting it to z-index 9990 and 9991. A
                    ' partial postback answered in 800 ms therefore never shows it. AjaxPageLoaded
                    ' clears the flag and hides the popup. Then a zero-delay timeout, run after
                    ' the handler returns, lowers every DIV above 9000. z starts at 1 and grows by
                    ' each matching index, so matches at indices 3 and 5 get 8996 and 8991.
                    ScriptForm.InnerHtml = "var isRequesting = false;" & vbNewLine & _
                                     "function AjaxBeginRequest(sender, args) {" + vbNewLine + _
                                     "isRequesting = true;" + vbNewLine + _
                                     "setTimeout(function() { if (isRequesting == true) { $find('" & mpeControls_LOADING.ClientID & "').show(); var popup = $find('" & mpeControls_LOADING.ClientID & "'); popup._backgroundElement.style.zIndex = 9990; popup._foregroundElement.style.zIndex = 9991; } }, 2100);" + vbNewLine + _
                                     "window.status = 'please wait...'; document.body.style.cursor = 'wait';" + vbNewLine + _
                                     "}" + vbNewLine + _
                                     "function AjaxPageLoaded(sender, args) {" + vbNewLine + _
                                     "setTimeout(function() {" + vbNewLine + _
                                                 "var divs = document.getElementsByTagName('DIV'); var z = 1;" + vbNewLine + _
                                                 "for (i = 0; i < divs.length; i++) {" + vbNewLine + _
                                                  "if (divs[i].style.zIndex > 9000) {" + vbNewLine + _
                                                    "z = z + i; divs[i].style.zIndex = parseInt(9000 - z);" + vbNewLine + _
                                                  "}" + vbNewLine + _
                                                "}" + vbNewLine + _
                                            "}, 0);" + vbNewLine + _
                                      "isRequesting = false;" + vbNewLine + _
                                      "var MPE = $find('" & mpeControls_LOADING.ClientID & "');" + vbNewLine + _
                                      "if (MPE != null) { $find('" & mpeControls_LOADING.ClientID & "').hide();}" + vbNewLine + _
                                      "window.status = 'Ready'; document.body.style.cursor = 'default';" + vbNewLine + _
                                     "}"

                    Form.Controls.Add(ScriptForm)
                    Form.Controls.Add(LtlNewLineAndTab)

                    ' EnablePartialRendering makes the client PageRequestManager exist, and
                    ' ScriptForm2 subscribes to it. Without it, the beginRequest and pageLoaded
                    ' hooks have nothing to attach to.
                    ScriptManager1 = New AjaxControlToolkit.ToolkitScriptManager
                    ScriptManager1.ID = "ScriptManager1"
                    ScriptManager1.EnablePartialRendering = True

                    ' The ScriptManager emits a client-side proxy for each service reference,
                    ' which lets page script call this web service.
                    Dim service As New ServiceReference("~/Forum/ForumWs.asmx")
                    ScriptManager1.Services.Add(service)

                    Form.Controls.Add(ScriptManager1)
                    Form.Controls.Add(LtlNewLineAndTab)

                    ' Placed after both the handler script and the ScriptManager in Form, so
                    ' AjaxBeginRequest and AjaxPageLoaded are already defined when this line runs.
                    ScriptForm2 = New HtmlGenericControl("script")
                    ScriptForm2.Attributes.Add("type", "text/Javascript")
                    ScriptForm2.InnerHtml = "Sys.WebForms.PageRequestManager.getInstance().add_beginRequest(AjaxBeginRequest); Sys.WebForms.PageRequestManager.getInstance().add_pageLoaded(AjaxPageLoaded);"

                    Form.Controls.Add(ScriptForm2)
                    Form.Controls.Add(LtlNewLineAndTab)

                    hUploadType = New HtmlInputHidden()
                    hUploadType.ID = "hUploadType"
                    Form.Controls.Add(hUploadType)
                    Form.Controls.Add(LtlNewLineAndTab)

                    hUploadTypeName = New HtmlInputHidden()
                    hUploadTypeName.ID = "hUploadTypeName"
                    Form.Controls.Add(hUploadTypeName)
                    Form.Controls.Add(LtlNewLineAndTab)

                    hUploadTypeLanguage = New HtmlInputHidden()
                    hUploadTypeLanguage.ID = "hUploadTypeLanguage"
                    Form.Controls.Add(hUploadTypeLanguage)
                    Form.Controls.Add(LtlNewLineAndTab)

                    hUserId = New HtmlInputHidden()
                    hUserId.ID = "hUserId"
                    Form.Controls.Add(hUserId)
                    Form.Controls.Add(LtlNewLineAndTab)

                    hErrorText = New HtmlInputHidden()
                    hErrorText.ID = "hErrorText"
                    Form.Controls.Add(hErrorText)
                    Form.Controls.Add(LtlNewLineAndTab)

                    ' A ModalPopupExtender needs a target control, and this empty link button
                    ' fills that role. The popup itself is opened from script with show().
                    lnkControls_LOADING = New LinkButton
                    lnkControls_LOADING.ID = "lnkControls_LOADING"
                    Form.Controls.Add(lnkControls_LOADING)
                    Form.Controls.Add(LtlNewLineAndTab)

                    pnlControls_LOADING = New Panel
                    pnlControls_LOADING.ID = "pnlControls_LOADING"
                    ' display: none keeps the panel hidden until the extender shows it.
                    pnlControls_LOADING.Attributes.Add("style", "display: none; width:550px; text-align:center;")
                    pnlControls_LOADING.CssClass = "LoadingPopup"
                    Form.Controls.Add(pnlControls_LOADING)
                    Form.Controls.Add(LtlNewLine)

                    LoadingBgText = New HtmlGenericControl("div")
                    LoadingBgText.Attributes.Add("class", "LoadingBgText")
                    pnlControls_LOADING.Controls.Add(LoadingBgText)
                    pnlControls_LOADING.Controls.Add(LtlNewLineAndTab)

                    LoadingBgText2 = New HtmlGenericControl("div")
                    LoadingBgText2.Attributes.Add("style", "font-size:medium;color:White;")
                    ' ResourceManager.GetString returns Nothing for a missing key, which leaves
                    ' this div empty rather than failing.
                    LoadingBgText2.InnerHtml = My.Resources.ResourceManager.GetString("Resources.Forum.Wait")
                    LoadingBgText.Controls.Add(LoadingBgText2)
                    LoadingBgText.Controls.Add(LtlNewLineAndTab)
                    LoadingBgTextImg = New HtmlImage()
                    LoadingBgTextImg.Attributes.Add("style", "float:left;")
                    LoadingBgTextImg.Src = "~/Forum/Theme/Default/LoadingBig.gif"
                    LoadingBgText.Controls.Add(LoadingBgTextImg)
                    LoadingBgText.Controls.Add(LtlNewLineAndTab)
                    LoadingBgText3 = New HtmlGenericControl("div")
                    LoadingBgText3.Attributes.Add("style", "text-align:left; padding-right:10px;")
                    LoadingBgText3.InnerHtml = My.Resources.ResourceManager.GetString("Resources.Forum.WaitDescription")
                    LoadingBgText.Controls.Add(LoadingBgText3)
                    LoadingBgText.Controls.Add(LtlNewLineAndTab)
                    LoadingBgTextDetails = New HtmlGenericControl("div")
                    LoadingBgTextDetails.Attributes.Add("class", "LoadingBgTextDetails")
                    LoadingBgTextDetails.ID = "LoadingBgTextDetails"
                    LoadingBgTextDetails.Attributes.Add("style", "visibility:hidden;")
                    pnlControls_LOADING.Controls.Add(LoadingBgTextDetails)
                    pnlControls_LOADING.Controls.Add(LtlNewLine)

                    ' Added only now, after its target link and popup panel, with the ClientID
                    ' already written into ScriptForm.
                    Form.Controls.Add(mpeControls_LOADING)
                    Form.Controls.Add(LtlNewLineAndTab)

                    ' Follows the same pattern as the loading popup: a link target, a hidden
                    ' panel, and the extender added last. Its close link reads its ClientID before
                    ' it joins Form.
                    mpeControls_UPLOADS = New AjaxControlToolkit.ModalPopupExtender
                    mpeControls_UPLOADS.ID = "mpeControls_UPLOADS"
                    mpeControls_UPLOADS.PopupControlID = "pnlControls_UPLOADS"
                    mpeControls_UPLOADS.BackgroundCssClass = "LoadingBackground"
                    mpeControls_UPLOADS.TargetControlID = "lnkControls_UPLOADS"

                    UploadType = New HtmlInputHidden()
                    UploadType.ID = "UploadType"
                    UploadType.Value = ""
                    Form.Controls.Add(UploadType)

                    lnkControls_UPLOADS = New LinkButton
                    lnkControls_UPLOADS.ID = "lnkControls_UPLOADS"
                    Form.Controls.Add(lnkControls_UPLOADS)
                    Form.Controls.Add(LtlNewLineAndTab)

                    pnlControls_UPLOADS = New Panel
                    pnlControls_UPLOADS.ID = "pnlControls_UPLOADS"
                    pnlControls_UPLOADS.Attributes.Add("style", "display: none; width:550px; text-align:center;")
                    pnlControls_UPLOADS.CssClass = "LoadingPopup"
                    Form.Controls.Add(pnlControls_UPLOADS)
                    Form.Controls.Add(LtlNewLine)

                    ' Reassigns LoadingBgText to a new div for the upload panel, while the loading
                    ' panel keeps the earlier one as its child. After this call the field refers
                    ' only to the upload div.
                    LoadingBgText = New HtmlGenericControl("div")
                    LoadingBgText.Attributes.Add("class", "LoadingBgText")
                    pnlControls_UPLOADS.Controls.Add(LoadingBgText)
                    pnlControls_UPLOADS.Controls.Add(LtlNewLineAndTab)
                    UploadPictureLabel = New Label()
                    UploadPictureLabel.Attributes.Add("style", "font-size:17px;")
                    UploadPictureLabel.Text = My.Resources.ResourceManager.GetString("Resources.Forum.UploadPicture")
                    LoadingBgText.Controls.Add(UploadPictureLabel)
                    LoadingBgText.Controls.Add(LtlNewLineAndTab)
                    Dim CloseLink As New Literal
                    ' The onclick value is unquoted, so it ends at the first space. The generated
                    ' call contains none as long as the ClientID contains none. Clicking the X
                    ' hides the upload popup.
                    CloseLink.Text = "<b onclick=$find('" + mpeControls_UPLOADS.ClientID + "').hide();>X</b>"
                    LoadingBgText.Controls.Add(CloseLink)
                    UploadPictureDetailsLabel = New Label()
                    UploadPictureDetailsLabel.Text = My.Resources.ResourceManager.GetString("Resources.Forum.UploadPictureDetails")
                    LoadingBgText.Controls.Add(UploadPictureDetailsLabel)
                    LoadingBgText.Controls.Add(LtlNewLineAndTab)
                    ' Its ID must equal AsyncFileUpload1.ThrobberID, because that is how the
                    ' upload control finds the image it shows while a file is uploading.
                    Throbber = New Image()
                    Throbber.ImageUrl = "~/Forum/Theme/Default/Loading.gif"
                    Throbber.ID = "Throbber"
                    LoadingBgText.Controls.Add(Throbber)
                    LoadingBgText.Controls.Add(LtlNewLineAndTab)
                    AsyncFileUpload1 = New AjaxControlToolkit.AsyncFileUpload()
                    AsyncFileUpload1.ID = "AsyncFileUpload1"
                    AsyncFileUpload1.ThrobberID = "Throbber"
                    AsyncFileUpload1.Width = 400
                    ' These name client-side JavaScript functions that the control calls when an
                    ' upload starts, completes or fails, so they must exist on the rendered page.
                    AsyncFileUpload1.OnClientUploadStarted = "StartUpload"
                    AsyncFileUpload1.OnClientUploadComplete = "UploadComplete"
                    AsyncFileUpload1.OnClientUploadError = "UploadError"
                    LoadingBgText.Controls.Add(AsyncFileUpload1)
                    LoadingBgText.Controls.Add(LtlNewLineAndTab)

                    Form.Controls.Add(mpeControls_UPLOADS)
                    Form.Controls.Add(LtlNewLineAndTab)
                End Sub

                ''' <summary>
                ''' AddBaseControls runs on every request, postbacks included, before
                ''' MyBase.OnLoad raises Load, so Load handlers of derived pages always find
                ''' these controls and the posted values reach them.
                ''' </summary>
                Protected Overrides Sub OnLoad(e As EventArgs)
                    AddBaseControls()
                    MyBase.OnLoad(e)
                End Sub

                ''' <summary>
                ''' Members take implicit values from 0 in order, so HomeCategories is 0 and Thread
                ''' is 2. Inserting a member shifts the values of all those after it.
                ''' </summary>
                Public Enum enumActions
                    HomeCategories
                    Category
                    Thread
                End Enum

                ''' <summary>
                ''' Values run from Administrator at 0 to NonAuthenticated at 4 in declaration
                ''' order, so any stored numeric value depends on this order.
                ''' </summary>
                Public Enum enumUserTypes
                    Administrator
                    SuperModerator
                    Moderator
                    Registrered
                    NonAuthenticated
                End Enum

            End Class
        End Class
    End Class
End Class
