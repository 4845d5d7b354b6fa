Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Web.HttpContext
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web.UI
Imports System.IO
Imports System.Globalization
Imports System.Math

Partial Public Class DisplaySystem_TVFullScreen
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState


#Region "User defined functions"

    ''' <summary>
    ''' This function used to fill the scroll messages
    ''' </summary>
    Private Sub fillMessages()
        Try
            Dim dtstickysch As New DataTable
            Dim dtmesg As DataTable
            Dim strloc As String = Session("HoCode")
            Dim StartTime As Date = Nothing
            Dim EndTime As Date = Nothing
            Dim CurrentTime As Date = Nothing
            Dim strFromTime As String = ""
            Dim strToTime As String = ""
            Dim sbMessages As New StringBuilder
            Dim shownMessages As String = ""
            Dim strSno As String = ""
            strSno = Session("Slno")
            fillsession()

            dtmesg = New DataTable
            ' When the scroll-news flag is "N", both ticker bands are emptied and hidden, and no
            ' message data is loaded.
            If hdnscrollnews.Value = "N" Then
                divData.InnerHtml = ""
                divData1.InnerHtml = ""
                divScroller.Visible = False
                divScroller1.Visible = False
                divScroller1.Attributes.Remove("hid")
                divScroller.Attributes.Remove("hid")
            Else
                dtmesg = _TVDisplayBll.LoadTVMessages("")
                If dtmesg.Rows.Count > 0 Then
                    ' Only rows whose TSC_DISPLAYTYPE is "TT" feed this ticker. The Select is run
                    ' once to count and again to copy, because CopyToDataTable throws on an empty
                    ' row set. When nothing matches, dtstickysch stays the empty table created
                    ' above and the loop never runs.
                    If dtmesg.Select("TSC_DISPLAYTYPE='TT'").Count > 0 Then
                        dtstickysch = (dtmesg.Select("TSC_DISPLAYTYPE='TT'")).CopyToDataTable()
                    End If

                    If dtstickysch.Rows.Count > 0 Then
                        sbMessages = New StringBuilder()

                        For i As Integer = 0 To dtstickysch.Rows.Count - 1

                            If IsDBNull(dtstickysch.Rows(i).Item("TSC_TEXTMESSAGE")) = False Then
                                ' Comma-joins every non-null message text in row order, whether or
                                ' not its schedule is active now. For example, texts "A" then "B"
                                ' give "A,B". The Trim test only keeps a comma off the first
                                ' entry. The refresh handler passes this list back to
                                ' LoadTVMessages.
                                If Trim(shownMessages) <> "" Then
                                    shownMessages = shownMessages + "," + dtstickysch.Rows(i).Item("TSC_TEXTMESSAGE").ToString()
                                Else
                                    shownMessages += dtstickysch.Rows(i).Item("TSC_TEXTMESSAGE").ToString()
                                End If
                                txtmsgslno.Value = shownMessages
                            End If
                            ' Each row is routed by TSC_DISPLAYIN. "AC" rows are considered on
                            ' every screen. "SD" rows are considered only when both MH_CODE and
                            ' TDN_SLNO match the session values. "SC" rows are considered when
                            ' MH_CODE alone matches. Rows with any other value are never appended.
                            If dtstickysch.Rows(i).Item("TSC_DISPLAYIN") = "AC" Then
                                ' Schedule type "P" compares the full date and time with
                                ' TSD_STARTTIME and TSD_ENDTIME, both ends inclusive. Every other
                                ' type compares only the time of day, so its window repeats each
                                ' day.
                                If dtstickysch.Rows(i).Item("TSC_SCHTYPE") = "P" Then
                                    If Date.Now >= dtstickysch.Rows(i).Item("TSD_STARTTIME") And Date.Now <= dtstickysch.Rows(i).Item("TSD_ENDTIME") Then
                                        ' Each active message becomes a bullet image line followed
                                        ' by the HTML-encoded text. Markup inside a message is
                                        ' therefore shown as literal text, not rendered.
                                        sbMessages.AppendLine("<img src='img/ILoad.gif' style='width:30px;height:29px;' class='scrollbulletin'/>")
                                        sbMessages.AppendLine(System.Web.HttpUtility.HtmlEncode(dtstickysch.Rows(i).Item("TSC_TEXTMESSAGE")))
                                    End If
                                Else
                                    ' Start, end and now are each cut to "HH:mm" and converted
                                    ' back to Date, so all three share the same date part and
                                    ' compare by hour and minute only. Seconds are dropped, so the
                                    ' whole end minute still counts as inside the window.
                                    StartTime = CDate(dtstickysch.Rows(i).Item("TSD_STARTTIME")).ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture)
                                    EndTime = CDate(dtstickysch.Rows(i).Item("TSD_ENDTIME")).ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture)
                                    CurrentTime = System.DateTime.Now.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture)
                                    ' The second clause handles windows that cross midnight. With
                                    ' start 22:00 and end 06:00, StartTime > EndTime. At 23:15
                                    ' CurrentTime >= StartTime holds, and at 05:00 CurrentTime <=
                                    ' EndTime holds, so both show; at 12:00 neither holds. For
                                    ' start 09:00 and end 17:00, the first clause alone decides.
                                    If (StartTime <= EndTime And CurrentTime >= StartTime And CurrentTime <= EndTime) Or (StartTime > EndTime And (CurrentTime >= StartTime Or CurrentTime <= EndTime)) Then
                                        sbMessages.AppendLine("<img src='img/ILoad.gif' style='width:30px;height:29px;' class='scrollbulletin'/>")
                                        sbMessages.AppendLine(System.Web.HttpUtility.HtmlEncode(dtstickysch.Rows(i).Item("TSC_TEXTMESSAGE")))
                                    End If
                                End If

                                ' Overwritten for every "AC" row, whatever its schedule. After the
                                ' loop it holds the text of the last routed row, and that value is
                                ' compared with hdnOldMsg further down.
                                hdnNewMsg.Value = If(IsDBNull(dtstickysch.Rows(i).Item("TSC_TEXTMESSAGE")), "", dtstickysch.Rows(i).Item("TSC_TEXTMESSAGE"))
                            Else
                                If dtstickysch.Rows(i).Item("TSC_DISPLAYIN") = "SD" Then
                                    If dtstickysch.Rows(i).Item("MH_CODE").ToString() = strloc And dtstickysch.Rows(i).Item("TDN_SLNO").ToString() = strSno Then
                                        If dtstickysch.Rows(i).Item("TSC_SCHTYPE") = "P" Then
                                            If Date.Now >= dtstickysch.Rows(i).Item("TSD_STARTTIME") And Date.Now <= dtstickysch.Rows(i).Item("TSD_ENDTIME") Then
                                                sbMessages.AppendLine("<img src='img/ILoad.gif' style='width:30px;height:29px;' class='scrollbulletin'/>")
                                                sbMessages.AppendLine(System.Web.HttpUtility.HtmlEncode(dtstickysch.Rows(i).Item("TSC_TEXTMESSAGE")))
                                            End If
                                        Else
                                            StartTime = CDate(dtstickysch.Rows(i).Item("TSD_STARTTIME")).ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture)
                                            EndTime = CDate(dtstickysch.Rows(i).Item("TSD_ENDTIME")).ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture)
                                            CurrentTime = System.DateTime.Now.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture)
                                            If (StartTime <= EndTime And CurrentTime >= StartTime And CurrentTime <= EndTime) Or (StartTime > EndTime And (CurrentTime >= StartTime Or CurrentTime <= EndTime)) Then
                                                sbMessages.AppendLine("<img src='img/ILoad.gif' style='width:30px;height:29px;' class='scrollbulletin'/>")
                                                sbMessages.AppendLine(System.Web.HttpUtility.HtmlEncode(dtstickysch.Rows(i).Item("TSC_TEXTMESSAGE")))
                                            End If
                                        End If
                                    End If
                                    ' Set for every "SD" row, including rows whose location did
                                    ' not match.
                                    hdnNewMsg.Value = If(IsDBNull(dtstickysch.Rows(i).Item("TSC_TEXTMESSAGE")), "", dtstickysch.Rows(i).Item("TSC_TEXTMESSAGE"))

                                Else
                                    If dtstickysch.Rows(i).Item("TSC_DISPLAYIN") = "SC" Then
                                        If dtstickysch.Rows(i).Item("MH_CODE").ToString() = strloc Then
                                            If dtstickysch.Rows(i).Item("TSC_SCHTYPE") = "P" Then
                                                If Date.Now >= dtstickysch.Rows(i).Item("TSD_STARTTIME") And Date.Now <= dtstickysch.Rows(i).Item("TSD_ENDTIME") Then
                                                    sbMessages.AppendLine("<img src='img/ILoad.gif' style='width:30px;height:29px;' class='scrollbulletin'/>")
                                                    sbMessages.AppendLine(System.Web.HttpUtility.HtmlEncode(dtstickysch.Rows(i).Item("TSC_TEXTMESSAGE")))
                                                End If
                                            Else
                                                StartTime = CDate(dtstickysch.Rows(i).Item("TSD_STARTTIME")).ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture)
                                                EndTime = CDate(dtstickysch.Rows(i).Item("TSD_ENDTIME")).ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture)
                                                CurrentTime = System.DateTime.Now.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture)
                                                If (StartTime <= EndTime And CurrentTime >= StartTime And CurrentTime <= EndTime) Or (StartTime > EndTime And (CurrentTime >= StartTime Or CurrentTime <= EndTime)) Then
                                                    sbMessages.AppendLine("<img src='img/ILoad.gif' style='width:30px;height:29px;' class='scrollbulletin'/>")
                                                    sbMessages.AppendLine(System.Web.HttpUtility.HtmlEncode(dtstickysch.Rows(i).Item("TSC_TEXTMESSAGE")))
                                                End If
                                            End If
                                        End If
                                        ' For "SC" rows only the display-type check guards this
                                        ' assignment, not the location match.
                                        hdnNewMsg.Value = If(IsDBNull(dtstickysch.Rows(i).Item("TSC_TEXTMESSAGE")), "", dtstickysch.Rows(i).Item("TSC_TEXTMESSAGE"))
                                    End If
                                End If
                            End If


                        Next
                    End If
                End If
                If sbMessages.ToString() <> "" Then

                    Dim len_width As Integer = 0
                    len_width = Len(sbMessages.ToString())
                    ' Short content is repeated so the band stays filled. Each pass appends the
                    ' whole current text plus a line break and sets j to the new length; the loop
                    ' ends once j passes 1000. For example, 300 characters become 602, then 1206,
                    ' and then it stops. The entry test measures the proper-cased copy.
                    If Len(StrConv(sbMessages.ToString(), VbStrConv.ProperCase)) < 1000 Then
                        For j As Integer = len_width To 1000
                            sbMessages.AppendLine(sbMessages.ToString())
                            j = Len(sbMessages.ToString())
                        Next

                    End If
                    divData.InnerHtml = Nothing
                    divData.InnerHtml = ""
                    divData.InnerHtml = sbMessages.ToString
                    divScroller.Visible = True
                    ' Appends " hid" to whatever class list the control already carries, on every
                    ' run that has content.
                    divScroller.Attributes("class") &= " hid"
                    ' The update panel is refreshed and both newsTicker scripts rerun only when
                    ' the tracked text differs from the previous run. Syncing hdnOldMsg afterwards
                    ' means the next refresh with the same text leaves the running tickers alone.
                    If hdnOldMsg.Value <> hdnNewMsg.Value Then
                        Me.uplDetail.Update()
                        divScroller.Visible = True
                        divData.InnerHtml = sbMessages.ToString
                        _genFun.RunScript(Me, "newsTicker();newsTicker1();", False)
                        hdnOldMsg.Value = hdnNewMsg.Value
                    End If
                    ' setpageheight is queued on every run that has content, whether or not the
                    ' tickers were restarted.
                    _genFun.RunScript(Me, "setpageheight();", True)
                Else
                    divData.InnerHtml = Nothing
                    divScroller.Visible = False
                    divScroller.Attributes.Remove("hid")
                End If

            End If

        Catch ex As Exception
            ' The message is JavaScript-encoded so quotes in it cannot break the ShowError call.
            ' The log entry carries the method name and the raw request URL.
            _genFun.RunScript(Me, "ShowError('Error','" & System.Web.HttpUtility.JavaScriptStringEncode(ex.Message) & "');", False)
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.Name() & " , Exception: " & ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Builds the second band, divData1, listing the doctors LoadDrLeave returns for today. It also
    ''' moves the first band between top and bottom positions, depending on whether any such rows
    ''' exist. There is no Try here, so a date conversion failure, a non-integer duration or a data
    ''' error propagates. The refresh handler in this class makes this call inside its own Try.
    ''' </summary>
    Private Sub filldoctorLeave()
        Dim dtdoctleave As New DataTable()
        Dim leaveDate As Date = Nothing
        Dim sbdoctorleave As New StringBuilder
        ' Today is formatted as "dd/MM/yyyy" with the invariant culture and parsed back through
        ' ConvertToDate with the same pattern. This yields a leaveDate with no time part.
        Dim strToday As String = System.DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
        If hdnscrollnews.Value = "N" Then
            divData.InnerHtml = ""
            divData1.InnerHtml = ""
            divScroller.Visible = False
            divScroller1.Visible = False
            divScroller1.Attributes.Remove("hid")
            divScroller.Attributes.Remove("hid")
        Else
            If _genFun.ConvertToDate(strToday, leaveDate, "dd/MM/yyyy") = False Then
                Throw New Exception("Invalid From Date")
            End If
            dtdoctleave = _TVDisplayBll.LoadDrLeave(leaveDate)
            If dtdoctleave.Rows.Count > 0 Then
                divScroller1.Visible = True
                ' When leave rows exist, the main band switches to the top class so the leave band
                ' can take the bottom. The no-rows branch below switches it back.
                _genFun.RunScript(Me, "$('#divScroller').removeClass('divScrollerbottom').addClass('divScrollertop');", True)
                Dim doctorleave As String = ""
                Dim tempdepdesc As String = ""
                For i As Integer = 0 To dtdoctleave.Rows.Count - 1
                    ' A non-empty department description is proper-cased. A DBNull value gives ""
                    ' through ToString, so StrConv is never applied to it.
                    If dtdoctleave.Rows(i).Item("dpc_desc").ToString() <> "" Then
                        tempdepdesc = StrConv(dtdoctleave.Rows(i).Item("dpc_desc"), VbStrConv.ProperCase)
                    Else
                        tempdepdesc = ""
                    End If
                    doctorleave += "<img src='img/ILoad.gif' style='width:30px;height:29px;' class='scrollbulletin'/>"
                    ' Each entry is built as: bullet image, alias (blank when DBNull),
                    ' proper-cased doctor name, department in parentheses, then "is on leave
                    ' today". All database text is HTML-encoded. Entries are concatenated into one
                    ' string, so the whole list is a single line.
                    doctorleave = doctorleave & System.Web.HttpUtility.HtmlEncode(Convert.ToString(If(IsDBNull(dtdoctleave.Rows(i).Item("SAC_ALIAS")), "", dtdoctleave.Rows(i).Item("SAC_ALIAS"))))
                    doctorleave = doctorleave & System.Web.HttpUtility.HtmlEncode(StrConv(dtdoctleave.Rows(i).Item("DOC_NAME"), VbStrConv.ProperCase)) & "(" & System.Web.HttpUtility.HtmlEncode(If(IsDBNull(dtdoctleave.Rows(i).Item("dpc_desc")), "", tempdepdesc)) & ")"
                    doctorleave = doctorleave + "     is on leave today    "
                    doctorleave = doctorleave + "  "


                Next
                sbdoctorleave.AppendLine(doctorleave.ToString())

                If sbdoctorleave.ToString() <> "" Then
                    Dim len_width As Integer = 0
                    len_width = Len(sbdoctorleave.ToString())
                    ' Same self-doubling as in fillMessages: the text is appended to itself until
                    ' its length passes 1000.
                    If Len(StrConv(sbdoctorleave.ToString(), VbStrConv.ProperCase)) < 1000 Then
                        For j As Integer = len_width To 1000
                            sbdoctorleave.AppendLine(sbdoctorleave.ToString())
                            j = Len(sbdoctorleave.ToString())
                        Next

                    End If
                    divData1.InnerHtml = sbdoctorleave.ToString()
                    divScroller1.Visible = True
                    divScroller1.Attributes("class") &= "   hid"
                    ' The leave ticker's time setting comes from hdndrleaveduration. A value that
                    ' is not an integer makes Convert.ToInt32 throw, and the exception leaves this
                    ' method.
                    _genFun.RunScript(Me, "$('#divScroller1').newsTicker({ base: {time: " & Convert.ToInt32(hdndrleaveduration.Value) & " } });", False)
                    _genFun.RunScript(Me, "setpageheight();", True)
                    ' Pins the leave band to the bottom edge, under the main band that was moved
                    ' to the top earlier.
                    divScroller1.Style.Add("bottom", "0")
                Else
                    divData1.InnerHtml = Nothing
                    divScroller1.Visible = False
                    divScroller1.Attributes.Remove("hid")
                    divScroller.Style.Add("bottom", "0")
                End If
            Else
                divScroller1.Visible = False
                divScroller1.Attributes.Remove("hid")
                divScroller.Style.Add("bottom", "0")
                _genFun.RunScript(Me, "$('#divScroller').removeClass('divScrollertop').addClass('divScrollerbottom');", True)
            End If
        End If
    End Sub
#End Region

End Class
