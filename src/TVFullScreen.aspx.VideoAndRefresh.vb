Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Drawing
Imports System.Text
Imports System.Drawing.Color
Imports System.Reflection
Imports System.IO
Imports Cylaza.Mediware.CAS.Domain
Imports System.Drawing.Imaging
Imports System.Globalization
Imports Cylaza.Mediware.CAS.Core
Imports System.Data.SqlClient
Imports System.Configuration


Partial Public Class DisplaySystem_TVFullScreen
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState


    ''' <summary>
    ''' Picks one video or embedded player for mediaWindow from the rows of LoadTVMessagesVideo("",
    ''' slno). Rows are routed by display type, location and schedule in the same way as the message
    ''' ticker. Every row that passes replaces mediaWindow's HTML, so the last passing row in table
    ''' order is the one shown. A comma-joined list of all non-null file names is kept in
    ''' txtvdeoslno for the refresh handler. Errors are shown through ShowError and logged with the
    ''' method name and URL.
    ''' </summary>
    Private Sub fillVideo()
        Dim dr As Integer = 0
        Dim StartTime As Date
        Dim EndTime As Date
        Dim dtvideomedia As DataTable
        Dim video As String
        Dim CurrentTime As Date
        Dim Dname, Dcode As String
        Dim OpenTime As Date
        Dim lastdate As Date
        Dim HoCode As String
        Try
            dtvideomedia = New DataTable
            HoCode = Session("HoCode")
            OpenTime = Nothing
            lastdate = Nothing
            StartTime = Nothing
            EndTime = Nothing
            CurrentTime = Nothing
            Dname = ""
            Dcode = ""
            Dim vid As String
            vid = ""
            ' Session "Slno" is passed to the loader. It is also matched, together with "HoCode",
            ' against TDN_SLNO and MH_CODE for location-specific rows.
            Dim slno As String = Session("Slno")

            fillsession()
            Dim strSql As String = ""
            video = ""

            Dim DrVid As DataTable
            DrVid = New DataTable
            ' The video flag is read after fillsession. With "N" the method returns without
            ' touching mediaWindow or txtvdeoslno, leaving the previous player in place.
            If hdnvideodispyn.Value = "N" Then
                Exit Sub
            End If
            ' The first argument is "" here, while the refresh handler passes the stored
            ' txtvdeoslno list instead.
            dtvideomedia = _TVDisplayBll.LoadTVMessagesVideo("", slno)
            If dtvideomedia.Rows.Count > 0 Then

                ' LoadPath returns "N" when building the path fails. In that case the prefix stays
                ' "" and "F" rows use the bare file name as their source. The settings are loaded
                ' a second time to read the value.
                If LoadPath() <> "N" Then
                    video = LoadPath()
                End If
                ' Cleared before the loop, so an empty InnerHtml afterwards means no row matched.
                mediaWindow.InnerHtml = ""
                For dr = 0 To dtvideomedia.Rows.Count - 1

                    If Not IsDBNull(dtvideomedia.Rows(dr)("TSC_FILENAME")) Then
                        ' For example, "a.mp4" then "b.mp4" give "a.mp4,b.mp4". Rows outside their
                        ' schedule are included as well.
                        If Not Trim(vid) = "" Then
                            vid = vid & "," & dtvideomedia.Rows(dr)("TSC_FILENAME").ToString()
                        Else
                            vid = vid & dtvideomedia.Rows(dr)("TSC_FILENAME").ToString()
                        End If
                        txtvdeoslno.Value = vid.ToString()
                    End If

                    ' Routing matches the ticker's rules. "AC" applies everywhere, "SD" needs both
                    ' MH_CODE and TDN_SLNO to match, and "SC" needs MH_CODE only. Schedule type
                    ' "P" tests the full date-time window, and other types test time of day.
                    If dtvideomedia.Rows(dr)("TSC_DISPLAYIN") = "AC" Then
                        If dtvideomedia.Rows(dr)("TSC_SCHTYPE") = "P" Then

                            If (Date.Now >= CDate(dtvideomedia.Rows(dr)("TSD_STARTTIME"))) And (Date.Now <= CDate(dtvideomedia.Rows(dr)("TSD_ENDTIME"))) Then


                                ' File type "F" plays a hosted file. The LoadPath prefix, which
                                ' already ends in "/", is joined directly to the file name inside
                                ' an HTML5 video tag that autoplays and loops.
                                If dtvideomedia.Rows(dr)("TSC_FILETYPE") = "F" Then
                                    Dim file As String = video & IIf(IsDBNull(dtvideomedia.Rows(dr)("TSC_FILENAME")), "", dtvideomedia.Rows(dr)("TSC_FILENAME"))

                                    ' The source is attribute-encoded so quotes or angle brackets
                                    ' in a file name cannot close the src attribute early.
                                    mediaWindow.InnerHtml = "<video id='videot'  controls autoplay loop> <source src='" & System.Web.HttpUtility.HtmlAttributeEncode(file) & "' >"
                                Else

                                    ' Any other type treats TSC_FILENAME as a link or an embed
                                    ' snippet. The tests run in this order. A "?" anywhere gets
                                    ' "&loop=1&autoplay=1&controls=1" appended. Otherwise, text
                                    ' containing "iframe" has its src value extracted. Otherwise
                                    ' "?loop=1&autoplay=1&controls=1" is appended, so "clip"
                                    ' becomes "clip?loop=1&autoplay=1&controls=1".
                                    Dim file As String = IIf(IsDBNull(dtvideomedia.Rows(dr)("TSC_FILENAME")), "", dtvideomedia.Rows(dr)("TSC_FILENAME"))

                                    If file.Contains("?") Then
                                        mediaWindow.InnerHtml = "<iframe id='videot'  src='" & System.Web.HttpUtility.HtmlAttributeEncode(file) & "&loop=1&autoplay=1&controls=1' frameborder='0' allowfullscreen></iframe>"
                                    ElseIf file.Contains("iframe") Then
                                        ' The pattern captures the src value, quoted or not, up to
                                        ' the next quote, whitespace or ">". For <iframe src="X"
                                        ' width=...>, group 1 is X. With no match, Groups(1).Value
                                        ' is "" and the iframe gets an empty src. The extracted
                                        ' value gets no loop or autoplay parameters.
                                        mediaWindow.InnerHtml = "<iframe id='videot' src='" & System.Web.HttpUtility.HtmlAttributeEncode(System.Text.RegularExpressions.Regex.Match(file, "src\s*=\s*[""']?([^""'\s>]*)").Groups(1).Value) & "' frameborder='0' allowfullscreen></iframe>"
                                    Else

                                        mediaWindow.InnerHtml = "<iframe id='videot'  src='" & System.Web.HttpUtility.HtmlAttributeEncode(file) & "?loop=1&autoplay=1&controls=1' frameborder='0' allowfullscreen></iframe>"
                                    End If
                                End If
                            End If
                        Else
                            ' Same time-of-day test as the ticker: each value is reduced to
                            ' "HH:mm", so only hour and minute compare. A start later than the end
                            ' spans midnight; 22:00 to 06:00 includes both 23:15 and 05:00.
                            StartTime = CDate(CDate(dtvideomedia.Rows(dr)("TSD_STARTTIME")).ToString("HH:mm", CultureInfo.InvariantCulture))
                            EndTime = CDate(CDate(dtvideomedia.Rows(dr)("TSD_ENDTIME")).ToString("HH:mm", CultureInfo.InvariantCulture))
                            CurrentTime = DateTime.Now.ToString("HH:mm", CultureInfo.InvariantCulture)
                            If (StartTime <= EndTime And CurrentTime >= StartTime And CurrentTime <= EndTime) Or (StartTime > EndTime And (CurrentTime >= StartTime Or CurrentTime <= EndTime)) Then


                                If dtvideomedia.Rows(dr)("TSC_FILETYPE") = "F" Then
                                    Dim file As String = video & IIf(IsDBNull(dtvideomedia.Rows(dr)("TSC_FILENAME")), "", dtvideomedia.Rows(dr)("TSC_FILENAME"))
                                    mediaWindow.InnerHtml = "<video id='videot' controls autoplay loop> <source src='" & System.Web.HttpUtility.HtmlAttributeEncode(file) & "' >"
                                Else

                                    Dim file As String = IIf(IsDBNull(dtvideomedia.Rows(dr)("TSC_FILENAME")), "", dtvideomedia.Rows(dr)("TSC_FILENAME"))
                                    If file.Contains("?") Then
                                        mediaWindow.InnerHtml = "<iframe id='videot' src='" & System.Web.HttpUtility.HtmlAttributeEncode(file) & "&loop=1&autoplay=1&controls=1' frameborder='0' allowfullscreen></iframe>"

                                    ElseIf file.Contains("iframe") Then
                                        mediaWindow.InnerHtml = "<iframe id='videot' src='" & System.Web.HttpUtility.HtmlAttributeEncode(System.Text.RegularExpressions.Regex.Match(file, "src\s*=\s*[""']?([^""'\s>]*)").Groups(1).Value) & "' frameborder='0' allowfullscreen></iframe>"

                                    Else

                                        mediaWindow.InnerHtml = "<iframe id='videot' src='" & System.Web.HttpUtility.HtmlAttributeEncode(file) & "?loop=1&autoplay=1&controls=1' frameborder='0' allowfullscreen></iframe>"
                                    End If
                                End If
                            End If
                        End If


                    ElseIf dtvideomedia.Rows(dr)("TSC_DISPLAYIN") = "SD" Then

                        ' Both keys are compared as strings against the session values read at the
                        ' start. A mismatch on either skips the row entirely.
                        If dtvideomedia.Rows(dr)("MH_CODE").ToString() = HoCode And dtvideomedia.Rows(dr)("TDN_SLNO").ToString() = slno Then
                            If dtvideomedia.Rows(dr)("TSC_SCHTYPE") = "P" Then
                                If (Date.Now >= CDate(dtvideomedia.Rows(dr)("TSD_STARTTIME"))) And (Date.Now <= CDate(dtvideomedia.Rows(dr)("TSD_ENDTIME"))) Then


                                    If dtvideomedia.Rows(dr)("TSC_FILETYPE") = "F" Then
                                        Dim file As String = video & IIf(IsDBNull(dtvideomedia.Rows(dr)("TSC_FILENAME")), "", dtvideomedia.Rows(dr)("TSC_FILENAME"))

                                        mediaWindow.InnerHtml = "<video id='videot'  autoplay loop controls> <source src='" & System.Web.HttpUtility.HtmlAttributeEncode(file) & "' >"

                                    Else
                                        Dim file As String = IIf(IsDBNull(dtvideomedia.Rows(dr)("TSC_FILENAME")), "", dtvideomedia.Rows(dr)("TSC_FILENAME"))
                                        If file.Contains("?") Then
                                            mediaWindow.InnerHtml = "<iframe id='videot' src='" & System.Web.HttpUtility.HtmlAttributeEncode(file) & "&loop=1&autoplay=1&controls=1' frameborder='0' allowfullscreen></iframe>"
                                        ElseIf file.Contains("iframe") Then
                                            mediaWindow.InnerHtml = "<iframe id='videot' src='" & System.Web.HttpUtility.HtmlAttributeEncode(System.Text.RegularExpressions.Regex.Match(file, "src\s*=\s*[""']?([^""'\s>]*)").Groups(1).Value) & "' frameborder='0' allowfullscreen></iframe>"
                                        Else

                                            mediaWindow.InnerHtml = "<iframe id='videot' src='" & System.Web.HttpUtility.HtmlAttributeEncode(file) & "?loop=1&autoplay=1&controls=1' frameborder='0' allowfullscreen></iframe>"
                                        End If
                                    End If
                                End If
                            Else
                                StartTime = CDate(CDate(dtvideomedia.Rows(dr)("TSD_STARTTIME")).ToString("HH:mm", CultureInfo.InvariantCulture))
                                EndTime = CDate(CDate(dtvideomedia.Rows(dr)("TSD_ENDTIME")).ToString("HH:mm", CultureInfo.InvariantCulture))
                                CurrentTime = DateTime.Now.ToString("HH:mm", CultureInfo.InvariantCulture)
                                If (StartTime <= EndTime And CurrentTime >= StartTime And CurrentTime <= EndTime) Or (StartTime > EndTime And (CurrentTime >= StartTime Or CurrentTime <= EndTime)) Then


                                    If dtvideomedia.Rows(dr)("TSC_FILETYPE") = "F" Then
                                        Dim file As String = video & IIf(IsDBNull(dtvideomedia.Rows(dr)("TSC_FILENAME")), "", dtvideomedia.Rows(dr)("TSC_FILENAME"))

                                        mediaWindow.InnerHtml = "<video id='videot'  controls autoplay loop> <source src='" & System.Web.HttpUtility.HtmlAttributeEncode(file) & "' >"
                                    Else
                                        Dim file As String = IIf(IsDBNull(dtvideomedia.Rows(dr)("TSC_FILENAME")), "", dtvideomedia.Rows(dr)("TSC_FILENAME"))
                                        If file.Contains("?") Then
                                            mediaWindow.InnerHtml = "<iframe id='videot' src='" & System.Web.HttpUtility.HtmlAttributeEncode(file) & "&loop=1&autoplay=1&controls=1' frameborder='0' allowfullscreen></iframe>"

                                        ElseIf file.Contains("iframe") Then
                                            mediaWindow.InnerHtml = "<iframe id='videot' src='" & System.Web.HttpUtility.HtmlAttributeEncode(System.Text.RegularExpressions.Regex.Match(file, "src\s*=\s*[""']?([^""'\s>]*)").Groups(1).Value) & "' frameborder='0' allowfullscreen></iframe>"
                                        Else

                                            mediaWindow.InnerHtml = "<iframe id='videot'  src='" & System.Web.HttpUtility.HtmlAttributeEncode(file) & "?loop=1&autoplay=1&controls=1' frameborder='0' allowfullscreen></iframe>"
                                        End If
                                    End If

                                End If
                            End If
                        End If

                    ElseIf dtvideomedia.Rows(dr)("TSC_DISPLAYIN") = "SC" Then

                        ' "SC" rows are checked against MH_CODE alone, so TDN_SLNO does not matter
                        ' for them.
                        If dtvideomedia.Rows(dr)("MH_CODE").ToString() = HoCode Then
                            If dtvideomedia.Rows(dr)("TSC_SCHTYPE") = "P" Then
                                If (Date.Now >= CDate(dtvideomedia.Rows(dr)("TSD_STARTTIME"))) And (Date.Now <= CDate(dtvideomedia.Rows(dr)("TSD_ENDTIME"))) Then

                                    Dim strFilepath As String = Server.MapPath("~") & "/TV/Videos/cylaza.mp4"
                                    If dtvideomedia.Rows(dr)("TSC_FILETYPE") = "F" Then
                                        Dim file As String = video & IIf(IsDBNull(dtvideomedia.Rows(dr)("TSC_FILENAME")), "", dtvideomedia.Rows(dr)("TSC_FILENAME"))

                                        mediaWindow.InnerHtml = "<video id='videot' autoplay loop controls> <source src='" & System.Web.HttpUtility.HtmlAttributeEncode(file) & "' >"

                                    Else
                                        Dim file As String = IIf(IsDBNull(dtvideomedia.Rows(dr)("TSC_FILENAME")), "", dtvideomedia.Rows(dr)("TSC_FILENAME"))
                                        If file.Contains("?") Then
                                            mediaWindow.InnerHtml = "<iframe id='videot'  src='" & System.Web.HttpUtility.HtmlAttributeEncode(file) & "&loop=1&autoplay=1&controls=1' frameborder='0' allowfullscreen></iframe>"
                                        ElseIf file.Contains("iframe") Then
                                            mediaWindow.InnerHtml = "<iframe id='videot' src='" & System.Web.HttpUtility.HtmlAttributeEncode(System.Text.RegularExpressions.Regex.Match(file, "src\s*=\s*[""']?([^""'\s>]*)").Groups(1).Value) & "' frameborder='0' allowfullscreen></iframe>"
                                        Else

                                            mediaWindow.InnerHtml = "<iframe id='videot' src='" & System.Web.HttpUtility.HtmlAttributeEncode(file) & "?loop=1&autoplay=1&controls=1' frameborder='0' allowfullscreen></iframe>"
                                        End If
                                    End If
                                End If
                            Else
                                StartTime = CDate(CDate(dtvideomedia.Rows(dr)("TSD_STARTTIME")).ToString("HH:mm", CultureInfo.InvariantCulture))
                                EndTime = CDate(CDate(dtvideomedia.Rows(dr)("TSD_ENDTIME")).ToString("HH:mm", CultureInfo.InvariantCulture))
                                CurrentTime = DateTime.Now.ToString("HH:mm", CultureInfo.InvariantCulture)
                                If (StartTime <= EndTime And CurrentTime >= StartTime And CurrentTime <= EndTime) Or (StartTime > EndTime And (CurrentTime >= StartTime Or CurrentTime <= EndTime)) Then

                                    If dtvideomedia.Rows(dr)("TSC_FILETYPE") = "F" Then
                                        Dim file As String = video & IIf(IsDBNull(dtvideomedia.Rows(dr)("TSC_FILENAME")), "", dtvideomedia.Rows(dr)("TSC_FILENAME"))

                                        mediaWindow.InnerHtml = "<video id='videot' autoplay loop controls> <source src='" & System.Web.HttpUtility.HtmlAttributeEncode(file) & "' >"

                                    Else
                                        Dim file As String = IIf(IsDBNull(dtvideomedia.Rows(dr)("TSC_FILENAME")), "", dtvideomedia.Rows(dr)("TSC_FILENAME"))
                                        If file.Contains("?") Then
                                            mediaWindow.InnerHtml = "<iframe id='videot' src='" & System.Web.HttpUtility.HtmlAttributeEncode(file) & "&loop=1&autoplay=1&controls=1' frameborder='0' allowfullscreen></iframe>"
                                        ElseIf file.Contains("iframe") Then
                                            mediaWindow.InnerHtml = "<iframe id='videot' src='" & System.Web.HttpUtility.HtmlAttributeEncode(System.Text.RegularExpressions.Regex.Match(file, "src\s*=\s*[""']?([^""'\s>]*)").Groups(1).Value) & "' frameborder='0' allowfullscreen></iframe>"
                                        Else

                                            mediaWindow.InnerHtml = "<iframe id='videot' src='" & System.Web.HttpUtility.HtmlAttributeEncode(file) & "?loop=1&autoplay=1&controls=1' frameborder='0' allowfullscreen></iframe>"
                                        End If
                                    End If

                                End If
                            End If
                        End If
                    End If
                Next
                ' Hidden when no row passed.
                If mediaWindow.InnerHtml = "" Then
                    mediaWindow.Visible = False
                Else
                    mediaWindow.Visible = True
                End If
                ' The script stretches #videot to fill its container. uplDetail.Update then sends
                ' the new markup in the partial postback.
                _genFun.RunScript(Me, "$('#videot').css('width','100%');$('#videot').css('height','100%')", True)
                uplDetail.Update()

            End If

        Catch ex As Exception
            _genFun.RunScript(Me, "ShowError('Error','" & System.Web.HttpUtility.JavaScriptStringEncode(ex.Message) & "');", False)
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Server handler for the refresh button; it redraws the token grid, the tickers and the video.
    ''' Doctor leave is rebuilt first when scroll news is "Y". Sessions of type "OPR" redraw the
    ''' grid with no token and refresh media from the stored lists. Other sessions load this
    ''' screen's tokens and redraw the grid once per token row. Both paths then check for a day
    ''' change, apply the font size and queue changeTitle and setpageheight. An exception from any
    ''' called method, filldoctorLeave included, ends in the Catch, which shows and logs it.
    ''' </summary>
    Protected Sub btnrefreshs_ServerClick(sender As Object, e As EventArgs) Handles btnrefreshs.ServerClick
        Dim dtref As New DataTable
        Dim dtmessage As New DataTable
        Dim dtVideo As New DataTable
        Dim strSelectedtList As String
        Dim currentStat As String = ""
        Dim idx As Integer = 0
        Dim dr As DataRow
        Dim messageCallTime As Date
        Dim cv_CallDate As Date
        Try

            If hdnscrollnews.Value = "Y" Then
                filldoctorLeave()
            End If
            ' Only the exact session value "OPR" takes this branch; any other or missing type
            ' takes the token path.
            If Session("type") = "OPR" Then


                ' Query value "Format" picks the grid layout. "1" uses fillGridMultDr, "2" uses
                ' fillGridNextPatient, "3" uses fillGridNextPatientwithDoctor, and anything else,
                ' including a missing value, uses fillGrid.
                If Request("Format") = "1" Then
                    fillGridMultDr("", "")
                ElseIf Request("Format") = "2" Then
                    fillGridNextPatient("", "")
                ElseIf Request("Format") = "3" Then
                    fillGridNextPatientwithDoctor("", "")
                Else
                    fillGrid("", "", "")
                End If
                ' The lists that fillMessages and fillVideo wrote into txtmsgslno and txtvdeoslno
                ' are passed back to the loaders. A non-empty result triggers a rebuild.
                dtmessage = _TVDisplayBll.LoadTVMessages(txtmsgslno.Value)

                dtVideo = _TVDisplayBll.LoadTVMessagesVideo(txtvdeoslno.Value, Session("Slno"))
                ' When both tables have rows, fillVideo runs twice in the same request, and the
                ' second run rebuilds the same player.
                If dtmessage.Rows.Count > 0 Then
                    divData.InnerHtml = ""
                    fillMessages()
                    fillVideo()
                End If
                If dtVideo.Rows.Count > 0 Then
                    fillVideo()
                End If

            Else

                strSelectedtList = ""
                ' A non-empty "SlnoToken" session value takes priority over the txtslnos field as
                ' the list sent to LoadTokensinTV. The doctor code from the query string is passed
                ' only for formats "2" and "3".
                If Session("SlnoToken") <> "" Then
                    strSelectedtList = Session("SlnoToken")
                Else
                    strSelectedtList = txtslnos.Value
                End If

                dtref = _TVDisplayBll.LoadTokensinTV(Session("HoCode"), Session("Slno"), strSelectedtList, If(Request("Format") = "2" Or Request("Format") = "3", Request("DoCode"), ""))
                ' While the ticker already shows content, the stored message list is passed. When
                ' the ticker is empty, "" is passed.
                If Not divData.InnerHtml = "" Then

                    dtmessage = _TVDisplayBll.LoadTVMessages(txtmsgslno.Value)
                Else

                    dtmessage = _TVDisplayBll.LoadTVMessages("")

                End If
                dtVideo = _TVDisplayBll.LoadTVMessagesVideo(txtvdeoslno.Value, Session("Slno"))

                If dtref.Rows.Count > 0 Then
                    ' Each token row redraws the grid with its VSN_TOKEN and DO_CODE. In the
                    ' default format, rows with PCC_TYPE "PB" also pass TRC_DISPLAYNAME, and all
                    ' other rows pass "".
                    For Each dr In dtref.Rows
                        If Request("Format") = "1" Then
                            fillGridMultDr(dr("VSN_TOKEN"), dr("DO_CODE"))
                        ElseIf Request("Format") = "2" Then
                            fillGridNextPatient(dr("VSN_TOKEN"), dr("DO_CODE"))
                        ElseIf Request("Format") = "3" Then
                            fillGridNextPatientwithDoctor(dr("VSN_TOKEN"), dr("DO_CODE"))
                        Else
                            If dr("PCC_TYPE") = "PB" Then
                                fillGrid(dr("VSN_TOKEN"), dr("DO_CODE").ToString(), dr("TRC_DISPLAYNAME").ToString())
                            Else
                                fillGrid(dr("VSN_TOKEN"), dr("DO_CODE").ToString(), "")
                            End If

                        End If
                    Next

                Else
                    ' With no tokens, the grid is drawn empty and the client hides #infodiv and
                    ' shows #divItemSelection.
                    If Request("Format") = "1" Then
                        fillGridMultDr("", "")
                    ElseIf Request("Format") = "2" Then
                        fillGridNextPatient("", "")
                    ElseIf Request("Format") = "3" Then
                        fillGridNextPatientwithDoctor("", "")
                    Else
                        fillGrid("", "", "")
                    End If
                    _genFun.RunScript(Me, "$('#infodiv').hide();$('#divItemSelection').show();", True)

                    ' hdnCallTime is parsed as "dd/MM/yyyy". If that date is earlier than today,
                    ' the selection area is blanked and getDateRefresh runs on the client.
                    If hdnCallTime.Value <> "" Then
                        _genFun.ConvertToDate(hdnCallTime.Value, cv_CallDate, "dd/MM/yyyy")
                        If Date.Today > cv_CallDate Then
                            divItemSelection.InnerHtml = "<div></div> "
                            _genFun.RunScript(Me, "getDateRefresh();", True)
                        End If
                    End If

                End If

                ' An empty txtmsgslno is contained in any string. So when no list is stored, only
                ' a non-empty message table triggers the rebuild.
                If dtmessage.Rows.Count > 0 OrElse Not divData.InnerHtml.Contains(txtmsgslno.Value) Then
                    fillMessages()
                End If

                If dtVideo.Rows.Count > 0 Then

                    fillVideo()

                End If

            End If

            ' Runs for both session types. A call date earlier than today blanks the selection
            ' area and queues reloadPage.
            If hdnCallTime.Value <> "" Then
                _genFun.ConvertToDate(hdnCallTime.Value, messageCallTime, "dd/MM/yyyy")
                If Date.Today > messageCallTime Then
                    divItemSelection.InnerHtml = "<div></div> "
                    _genFun.RunScript(Me, "reloadPage();", True)
                End If
            End If

            ' hdnfontperc is used as a pixel size, so "24" gives font-size 24px. It is applied
            ' only while the selection area has content.
            If divItemSelection.InnerHtml <> "" Then
                If hdnfontperc.Value <> "" Then
                    divItemSelection.Style.Add("font-size", hdnfontperc.Value & "px")
                End If
            End If
            ' Queued last on every refresh that completes without an exception.
            _genFun.RunScript(Me, "changeTitle();", True)
            _genFun.RunScript(Me, "setpageheight();", True)
        Catch ex As Exception
            _genFun.RunScript(Me, "ShowError('Error','" & System.Web.HttpUtility.JavaScriptStringEncode(ex.Message) & "');", False)
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the web folder prefix for hosted TV videos. The prefix is the hospital settings'
    ''' WebImagePath without its trailing "/", followed by "/&lt;folder&gt;/TVVideo/". The folder is
    ''' the PatientFileFolder app setting, or "PatientDocs" when that is missing or empty. With
    ''' WebImagePath "media/" and no setting, the result is "media/PatientDocs/TVVideo/". Any
    ''' exception in the inner block returns "N", which fillVideo treats as no prefix.
    ''' </summary>
    Private Function LoadPath() As String

        Dim strftp As String = ""
        Dim FtpUsername As String = ""
        Dim ftppassword As String = ""
        Dim WebImagePath As String = ""
        Dim Filepath As String
        Dim ImageFolderPath As String = ""
        Dim VideoFolderPath As String
        Dim dtvideos As New DataTable

        Try
            Dim _SettingsBLL As SettingsBLL
            Dim objHospitalSettingsDto As HospitalSettingsDto
            Try
                _SettingsBLL = New SettingsBLL
                objHospitalSettingsDto = New HospitalSettingsDto
                ' The settings are fetched fresh on every call, and fillVideo calls this method
                ' twice per run.
                objHospitalSettingsDto = _SettingsBLL.GetHospitalSettings
                strftp = objHospitalSettingsDto.FtpImagePath
                FtpUsername = objHospitalSettingsDto.FtpUserName
                ftppassword = objHospitalSettingsDto.FtpPassword
                WebImagePath = objHospitalSettingsDto.WebImagePath
                If strftp = "" Then
                    strftp = objHospitalSettingsDto.FtpImagePath
                    FtpUsername = objHospitalSettingsDto.FtpUserName
                    ftppassword = objHospitalSettingsDto.FtpPassword
                    WebImagePath = objHospitalSettingsDto.WebImagePath
                End If
                'Loading File path


                ImageFolderPath = ConfigurationManager.AppSettings("PatientFileFolder")
                ' Both Nothing and "" fall back to "PatientDocs". A configured value is wrapped in
                ' slashes, so "Docs" becomes "/Docs/".
                If IsNothing(ImageFolderPath) Then
                    ImageFolderPath = "/" & "PatientDocs" & "/"
                ElseIf String.IsNullOrEmpty(ImageFolderPath) Then
                    ImageFolderPath = "/" & "PatientDocs" & "/"
                Else
                    ImageFolderPath = "/" & ImageFolderPath & "/"
                End If
                VideoFolderPath = ImageFolderPath + "TVVideo" & "/"
                ' TrimEnd strips every trailing "/" from the base. Joining it to VideoFolderPath,
                ' which starts with "/", then leaves exactly one separator between them.
                strftp = strftp.TrimEnd("/")
                WebImagePath = WebImagePath.TrimEnd("/")
                Dim ftppath As String = strftp + VideoFolderPath
                Dim folderFtpPath As String = WebImagePath + VideoFolderPath
                Filepath = folderFtpPath
            Catch ex As Exception
                ' Any failure above, such as the settings load or a Nothing WebImagePath meeting
                ' TrimEnd, yields the marker "N".
                Filepath = "N"
            End Try

        Finally

        End Try
        Return Filepath

    End Function


End Class
