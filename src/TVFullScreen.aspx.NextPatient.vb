' Builds the HTML for a full-screen TV page that lists the patients currently called for one
' display unit and, optionally, the patients queued next for each called patient. After
' fillsession runs, the unit's serial and type are read from Session; type OPR is handed to
' fillgridOPRecp, and any other type loads called tokens through TVDisplaySystemBLL and
' concatenates markup whose sections are switched on or off by per-row TDC_ flags. Hidden fields
' (PCN_SLNO, prvPtid, txtslnos, VText) carry values between refreshes, so each render can tell a
' new call from one already shown and set needSound. Client scripts handle layout, the voice
' announcement and blinking. Finally the news scroller is shown or hidden from the display unit
' settings, and any exception is shown through ShowError and written to the log.
#Region "Imports"

Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System.Globalization

#End Region

Partial Public Class DisplaySystem_TVFullScreen
    Inherits System.Web.UI.Page

#Region "Private Functions & Methods"
#Region "Fill Grid"
    ''' <summary>
    ''' Fills divItemSelection with the called-patient markup. When sToken is non-empty, it also
    ''' plays the sound, speaks the token and blinks the elements whose class ends with sToken
    ''' followed by sDoCode. For example, token 12 with doctor D3 targets .pulsetv12D3, .pname12D3
    ''' and .pid12D3, which match the class suffixes built in the per-row loop. The doctor code
    ''' passed to LoadTokensinTV comes from Request("DoCode"), not from sDoCode.
    ''' </summary>
    Private Sub fillGridNextPatient(Optional sToken As String = "", Optional sDoCode As String = "")
        ' sTable collects all markup for the grid. If no row produces output it stays empty, and
        ' that decides later whether the font size and setpageheight are applied.
        Dim sTable As String = ""
        ' i starts at 0, so the reads of row i made before the loop address the first row.
        Dim i As Integer = 0
        Dim hosSetting As New Cylaza.Mediware.CAS.Core.HospitalSettingsDto
        Dim _SettingsBLL As New Cylaza.Mediware.CAS.Domain.SettingsBLL
        Try
            ' needSound is reset on every call and becomes True only when a shown serial or
            ' patient number differs from the one the hidden field kept from the previous render.
            needSound = False
            Dim _TVDisplaySystemBLL As New Cylaza.Mediware.CAS.Domain.TVDisplaySystemBLL

            Dim dtList As New DataTable
            Dim dtListNext As New DataTable
            Dim dtBkSlno As New DataTable
            Dim slno As String = ""
            Dim strType As String
            Dim sSlnos As String = ""
            Dim fromDateNow As DateTime
            Dim strDt As String

            Dim showvisit As Integer

            ' Today's date is written as dd/MM/yyyy, which drops the time of day, and parsed back
            ' with the same pattern into fromDateNow for the booking lookups. A failed parse
            ' throws, which lands in the Catch that shows and logs the message.
            strDt = DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
            If Not _genFun.ConvertToDate(strDt, fromDateNow, "dd/MM/yyyy") Then
                Throw New System.Exception("Invalid From Date")
            End If
            showvisit = 0
            ' Only the value 1 for the ShowVisitType app setting turns on the A/W token prefix
            ' through LoadBkslno; any other value shows the bare token.
            showvisit = Configuration.ConfigurationManager.AppSettings("ShowVisitType")
            If IsNothing(showvisit) Then
                showvisit = 0
            End If
            ' The serial list is cleared up front so a render that shows no serials leaves it
            ' empty.
            txtslnos.Value = ""

            ' Session Slno and type are read only after fillsession has run. Slno is the display
            ' unit key passed to both LoadTokensinTV and LoadDisplayUnit.
            Call fillsession()
            slno = Session("Slno")
            strType = Session("type")
            ' An OPR-type display hands all rendering to fillgridOPRecp. Exit Try then skips
            ' everything below, including the scroller setup at the end.
            If Session("type") = "OPR" Then
                fillgridOPRecp()
                Exit Try

            End If
            ' Hospital settings supply WebImagePath, the prefix of every patient photo URL built
            ' below.
            hosSetting = _SettingsBLL.GetHospitalSettings()
            txtslnos.Value = ""
            ' Each returned row is a called token that also carries the display unit's TDC_ flags,
            ' so the flags can be read from any row.
            dtList = _TVDisplaySystemBLL.LoadTokensinTV(Session("HoCode"), slno, "", Request("DoCode"))
            ' With rows, the info panel is hidden and the grid is rendered. With no rows, the Else
            ' branch shows the info panel and empties the grid.
            If dtList.Rows.Count > 0 Then
                _genFun.RunScript(Me, "$('#infodiv').hide();", True)

                _genFun.RunScript(Me, "setpageheight();", True)
                Dim noToken As Integer = 0

                ' TDN_NOTOKENS, read from the first row, caps how many called rows the loop
                ' renders. A null leaves 0, and since i + 1 starts at 1 the cap check never
                ' matches, so every row is rendered.
                If Not IsDBNull(dtList.Rows(i)("TDN_NOTOKENS")) Then
                    noToken = dtList.Rows(i)("TDN_NOTOKENS")
                End If

                ' Only a single row of type LR gets the dedicated Next Lab Result Delivery layout
                ' of stacked label and value blocks. Any other case, including an LR row returned
                ' alongside others, goes to the per-row loop.
                If dtList.Rows(0)("PCC_TYPE") = "LR" And dtList.Rows.Count = 1 Then
                    sTable = sTable & "<div class='MainDivforLR' style='overflow:hidden;'>"
                    sTable = sTable & "<div class='MainDiv' style='overflow:hidden;'>"
                    sTable = sTable & "<div  class='DispDivTitleForLR'>"
                    sTable = sTable & "Next Lab Result Delivery"
                    sTable = sTable & "</div>"
                    sTable = sTable & "</div>"
                    sTable = sTable & "<div id='' style='padding-top: 1%;' class='PatientNameDivForLR'>"
                    ' The label block and the value block are built separately, and each checks
                    ' the same flag and the same null test, so a label appears exactly when its
                    ' value does.
                    If dtList.Rows(0)("TDC_TOKENVIEW") = "Y" Then

                        If Not IsDBNull(dtList.Rows(0)("VSN_TOKEN")) Then
                            sTable = sTable & "<span  class='DispLabelForLR' >"
                            sTable = sTable & "Token"
                            sTable = sTable & "</span>"
                        End If
                    End If
                    sTable = sTable & "</div>"
                    sTable = sTable & "<div id='TokenViewDiv'  class='PatientNameDivForLR'>"
                    If dtList.Rows(0)("TDC_TOKENVIEW") = "Y" Then

                        If Not IsDBNull(dtList.Rows(0)("VSN_TOKEN")) Then
                            sTable = sTable & "<div id='divTKview'  class='DispTokenIDForLR'>"
                            sTable = sTable & Server.HtmlEncode(dtList.Rows(0)("VSN_TOKEN").ToString())
                            sTable = sTable & "</div>"
                            ' VText holds the text to announce. Later assignments overwrite
                            ' earlier ones, so after several rows it holds the token of the last
                            ' row that set it.
                            VText.Value = " "
                            VText.Value = "Token No. " & dtList.Rows(0)("VSN_TOKEN").ToString()

                        End If
                    End If
                    sTable = sTable & "</div>"

                    sTable = sTable & "<div style='float:right; padding: 2% 0%;'>"
                    ' The photo is the stored file name under WebImagePath/PatientPhoto. A null
                    ' name falls back to the nophoto placeholder, and a flag other than Y renders
                    ' no image at all.
                    If dtList.Rows(0)("TDC_PPHOTO") = "Y" Then
                        If Not IsDBNull(dtList.Rows(0)("PTC_PATIENTIMAGENAME")) Then
                            sTable = sTable & "<img src='" & Server.HtmlEncode(hosSetting.WebImagePath & "/PatientPhoto/" & dtList.Rows(0)("PTC_PATIENTIMAGENAME").ToString()) & "' style='height: 100px;margin-top: -35px;' id='imgPatient'/>"
                        Else
                            sTable = sTable & "<img src='img/nophoto.png' style='width:70%;height:1%;' id='imgPatient'/>"
                        End If
                    End If
                    sTable = sTable & "</div>"

                    sTable = sTable & "<div id='' style='padding-top: 2%;' class='PatientNameDivForLR'>"

                    If dtList.Rows(0)("TDC_PID") = "Y" Then

                        If Not IsDBNull(dtList.Rows(0)("PT_NO")) Then
                            ' prvPtid remembers the patient number last shown in this layout, and
                            ' sound is needed only when it changes. For example, if prvPtid is
                            ' P100, a row with P100 leaves needSound False, while P101 sets it
                            ' True and stores P101.
                            If dtList.Rows(0)("PT_NO") = prvPtid.Value Then

                            Else
                                needSound = True
                                prvPtid.Value = dtList.Rows(0)("PT_NO")
                            End If
                            sTable = sTable & "<span  class='DispLabelForLR'>"
                            sTable = sTable & "Patient Number"

                            sTable = sTable & "</span>"
                        End If


                    End If
                    sTable = sTable & "</div>"

                    sTable = sTable & "<div id='' class='PatientNameDivForLR'>"
                    If dtList.Rows(0)("TDC_PID") = "Y" Then

                        If Not IsDBNull(dtList.Rows(0)("PT_NO")) Then
                            sTable = sTable & "<div id='ptid' class='DispDivPTID'>"
                            sTable = sTable & Server.HtmlEncode(dtList.Rows(0)("PT_NO").ToString())
                            sTable = sTable & "</div>"
                        End If
                    End If
                    sTable = sTable & "</div>"



                    sTable = sTable & "<div id='' style='padding-top: 2%;' class='PatientNameDivForLR'>"
                    sTable = sTable & "<div id='' class='DispLabelForLR'>"
                    If dtList.Rows(0)("TDC_PNAME") = "Y" Then

                        If Not IsDBNull(dtList.Rows(0)("PCC_PATIENTNAME")) Then
                            sTable = sTable & "Patient Name"

                        End If
                    End If
                    sTable = sTable & "</div>"
                    sTable = sTable & "</div>"

                    sTable = sTable & "<div id='' style='float:left;width:100%;' class='PatientNameDiv'>"
                    sTable = sTable & "<div id='ptname' class='DispDivPTName'>"
                    If dtList.Rows(0)("TDC_PNAME") = "Y" Then

                        If Not IsDBNull(dtList.Rows(0)("PCC_PATIENTNAME")) Then
                            ' ProperCase capitalises the name word by word, so a name stored in
                            ' upper case is displayed with only initial capitals.
                            sTable = sTable & Server.HtmlEncode(StrConv(dtList.Rows(0)("PCC_PATIENTNAME").ToString(), VbStrConv.ProperCase))
                        End If
                    End If
                    sTable = sTable & "</div>"
                    sTable = sTable & "</div>"


                    sTable = sTable & "<div id='' style='padding-top: 2%;' class='PatientNameDivForLR'>"
                    If dtList.Rows(0)("TDC_PGENDERAGE") = "Y" Then
                        If Not IsDBNull(dtList.Rows(0)("PCC_PGENDERAGE")) Then
                            sTable = sTable & "<span id='ptAge' class='DispLabelForLR'>"
                            sTable = sTable & "Gender/Age"
                            sTable = sTable & "</span>"
                        End If
                    End If
                    sTable = sTable & "</div>"

                    sTable = sTable & "<div id='' class='PatientNameDivForLR'>"
                    If dtList.Rows(0)("TDC_PGENDERAGE") = "Y" Then
                        If Not IsDBNull(dtList.Rows(0)("PCC_PGENDERAGE")) Then
                            sTable = sTable & "<span id='ptAge' class='DispDivGdrForLR'>"
                            sTable = sTable & Server.HtmlEncode(StrConv(dtList.Rows(0)("PCC_PGENDERAGE").ToString(), VbStrConv.ProperCase))
                            sTable = sTable & "</span>"
                        End If
                    End If
                    sTable = sTable & "</div>"
                    ' This closes the MainDivforLR wrapper opened at the start of the LR layout.
                    sTable = sTable & "</div>"
                    sTable = sTable & "<div style='height:5px;background-color:white;'></div>"
                Else
                    ' The first row's TDC_OPNEXTTOKENVIEW decides, for the whole loop, whether
                    ' each called row gets a Next Patients panel. A null counts as N.
                    Dim is_next_op As String = "N"
                    If Not IsDBNull(dtList.Rows(0)("TDC_OPNEXTTOKENVIEW")) Then
                        If dtList.Rows(i)("TDC_OPNEXTTOKENVIEW") = "Y" Then
                            is_next_op = "Y"
                        End If

                    End If

                    ' Each called row is rendered in one of two layouts chosen by is_next_op, and
                    ' the loop stops early once the TDN_NOTOKENS cap is reached.
                    For i = 0 To dtList.Rows.Count - 1
                        If is_next_op = "Y" Then
                            ' dtListNext is reset for every row so that a row without CS_CODE
                            ' never reuses the previous row's next list. The empty table makes the
                            ' panel below skip.
                            dtListNext = New DataTable
                            If Not IsDBNull(dtList.Rows(i)("CS_CODE")) Then
                                ' The next-patient list is loaded per called row and only when
                                ' that row has a CS_CODE; without one the row has none.
                                dtListNext = _TVDisplaySystemBLL.LoadNextTokensinTV(Session("HoCode"), dtList.Rows(i)("DO_CODE"), dtList.Rows(i)("CS_CODE"), dtList.Rows(i)("PT_NO").ToString())

                            End If
                            If Not IsDBNull(dtList.Rows(i)("PCN_SLNO")) Then

                                ' PCN_SLNO keeps the serial seen on the previous render. needSound
                                ' is reassigned on every row that has a serial, so its final value
                                ' comes from the last such row.
                                If PCN_SLNO.Value = dtList.Rows(i)("PCN_SLNO").ToString() Then
                                    needSound = False
                                Else
                                    needSound = True
                                    PCN_SLNO.Value = dtList.Rows(i)("PCN_SLNO").ToString()

                                End If

                                ' The serials form a comma list; for example, rows with serials 7
                                ' and 9 give "7,9". The list is exposed through txtslnos and
                                ' Session("SlnoToken").
                                If Trim(sSlnos) <> "" Then
                                    sSlnos = sSlnos & "," & dtList.Rows(i)("PCN_SLNO").ToString
                                Else
                                    sSlnos = sSlnos & dtList.Rows(i)("PCN_SLNO").ToString
                                End If
                                txtslnos.Value = sSlnos.ToString()
                                Session("SlnoToken") = sSlnos.ToString()
                            End If

                            sTable = sTable & "<div class='dr1main' style='overflow:hidden; margin-top: 4px;'>"


                            ' The doctor block is emitted only when the flag is Y, and the name
                            ' inside it only when DOC_NAME is present, prefixed with "Dr.".
                            If dtList.Rows(i)("TDC_DOCTORVIEW") = "Y" Then
                                sTable = sTable & "<div id='' class='dicDocName' >"

                                If Not IsDBNull(dtList.Rows(i)("DOC_NAME")) Then
                                    sTable = sTable & "<div id='ptRoom' class='DispDivPTName'>"
                                    sTable = sTable & "Dr." & Server.HtmlEncode(StrConv(dtList.Rows(i)("DOC_NAME").ToString(), VbStrConv.ProperCase))
                                    sTable = sTable & "</div>"
                                End If
                                sTable = sTable & "</div>"
                            End If
                            If dtList.Rows(i)("TDC_PPHOTO") = "Y" Then
                                sTable = sTable & "<div style='padding:8px'>"
                                If Not IsDBNull(dtList.Rows(i)("PTC_PATIENTIMAGENAME")) Then
                                    sTable = sTable & "<img src='" & Server.HtmlEncode(hosSetting.WebImagePath & "/PatientPhoto/" & dtList.Rows(i)("PTC_PATIENTIMAGENAME").ToString()) & "' style='width:50px;' id='imgPatient'/>"
                                Else
                                    sTable = sTable & "<img src='img/nophoto.png' style='width:50px;' id='imgPatient'/>"
                                End If
                                sTable = sTable & "</div>"
                            End If
                            If dtList.Rows(i)("TDC_TOKENVIEW") = "Y" Then
                                ' With showvisit 1, LoadBkslno looks up the booking serial for
                                ' this patient and doctor on today's date. A positive BK_SLNO
                                ' prefixes the token with A, and no row or a zero serial prefixes
                                ' it with W. For example, token 12 with BK_SLNO 5 shows A12, and
                                ' without a booking it shows W12. A null VSN_TOKEN also falls to
                                ' the W branch and shows just W.
                                If showvisit = 1 Then
                                    dtBkSlno = _TVDisplaySystemBLL.LoadBkslno(dtList.Rows(i)("PT_NO").ToString(), dtList.Rows(i)("do_code").ToString(), fromDateNow)
                                    If (dtBkSlno.Rows.Count > 0 AndAlso dtBkSlno.Rows(0)("BK_SLNO") > 0) And Not IsDBNull(dtList.Rows(i)("VSN_TOKEN")) Then
                                        ' The class pulsetv plus token plus doctor code is the
                                        ' hook the blink script uses to address this row.
                                        sTable = sTable & "<div id='divTKview' style='' class='pnumber pulsetv pulsetv" & Server.HtmlEncode(dtList.Rows(i)("VSN_TOKEN").ToString() & dtList.Rows(i)("DO_CODE").ToString()) & "'>"
                                        sTable = sTable & "A" & Server.HtmlEncode(dtList.Rows(i)("VSN_TOKEN").ToString())
                                        sTable = sTable & "</div>"
                                        VText.Value = " "
                                        VText.Value = "Token No. " & dtList.Rows(i)("VSN_TOKEN").ToString() & dtList.Rows(i)("COUNTERNAME").ToString()
                                    Else
                                        sTable = sTable & "<div id='divTKview' style='' class='pnumber pulsetv pulsetv" & Server.HtmlEncode(dtList.Rows(i)("VSN_TOKEN").ToString() & dtList.Rows(i)("DO_CODE").ToString()) & "'>"
                                        sTable = sTable & "W" & Server.HtmlEncode(dtList.Rows(i)("VSN_TOKEN").ToString())
                                        sTable = sTable & "</div>"
                                        VText.Value = " "
                                        VText.Value = "Token No. " & dtList.Rows(i)("VSN_TOKEN").ToString() & dtList.Rows(i)("COUNTERNAME").ToString()
                                    End If
                                Else
                                    If Not IsDBNull(dtList.Rows(i)("VSN_TOKEN")) Then
                                        sTable = sTable & "<div id='divTKview' style='' class='pnumber pulsetv pulsetv" & Server.HtmlEncode(dtList.Rows(i)("VSN_TOKEN").ToString() & dtList.Rows(i)("DO_CODE").ToString()) & "'>"
                                        sTable = sTable & Server.HtmlEncode(dtList.Rows(i)("VSN_TOKEN").ToString())
                                        sTable = sTable & "</div>"
                                        VText.Value = " "
                                        ' COUNTERNAME is appended directly after the token number,
                                        ' with no separator.
                                        VText.Value = "Token No. " & dtList.Rows(i)("VSN_TOKEN").ToString() & dtList.Rows(i)("COUNTERNAME").ToString()
                                    End If
                                End If
                            End If


                            If dtList.Rows(i)("TDC_PID") = "Y" Then

                                If Not IsDBNull(dtList.Rows(i)("PT_NO")) Then
                                    ' The pid class carries the same token-plus-doctor suffix so
                                    ' the blink selector also reaches the patient number.
                                    sTable = sTable & "<div id='ptid' style='' class='pid" & " pid" & Server.HtmlEncode(dtList.Rows(i)("VSN_TOKEN").ToString() & dtList.Rows(i)("DO_CODE").ToString()) & "'>"
                                    sTable = sTable & Server.HtmlEncode(dtList.Rows(i)("PT_NO").ToString())
                                    sTable = sTable & "</div>"
                                End If
                            End If


                            ' The name div is always emitted, even when the name flag is off, so
                            ' the pname selector for this row always finds an element.
                            sTable = sTable & "<div id='ptname' style='/*padding: 3px 245px !important;overflow:none !important;*/' class='" & "pname" & " pname" & Server.HtmlEncode(dtList.Rows(i)("VSN_TOKEN").ToString() & dtList.Rows(i)("DO_CODE").ToString()) & "'>"
                            If dtList.Rows(i)("TDC_PNAME") = "Y" Then

                                If Not IsDBNull(dtList.Rows(i)("PCC_PATIENTNAME")) Then
                                    ' Names longer than 28 characters are cut to 25 and given
                                    ' "...", so the result is at most 28 characters; a
                                    ' 30-character name becomes its first 25 characters plus
                                    ' "...".
                                    If Len(dtList.Rows(i)("PCC_PATIENTNAME").ToString()) > 28 Then
                                        sTable = sTable & Server.HtmlEncode(StrConv(Left(dtList.Rows(i)("PCC_PATIENTNAME").ToString(), 25) & "...", VbStrConv.ProperCase))
                                    Else
                                        sTable = sTable & Server.HtmlEncode(StrConv(dtList.Rows(i)("PCC_PATIENTNAME").ToString(), VbStrConv.ProperCase))
                                    End If
                                End If
                            End If
                            sTable = sTable & "</div>"
                            Dim iCounterNx As Integer = 0

                            ' The Next Patients panel appears only when dtListNext has rows for
                            ' this called patient.
                            If dtListNext.Rows.Count > 0 Then
                                sTable = sTable & "<div style='background-color:#F0F0F0;line-height:30px;' class='next'>Next Patients</div> <div style='background-color:#F0F0F0;float:left;width: 100%;'>"
                                Dim drRow As Data.DataRow
                                For Each drRow In dtListNext.Rows

                                    ' iCounterNx is raised only once, so the first next entry gets
                                    ' np1 and every later entry gets np2, floated right.
                                    If iCounterNx = 0 Then
                                        sTable = sTable & "<div class='np1'>"
                                        iCounterNx = iCounterNx + 1
                                    Else
                                        sTable = sTable & "<div style='float:right;' class='np2'>"
                                    End If


                                    ' This is the same A/W rule as for the called row, using the
                                    ' next patient's PT_NO with the called row's doctor code.
                                    If showvisit = 1 Then
                                        dtBkSlno = _TVDisplaySystemBLL.LoadBkslno(drRow("PT_NO").ToString(), dtList.Rows(i)("do_code").ToString(), fromDateNow)
                                        If (dtBkSlno.Rows.Count > 0 AndAlso dtBkSlno.Rows(0)("BK_SLNO") > 0) And Not IsDBNull(drRow("VSN_TOKEN")) Then
                                            sTable = sTable & "<div id='divTKview' style='' class='npnumber'>"
                                            sTable = sTable & "A" & Server.HtmlEncode(drRow("VSN_TOKEN").ToString())
                                            sTable = sTable & "</div>"
                                            VText.Value = " "
                                            VText.Value = "Token No. " & drRow("VSN_TOKEN").ToString()
                                        Else
                                            sTable = sTable & "<div id='divTKview' style='' class='npnumber'>"
                                            sTable = sTable & "W" & Server.HtmlEncode(drRow("VSN_TOKEN").ToString())
                                            sTable = sTable & "</div>"
                                            VText.Value = " "
                                            VText.Value = "Token No. " & drRow("VSN_TOKEN").ToString()
                                        End If
                                    Else
                                        If Not IsDBNull(drRow("VSN_TOKEN")) Then
                                            sTable = sTable & "<div id='divTKview' style='' class='npnumber'>"
                                            sTable = sTable & Server.HtmlEncode(drRow("VSN_TOKEN").ToString())
                                            sTable = sTable & "</div>"
                                            VText.Value = " "
                                            VText.Value = "Token No. " & drRow("VSN_TOKEN").ToString()
                                        End If
                                    End If


                                    ' Next entries follow the called row's display flags; from
                                    ' each next row only PT_NO, VSN_TOKEN and PCC_PATIENTNAME are
                                    ' read.
                                    If dtList.Rows(i)("TDC_PID") = "Y" Then

                                        If Not IsDBNull(drRow("PT_NO")) Then
                                            sTable = sTable & "<div id='ptid' style='' class='npid'>"
                                            sTable = sTable & Server.HtmlEncode(drRow("PT_NO").ToString())
                                            sTable = sTable & "</div>"
                                        End If
                                    End If
                                    If dtList.Rows(i)("TDC_PNAME") = "Y" Then

                                        If Not IsDBNull(drRow("PCC_PATIENTNAME")) Then
                                            sTable = sTable & "<div id='ptname' style='' class='npname'>"
                                            If Len(drRow("PCC_PATIENTNAME").ToString()) > 28 Then
                                                sTable = sTable & Server.HtmlEncode(StrConv(Left(drRow("PCC_PATIENTNAME").ToString(), 25) & "...", VbStrConv.ProperCase))
                                            Else
                                                sTable = sTable & Server.HtmlEncode(StrConv(drRow("PCC_PATIENTNAME").ToString(), VbStrConv.ProperCase))
                                            End If
                                            sTable = sTable & "</div>"
                                        End If
                                    End If
                                    sTable = sTable & "</div>"
                                Next
                                sTable = sTable & "</div>"
                            End If
                            sTable = sTable & "</div>"
                        Else
                            ' The compact layout without a next panel keeps the same serial
                            ' tracking and serial list as the branch above.
                            If Not IsDBNull(dtList.Rows(i)("PCN_SLNO")) Then

                                If PCN_SLNO.Value = dtList.Rows(i)("PCN_SLNO").ToString() Then
                                    needSound = False
                                Else
                                    needSound = True
                                    PCN_SLNO.Value = dtList.Rows(i)("PCN_SLNO").ToString()

                                End If

                                If Trim(sSlnos) <> "" Then
                                    sSlnos = sSlnos & "," & dtList.Rows(i)("PCN_SLNO").ToString
                                Else
                                    sSlnos = sSlnos & dtList.Rows(i)("PCN_SLNO").ToString
                                End If
                                txtslnos.Value = sSlnos.ToString()
                                Session("SlnoToken") = sSlnos.ToString()
                            End If

                            ' Each MainDiv row holds the photo, token, patient number, name with
                            ' gender and age, and room, each gated by its flag.
                            sTable = sTable & "<div class='MainDiv' style='overflow:hidden;'>"

                            If dtList.Rows(i)("TDC_PPHOTO") = "Y" Then
                                sTable = sTable & "<div style='float:left;'>"
                                If Not IsDBNull(dtList.Rows(i)("PTC_PATIENTIMAGENAME")) Then
                                    sTable = sTable & "<img src='" & Server.HtmlEncode(hosSetting.WebImagePath & "/PatientPhoto/" & dtList.Rows(i)("PTC_PATIENTIMAGENAME").ToString()) & "' style='width:50px;' id='imgPatient'/>"
                                Else
                                    sTable = sTable & "<img src='img/nophoto.png' style='width:50px;' id='imgPatient'/>"
                                End If
                                sTable = sTable & "</div>"
                            End If

                            sTable = sTable & "<div id='TokenViewDiv' style='float:left;' class='TokenViewDiv'>"

                            If dtList.Rows(i)("TDC_TOKENVIEW") = "Y" Then
                                ' This uses the same A/W prefix rule and the same VText update as
                                ' the next-patient layout, but with DispTokenID styling and no
                                ' blink class.
                                If showvisit = 1 Then
                                    dtBkSlno = _TVDisplaySystemBLL.LoadBkslno(dtList.Rows(i)("PT_NO").ToString(), dtList.Rows(i)("do_code").ToString(), fromDateNow)
                                    If (dtBkSlno.Rows.Count > 0 AndAlso dtBkSlno.Rows(0)("BK_SLNO") > 0) And Not IsDBNull(dtList.Rows(i)("VSN_TOKEN")) Then
                                        sTable = sTable & "<div id='divTKview' class='DispTokenID'>"
                                        sTable = sTable & "A" & Server.HtmlEncode(dtList.Rows(i)("VSN_TOKEN").ToString())
                                        sTable = sTable & "</div>"
                                        VText.Value = " "
                                        VText.Value = "Token No. " & dtList.Rows(i)("VSN_TOKEN").ToString() & dtList.Rows(i)("COUNTERNAME")
                                    Else
                                        sTable = sTable & "<div id='divTKview' class='DispTokenID'>"
                                        sTable = sTable & "W" & Server.HtmlEncode(dtList.Rows(i)("VSN_TOKEN").ToString())
                                        sTable = sTable & "</div>"
                                        VText.Value = " "
                                        VText.Value = "Token No. " & dtList.Rows(i)("VSN_TOKEN").ToString() & dtList.Rows(i)("COUNTERNAME")
                                    End If
                                Else
                                    If Not IsDBNull(dtList.Rows(i)("VSN_TOKEN")) Then
                                        sTable = sTable & "<div id='divTKview' class='DispTokenID'>"
                                        sTable = sTable & Server.HtmlEncode(dtList.Rows(i)("VSN_TOKEN").ToString())
                                        sTable = sTable & "</div>"
                                        VText.Value = " "
                                        VText.Value = "Token No. " & dtList.Rows(i)("VSN_TOKEN").ToString() & dtList.Rows(i)("COUNTERNAME")

                                    End If
                                End If
                            End If
                            sTable = sTable & "</div>"

                            sTable = sTable & "<div id='' style='float:left;' class='PatientNameDiv'>"


                            If dtList.Rows(i)("TDC_PID") = "Y" Then

                                If Not IsDBNull(dtList.Rows(i)("PT_NO")) Then
                                    sTable = sTable & "<div id='ptid' class='DispDivPTID'>"
                                    sTable = sTable & Server.HtmlEncode(dtList.Rows(i)("PT_NO").ToString())
                                    sTable = sTable & "</div>"
                                End If
                            End If

                            sTable = sTable & "<div id='ptname' class='DispDivPTName'>"
                            If dtList.Rows(i)("TDC_PNAME") = "Y" Then

                                If Not IsDBNull(dtList.Rows(i)("PCC_PATIENTNAME")) Then
                                    sTable = sTable & Server.HtmlEncode(StrConv(dtList.Rows(i)("PCC_PATIENTNAME").ToString(), VbStrConv.ProperCase))
                                End If
                            End If
                            ' Gender and age sit inside the name div as a span, so they appear on
                            ' the same line as the name.
                            If dtList.Rows(i)("TDC_PGENDERAGE") = "Y" Then
                                If Not IsDBNull(dtList.Rows(i)("PCC_PGENDERAGE")) Then
                                    sTable = sTable & "<span id='ptAge' class='DispDivPTAge'>"
                                    sTable = sTable & Server.HtmlEncode(StrConv(dtList.Rows(i)("PCC_PGENDERAGE").ToString(), VbStrConv.ProperCase))
                                    sTable = sTable & "</span>"
                                End If
                            End If
                            sTable = sTable & "</div>"
                            sTable = sTable & "</div>"


                            sTable = sTable & "<div id='' style='float:left;' class='RoomDiv'>"
                            ' The room's display name is shown only when TDC_PCALLROOM is Y and
                            ' TRC_DISPLAYNAME is present; the RoomDiv wrapper is emitted either
                            ' way.
                            If dtList.Rows(i)("TDC_PCALLROOM") = "Y" Then
                                If Not IsDBNull(dtList.Rows(i)("TRC_DISPLAYNAME")) Then
                                    sTable = sTable & "<div id='ptRoom' class='DispDivRoom'>"
                                    sTable = sTable & Server.HtmlEncode(StrConv(dtList.Rows(i)("TRC_DISPLAYNAME").ToString(), VbStrConv.ProperCase))
                                    sTable = sTable & "</div>"
                                End If
                            End If
                            sTable = sTable & "</div>"
                            sTable = sTable & "</div>"
                            ' A white 5px spacer separates consecutive called rows.
                            sTable = sTable & "<div style='height:5px;background-color:white;'></div>"
                        End If

                        ' This enforces the cap read earlier; for example, with noToken 2 and five
                        ' rows, rows 0 and 1 are rendered and the loop exits.
                        If i + 1 = noToken Then
                            Exit For
                        End If
                    Next
                End If
                ' The font size from the hdnfontperc hidden field is applied in px, and only when
                ' some markup was produced.
                If sTable <> "" Then
                    If hdnfontperc.Value <> "" Then
                        divItemSelection.Style.Add("font-size", hdnfontperc.Value & "px")
                    End If

                    _genFun.RunScript(Me, "setpageheight();", True)
                End If

                ' The grid's content is replaced as a whole on every call, not appended.
                divItemSelection.InnerHtml = sTable.ToString()
                ' The blink selectors concatenate sToken and sDoCode in the same order as the
                ' class suffixes, so they line up only when both refer to a rendered row.
                If sToken <> "" Then
                    _genFun.RunScript(Me, "soundDisp();", False)
                    _genFun.RunScript(Me, "tokenvoice('" & sToken & "');", False)

                    _genFun.RunScript(Me, "setpageheight();", True)
                    _genFun.RunScript(Me, "$('.pulsetv" & sToken & sDoCode & ",.pname" & sToken & sDoCode & ",.pid" & sToken & sDoCode & "').addClass('TokenBlink');", False)
                    _genFun.RunScript(Me, "$('.pulsetv" & sToken & sDoCode & ",.pname" & sToken & sDoCode & ",.pid" & sToken & sDoCode & "').effect('pulsate','10',3000);", False)

                End If
                ' "Called" is logged on every render that had called rows.
                _genFun.AddToLogFile("Called", Nothing, "", "")
                If dtList.Rows(0)("TDC_PCALLROOM") = "Y" And dtList.Rows(0)("TDC_PGENDERAGE") = "Y" And dtList.Rows(0)("TDC_PNAME") = "Y" And dtList.Rows(0)("TDC_PID") = "Y" And dtList.Rows(0)("TDC_PPHOTO") = "Y" Then

                ElseIf dtList.Rows(0)("TDC_PID") = "N" Then

                End If
            Else
                ' With no called tokens, the info panel is shown and the grid is hidden and
                ' emptied.
                _genFun.RunScript(Me, "$('#infodiv').show();$('#divItemSelection').hide();", True)
                _genFun.RunScript(Me, "setpageheight();", True)
                divItemSelection.InnerHtml = "<div></div>"
            End If
            ' _dt is reused: it is cleared and then refilled with the display unit's settings,
            ' whose first row's TDC_SCROLLNEWS decides whether both scroller divs show. When
            ' scrolling is off, both are hidden and their hid attribute is removed.
            _dt.Clear()
            _dt = _TVDisplaySystemBLL.LoadDisplayUnit(Session("HoCode"), slno)
            If _dt.Rows(0)("TDC_SCROLLNEWS") = "Y" Then
                divScroller.Visible = True
                divScroller1.Visible = True
            Else
                divScroller.Visible = False
                divScroller.Attributes.Remove("hid")
                divScroller1.Attributes.Remove("hid")
                divScroller1.Visible = False
            End If

        Catch ex As Exception
            ' JavaScriptStringEncode escapes the message so quotes in it cannot close the
            ' single-quoted argument of ShowError.
            _genFun.RunScript(Me, "ShowError('Error','" & System.Web.HttpUtility.JavaScriptStringEncode(ex.Message) & "');", False)
            _genFun.AddToLogFile("fill grid : " & ex.Message, Nothing, "", "")


        End Try

    End Sub
#End Region

#End Region

End Class
