Imports System.Web

Partial Public Class DisplaySystem_TVFullScreen
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Each control field is bound by ASP.NET to the markup element with the same ID, and the
    ''' hidden inputs declared below keep their values across postbacks, which is how state such as
    ''' the "N" flags set on first load carries from one request to the next.
    ''' </summary>
    Protected WithEvents ScriptManger1 As Global.System.Web.UI.ScriptManager
    Protected WithEvents divTitle As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents UpdatePanel2 As Global.System.Web.UI.UpdatePanel
    Protected WithEvents divhead As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents UpdateProgess1 As Global.System.Web.UI.UpdateProgress
    Protected WithEvents txtslnos As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents divItemSelection As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents btnrefreshs As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents txtmsgslno As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtvdeoslno As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents prvNRToken As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents prvRVToken As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents prvBRToken As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents PCN_SLNO As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents prvPtid As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnvideoheight As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnvideowidth As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnfontperc As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnvideopos As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnvideodispyn As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnscrollnews As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnnewsduration As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdndrleaveduration As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnOldMsg As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnNewMsg As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnCallTime As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnPcnSlno As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnPtno As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents infodiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents updPanel1 As Global.System.Web.UI.UpdatePanel
    Protected WithEvents mediaWindow As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents MedTable As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents divData As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents divScroller As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents plhldr As Global.System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents uplDetail As Global.System.Web.UI.UpdatePanel
    Protected WithEvents divData1 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents divScroller1 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents UpdatePanel1News As Global.System.Web.UI.UpdatePanel
    Protected WithEvents VText As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents Audiotokendiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents UpdatePanle1token As Global.System.Web.UI.UpdatePanel
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents AudioDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    Dim _genFun As New GenFunction
    Private _dt As New DataTable
    ''' <summary>
    ''' Business-layer object used by fillsession to look up a display's settings from the client IP
    ''' address.
    ''' </summary>
    Private _TVDisplayBll As New Cylaza.Mediware.CAS.Domain.TVDisplaySystemBLL
    Dim strSlno As String = ""
    Dim needSound As Boolean = False

    ''' <summary>
    ''' Restores the session from a verificationcode parameter when needed, fills the display
    ''' content only on the first load, and re-registers the layout and title scripts on every
    ''' request.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Runs only when UserCode or HoCode is missing and verificationcode is non-blank after
        ' trimming; if both session values already exist, any verificationcode is ignored. Or (not
        ' OrElse) evaluates both session checks.
        If (String.IsNullOrEmpty(Session("UserCode")) Or String.IsNullOrEmpty(Session("HoCode"))) AndAlso Not IsNothing(Request("verificationcode")) AndAlso Len(Trim(Request("verificationcode"))) > 0 Then
            ' UserCode is the first four characters of the returned string and HoCode the last
            ' two. For a 10-character result, characters 1–4 and 9–10 are used and 5–8 are
            ' ignored. Left and Right return the whole string when it is shorter, so both values
            ' can overlap.
            Dim strdtls As String = _genFun.GetDecriptData(Trim(Request("verificationcode")), "A")
            Session("UserCode") = Trim(Left(strdtls, 4))
            Session("HoCode") = Trim(Right(strdtls, 2))
            ' An empty result leaves both values empty, so the error is shown. Exit Sub also skips
            ' the scripts registered at the end of Page_Load.
            If String.IsNullOrEmpty(Session("UserCode")) OrElse String.IsNullOrEmpty(Session("HoCode")) Then
                _genFun.RunScript(Me, "ShowError('Error','Failed to load from direct url');", True)
                Exit Sub
            End If
        End If

        ' Postbacks, including UpdatePanel refreshes, skip this block, so content is filled once
        ' and the flags below are not reset.
        If Not Page.IsPostBack Then
            Try
                hdnscrollnews.Value = "N"
                hdnvideodispyn.Value = "N"
                ' fillsession runs first because it writes Slno, type and possibly HoCode into the
                ' session before the layout and fill methods run.
                fillsession()
                setDivs()

                ' Request searches the query string, form, cookies and server variables. "1", "2"
                ' and "3" pick a layout; any other value, including none, uses fillGrid.
                If Request("Format") = "1" Then
                    fillGridMultDr("", "")
                ElseIf Request("Format") = "2" Then
                    fillGridNextPatient("", "")
                ElseIf Request("Format") = "3" Then
                    fillGridNextPatientwithDoctor("", "")
                Else
                    fillGrid("", "", "")
                End If
                fillMessages()
                fillVideo()
                filldoctorLeave()

                _genFun.RunScript(Me, "changeTitle();", True)

            Catch ex As Exception
                ' A failure is logged without being shown, and the fill calls after the failing
                ' one are skipped. The script registrations below still run.
                _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            End Try
        End If
        ' These run on every request, so on the first load setDivs and changeTitle run twice.
        setDivs()
        _genFun.RunScript(Me, "changeTitle();", True)

        ' Registers client script that clicks the #btnFullscreen element and sets the page height
        ' once the page loads.
        _genFun.RunScript(Me, "$('#btnFullscreen').click();setpageheight();", True)

    End Sub


    ''' <summary>
    ''' A Slno in the query string takes priority over the IP-based lookup.
    ''' </summary>
    Private Sub fillsession()
        Try
            If Request.QueryString("Slno") <> "" Then
                Session("Slno") = Request.QueryString("Slno")
                If Request.QueryString("Slno") <> "" Then
                    ' A missing type parameter stores Nothing in Session("type").
                    Session("type") = Request.QueryString("type")
                End If
            Else
                ' This local _dt shadows the class field of the same name.
                Dim ipaddress As String = _genFun.GetClientIPAddress()
                Dim _dt As DataTable = _TVDisplayBll.GetDISPDetails(ipaddress)
                ' Only the first matching row is used. With no rows, the session keeps any earlier
                ' values. A row overwrites HoCode, even one set from verificationcode in
                ' Page_Load.
                If _dt.Rows.Count > 0 Then
                    Session("Slno") = _dt.Rows(0)("TDN_SLNO").ToString()
                    Session("HoCode") = _dt.Rows(0)("MH_CODE").ToString()
                    Session("type") = _dt.Rows(0)("TDC_TYPE").ToString()
                End If

            End If

            _genFun.RunScript(Me, "setpageheight();", True)

        Catch ex As Exception
            ' The message is encoded so it can sit inside the single-quoted JavaScript literal.
            ' The exception is not rethrown, so Page_Load continues with setDivs.
            _genFun.RunScript(Me, "ShowError('Error','" & HttpUtility.JavaScriptStringEncode(ex.Message) & "');", False)
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub


End Class
