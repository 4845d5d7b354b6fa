' Renders the token board for a full-screen TV page. It reads the display unit and its type from
' Session, loads the current token rows for the hospital and doctor, and builds one HTML string
' that replaces divItemSelection's content. A single row whose PCC_TYPE is "LR" gets a large
' one-patient layout. Otherwise the first row's TDC_OPNEXTTOKENVIEW flag picks one of two layouts
' for every row: a block with a doctor heading and a Next Patients list, or a compact row showing
' token, patient number, doctor name, gender/age and room. Hidden fields (prvPtid, PCN_SLNO,
' txtslnos, VText) and the needSound field carry state between refreshes and to client script,
' which plays the call sound and voice and blinks the called token; the display unit's scroll-news
' flag then shows or hides the scroller panels.
Imports System.Data
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System
Imports System.Configuration
Imports System.Globalization

Partial Class DisplaySystem_TVFullScreen
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Its result is the markup placed in divItemSelection plus the client scripts it queues.
    ''' sToken and sDoCode do not filter the rows, which come from Request("DoCode"); they only
    ''' drive the sound, voice and blink scripts at the end. An empty sToken skips those scripts, so
    ''' a plain refresh redraws the board without announcing anything.
    ''' </summary>
    Private Sub fillGridNextPatientwithDoctor(Optional ByVal sToken As String = "", Optional ByVal sDoCode As String = "")

        ' Collects the whole board as one HTML string. It is assigned to divItemSelection only
        ' after every row is built, so a failure part way through never writes a half-built board
        ' in this call.
        Dim sdispdate As String = ""
        ' Row index into dtTokendet. It is read while still 0 before the loop starts, so those
        ' early reads always see the first row.
        Dim iTotalSlCounter As Integer

        ' Filled by GetHospitalSettings only in the non-OPR branch. Its WebImagePath is the base
        ' of every patient photo URL built below.
        Dim hosSetting As New HospitalSettingsDto
        Dim bllSetting As New SettingsBLL

        Try
            ' needSound is reset on each call, so it only becomes True when this call sees a
            ' patient number or slot serial different from the one stored in the hidden fields.
            iTotalSlCounter = 0
            needSound = False

            Dim bllDispSystem As New TVDisplaySystemBLL
            Dim dtTokendet As New DataTable
            Dim dtNextTKdet As New DataTable
            Dim dtBkSlno As New DataTable
            Dim slno As String = ""
            Dim strPT_Slno As String = ""
            Dim dtFromday As New Date
            ' Today's date is formatted with the invariant culture and parsed back with the same
            ' pattern, giving a Date that is passed to LoadBkslno. If the parse fails, the
            ' exception goes to the Catch and appears as "Invalid From Date" in ShowError.
            Dim strDt As String = Date.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
            If Not _genFun.ConvertToDate(strDt, dtFromday, "dd/MM/yyyy") Then
                Throw New Exception("Invalid From Date")
            End If
            ' Setting ShowVisitType to 1 makes every shown token carry an "A" or "W" prefix,
            ' chosen from a LoadBkslno lookup. Any other value shows the bare token.
            Dim iShowVisitTypeDetails As Integer = 0
            iShowVisitTypeDetails = ConfigurationManager.AppSettings("ShowVisitType")
            If IsNothing(iShowVisitTypeDetails) Then
                iShowVisitTypeDetails = 0
            End If

            ' Cleared before the type check so a stale serial list is never left behind, including
            ' on the OPR path.
            txtslnos.Value = ""
            ' Session("Slno") and Session("type") are read only after fillsession() has run, so
            ' that call must stay ahead of them.
            fillsession()
            slno = Session("Slno")
            Dim stype As String
            stype = Session("type")
            ' The OPR type hands the whole board to fillgridOPRecp and skips everything else here,
            ' including the scroll-news settings below.
            If Session("type") = "OPR" Then
                fillgridOPRecp()
            Else
                hosSetting = bllSetting.GetHospitalSettings()
                txtslnos.Value = ""
                ' Rows are chosen by the hospital code and display serial in Session and by the
                ' DoCode query value; the sDoCode parameter plays no part in which rows load.
                dtTokendet = bllDispSystem.LoadTokensinTV(Session("HoCode"), slno, "", Request("DoCode"))
                If dtTokendet.Rows.Count > 0 Then
                    ' With rows present, the info panel is hidden and the page height is
                    ' recalculated before the board is drawn.
                    _genFun.RunScript(Me, "$('#infodiv').hide();", True)
                    _genFun.RunScript(Me, "setpageheight();", True)
                    Dim Nooftokens As Integer = 0
                    ' iTotalSlCounter is still 0 here, so the row cap always comes from the first
                    ' row. With TDN_NOTOKENS 3 and five rows, rows 0 to 2 are drawn and the loop
                    ' exits. A null or 0 leaves Nooftokens at 0, which the exit test below never
                    ' matches, so every row is drawn.
                    If Not IsDBNull(dtTokendet.Rows(iTotalSlCounter)("TDN_NOTOKENS")) Then
                        Nooftokens = dtTokendet.Rows(iTotalSlCounter)("TDN_NOTOKENS")
                    End If
                    ' The LR layout is used only when the first row's PCC_TYPE is "LR" and exactly
                    ' one row came back. Two LR rows fall through to the per-row loop below.
                    If dtTokendet.Rows(0)("PCC_TYPE") = "LR" And dtTokendet.Rows.Count = 1 Then
                        sdispdate = sdispdate & "<div class='MainDivforLR' style='overflow:hidden;'>"
                        sdispdate = sdispdate & "<div class='MainDiv' style='overflow:hidden;'>"
                        sdispdate = sdispdate & "<div  class='DispDivTitleForLR'>"
                        sdispdate = sdispdate & "Next Lab Result Delivery"
                        sdispdate = sdispdate & "</div>"
                        sdispdate = sdispdate & "</div>" 'Header

                        ' Captions and values sit in separate divs, so each flag and DBNull test
                        ' is made twice, once for the caption and once for the value. Changing one
                        ' test without the other leaves a caption with no value, or a value with
                        ' no caption.
                        sdispdate = sdispdate & "<div id='' style='padding-top: 1%;' class='PatientNameDivForLR'>"
                        If dtTokendet.Rows(0)("TDC_TOKENVIEW") = "Y" Then
                            If Not IsDBNull(dtTokendet.Rows(0)("VSN_TOKEN")) Then
                                sdispdate = sdispdate & "<span  class='DispLabelForLR' >"
                                sdispdate = sdispdate & "Token"
                                sdispdate = sdispdate & "</span>"
                            End If
                        End If
                        sdispdate = sdispdate & "</div>"
                        sdispdate = sdispdate & "<div id='TokenViewDiv'  class='PatientNameDivForLR'>"
                        If dtTokendet.Rows(0)("TDC_TOKENVIEW") = "Y" Then
                            If Not IsDBNull(dtTokendet.Rows(0)("VSN_TOKEN")) Then
                                sdispdate = sdispdate & "<div id='divTKview'  class='DispTokenIDForLR'>"
                                sdispdate = sdispdate & HttpUtility.HtmlEncode(dtTokendet.Rows(0)("VSN_TOKEN").ToString())
                                sdispdate = sdispdate & "</div>"
                                ' VText carries the spoken announcement. Here it reads "Token No.
                                ' " plus the token, e.g. "Token No. 14".
                                VText.Value = " "
                                VText.Value = "Token No. " & dtTokendet.Rows(0)("VSN_TOKEN").ToString()
                            End If
                        End If
                        sdispdate = sdispdate & "</div>" 'Token
                        'Photo
                        sdispdate = sdispdate & "<div style='float:right; padding: 2% 0%;'>"
                        ' With TDC_PPHOTO "Y" and an image name, the URL is WebImagePath +
                        ' "/PatientPhoto/" + the name, HTML-encoded as one string before it goes
                        ' into the src attribute. With no image name the placeholder
                        ' img/nophoto.png is used, and with the flag off no image is drawn.
                        If dtTokendet.Rows(0)("TDC_PPHOTO") = "Y" Then
                            If Not IsDBNull(dtTokendet.Rows(0)("PTC_PATIENTIMAGENAME")) Then
                                sdispdate = sdispdate & "<img src='" & HttpUtility.HtmlEncode(hosSetting.WebImagePath & "/PatientPhoto/" + dtTokendet.Rows(0)("PTC_PATIENTIMAGENAME").ToString()) + "' style='height: 100px;margin-top: -35px;' id='imgPatient'/>"
                            Else
                                sdispdate = sdispdate & "<img src='img/nophoto.png' style='width:70%;height:1%;' id='imgPatient'/>"
                            End If
                        End If
                        sdispdate = sdispdate & "</div>"
                        sdispdate = sdispdate & "<div id='' style='padding-top: 2%;' class='PatientNameDivForLR'>"
                        ' prvPtid keeps the last shown patient number across refreshes. If it
                        ' holds 1001 and the row now has 1002, needSound turns True and prvPtid
                        ' becomes 1002; a later refresh that still shows 1002 leaves needSound
                        ' False.
                        If dtTokendet.Rows(0)("TDC_PID") = "Y" Then
                            If Not IsDBNull(dtTokendet.Rows(0)("PT_NO")) Then
                                If dtTokendet.Rows(0)("PT_NO") = prvPtid.Value Then
                                Else
                                    needSound = True
                                    prvPtid.Value = dtTokendet.Rows(0)("PT_NO")
                                End If 'Patient Sound
                                sdispdate = sdispdate & "<span  class='DispLabelForLR'>"
                                sdispdate = sdispdate & "Patient Number"
                                sdispdate = sdispdate & "</span>"
                            End If
                        End If
                        sdispdate = sdispdate & "</div>"
                        'Patient ID
                        sdispdate = sdispdate & "<div id='' class='PatientNameDivForLR'>"
                        If dtTokendet.Rows(0)("TDC_PID") = "Y" Then
                            If Not IsDBNull(dtTokendet.Rows(0)("PT_NO")) Then
                                sdispdate = sdispdate & "<div id='ptid' class='DispDivPTID'>"
                                sdispdate = sdispdate & HttpUtility.HtmlEncode(dtTokendet.Rows(0)("PT_NO").ToString())
                                sdispdate = sdispdate & "</div>"
                            End If
                        End If
                        sdispdate = sdispdate & "</div>"
                        ''''Patient ID


                        ''Doctor Name
                        sdispdate = sdispdate & "<div id='' style='padding-top: 2%;' class='PatientNameDivForLR'>"
                        sdispdate = sdispdate & "<div id='' class='DispLabelForLR'>"
                        If dtTokendet.Rows(0)("TDC_PNAME") = "Y" Then
                            If Not IsDBNull(dtTokendet.Rows(0)("DOC_NAME")) Then
                                sdispdate = sdispdate & "Doctor Name"
                            End If
                        End If
                        sdispdate = sdispdate & "</div>"
                        sdispdate = sdispdate & "</div>"

                        sdispdate = sdispdate & "<div id='' style='float:left;width:100%;' class='PatientNameDiv'>"
                        sdispdate = sdispdate & "<div id='ptname' class='DispDivPTName'>"
                        If dtTokendet.Rows(0)("TDC_PNAME") = "Y" Then
                            If Not IsDBNull(dtTokendet.Rows(0)("DOC_NAME")) Then
                                ' Doctor names are HTML-encoded, prefixed with "Dr. " and put in
                                ' proper case, so an all-capitals name shows with only the first
                                ' letter of each word capitalised.
                                sdispdate = sdispdate & "Dr. " & HttpUtility.HtmlEncode(StrConv(dtTokendet.Rows(0)("DOC_NAME").ToString(), vbProperCase))
                            End If
                        End If
                        sdispdate = sdispdate & "</div>"
                        sdispdate = sdispdate & "</div>"

                        sdispdate = sdispdate & "<div id='' style='padding-top: 2%;' class='PatientNameDivForLR'>"
                        ' The gender/age caption and its value both need TDC_PGENDERAGE "Y" and a
                        ' non-null PCC_PGENDERAGE.
                        If dtTokendet.Rows(0)("TDC_PGENDERAGE") = "Y" Then
                            If Not IsDBNull(dtTokendet.Rows(0)("PCC_PGENDERAGE")) Then
                                sdispdate = sdispdate & "<span id='ptAge' class='DispLabelForLR'>"
                                sdispdate = sdispdate & "Gender/Age"
                                sdispdate = sdispdate & "</span>"
                            End If
                        End If
                        sdispdate = sdispdate & "</div>"
                        sdispdate = sdispdate & "<div id='' class='PatientNameDivForLR'>"
                        If dtTokendet.Rows(0)("TDC_PGENDERAGE") = "Y" Then
                            If Not IsDBNull(dtTokendet.Rows(0)("PCC_PGENDERAGE")) Then
                                sdispdate = sdispdate & "<span id='ptAge' class='DispDivGdrForLR'>"

                                sdispdate = sdispdate & HttpUtility.HtmlEncode(StrConv(dtTokendet.Rows(0)("PCC_PGENDERAGE").ToString(), vbProperCase)) + "</span>"
                            End If
                        End If
                        sdispdate = sdispdate & "</div>"
                        'Patient age

                        sdispdate = sdispdate & "</div>" 'MainDiv -- whole div
                        ' A 5-pixel white strip follows the LR block, as one also follows each
                        ' compact row below.
                        sdispdate = sdispdate & "<div style='height:5px;background-color:white;'></div>"

                    Else 'END LR
                        ' Chosen once, from the first row. When TDC_OPNEXTTOKENVIEW is "Y", every
                        ' row uses the doctor-heading layout with Next Patients; otherwise every
                        ' row uses the compact layout. Later rows' values of this flag are never
                        ' consulted.
                        Dim nextenabled As String = "N"
                        If Not IsDBNull(dtTokendet.Rows(0)("TDC_OPNEXTTOKENVIEW")) Then
                            If dtTokendet.Rows(iTotalSlCounter)("TDC_OPNEXTTOKENVIEW") = "Y" Then
                                nextenabled = "Y"
                            End If
                        End If
                        ' Visits every row unless the Nooftokens cap at the end of the body stops
                        ' it early; all display flags inside are read from the current row.
                        For iTotalSlCounter = 0 To dtTokendet.Rows.Count - 1


                            ' dtNextTKdet is replaced by a new table for each row before the
                            ' CS_CODE check, so one row's next patients never carry over to the
                            ' following row.
                            If nextenabled = "Y" Then 'normal op display
                                'Call next Patients loading
                                dtNextTKdet = New DataTable
                                If Not IsDBNull(dtTokendet.Rows(iTotalSlCounter)("CS_CODE")) Then
                                    ' When CS_CODE is null nothing is loaded. dtNextTKdet then
                                    ' stays empty, and the Next Patients block below is left out.
                                    dtNextTKdet = bllDispSystem.LoadNextTokensinTV(Session("HoCode"), dtTokendet.Rows(iTotalSlCounter)("DO_CODE"), dtTokendet.Rows(iTotalSlCounter)("CS_CODE"), dtTokendet.Rows(iTotalSlCounter)("PT_NO").ToString())
                                End If

                                ' The PCN_SLNO hidden field holds the slot serial from the
                                ' previous row or refresh. Each row compares against it and then
                                ' overwrites it, so needSound ends with the result of the last row
                                ' that has a serial. With one row whose serial stays 12, sound
                                ' stays off on repeat; with rows 12 and 15, serial 15 is compared
                                ' against the 12 just stored, so needSound ends True on each
                                ' refresh.
                                If Not IsDBNull(dtTokendet.Rows(iTotalSlCounter)("PCN_SLNO")) Then
                                    If PCN_SLNO.Value = dtTokendet.Rows(iTotalSlCounter)("PCN_SLNO").ToString() Then 'Disable sound if single patient display in tv & have same pcn_slno .

                                        needSound = False
                                    Else
                                        needSound = True
                                        PCN_SLNO.Value = dtTokendet.Rows(iTotalSlCounter)("PCN_SLNO").ToString()

                                    End If
                                    ' Serials are joined with commas, e.g. 12 then 15 gives
                                    ' "12,15". The running list is written to txtslnos and
                                    ' Session("SlnoToken") after each row, so both end up holding
                                    ' the full list.
                                    If Trim(strPT_Slno) <> "" Then
                                        strPT_Slno = strPT_Slno + "," + dtTokendet.Rows(iTotalSlCounter)("PCN_SLNO").ToString()
                                    Else
                                        strPT_Slno = strPT_Slno + dtTokendet.Rows(iTotalSlCounter)("PCN_SLNO").ToString()
                                    End If
                                    txtslnos.Value = strPT_Slno.ToString()
                                    Session("SlnoToken") = strPT_Slno.ToString()
                                End If
                                'Call next Patients loading end
                                'Token NO WIth Doctor Name
                                sdispdate = sdispdate & "<div class='dr1main' style='overflow:hidden; margin-top: 4px;'>"
                                If dtTokendet.Rows(iTotalSlCounter)("TDC_DOCTORVIEW") = "Y" Then
                                    sdispdate = sdispdate & "<div id='' class='dicDocName' >"
                                    If Not IsDBNull(dtTokendet.Rows(iTotalSlCounter)("DOC_NAME")) Then
                                        sdispdate = sdispdate & "<div id='ptRoom' class='DispDivPTName'>"
                                        sdispdate = sdispdate & "Dr. " & HttpUtility.HtmlEncode(StrConv(dtTokendet.Rows(iTotalSlCounter)("DOC_NAME").ToString(), vbProperCase))
                                        sdispdate = sdispdate & "</div>"
                                    End If
                                    sdispdate = sdispdate & "</div>"
                                End If 'Doctor Name

                                'photo
                                If dtTokendet.Rows(iTotalSlCounter)("TDC_PPHOTO") = "Y" Then
                                    sdispdate = sdispdate & "<div style='padding:8px'>"
                                    If Not IsDBNull(dtTokendet.Rows(iTotalSlCounter)("PTC_PATIENTIMAGENAME")) Then
                                        sdispdate = sdispdate & "<img src='" + HttpUtility.HtmlEncode(hosSetting.WebImagePath + "/PatientPhoto/" + dtTokendet.Rows(iTotalSlCounter)("PTC_PATIENTIMAGENAME").ToString()) + "' style='width:50px;' id='imgPatient'/>"
                                    Else
                                        sdispdate = sdispdate & "<img src='img/nophoto.png' style='width:50px;' id='imgPatient'/>"
                                    End If
                                    sdispdate = sdispdate & "</div>"
                                End If

                                'Tokenview
                                If dtTokendet.Rows(iTotalSlCounter)("TDC_TOKENVIEW") = "Y" Then
                                    ' With visit-type display on, a LoadBkslno lookup runs for
                                    ' each row, using its PT_NO, do_code and today's date. The "A"
                                    ' prefix needs at least one result row, a first BK_SLNO above
                                    ' 0 and a non-null VSN_TOKEN; every other case, including an
                                    ' empty lookup, gets "W".
                                    If iShowVisitTypeDetails = 1 Then
                                        dtBkSlno = bllDispSystem.LoadBkslno(dtTokendet.Rows(iTotalSlCounter)("PT_NO").ToString(), dtTokendet.Rows(iTotalSlCounter)("do_code").ToString(), dtFromday)
                                        If dtBkSlno.Rows.Count > 0 AndAlso dtBkSlno.Rows(0)("BK_SLNO") > 0 And Not IsDBNull(dtTokendet.Rows(iTotalSlCounter)("VSN_TOKEN")) Then
                                            ' The class suffix is VSN_TOKEN followed by DO_CODE,
                                            ' so token 7 with doctor code D3 gives pulsetv7D3. The
                                            ' blink scripts at the end rebuild the same suffix
                                            ' from sToken and sDoCode, so both sides must keep
                                            ' this order.
                                            sdispdate = sdispdate & "<div id='divTKview' style='' class='pnumber pulsetv pulsetv" & HttpUtility.HtmlEncode(dtTokendet.Rows(iTotalSlCounter)("VSN_TOKEN").ToString & dtTokendet.Rows(iTotalSlCounter)("DO_CODE").ToString) & "'>"
                                            sdispdate = sdispdate & "A" & HttpUtility.HtmlEncode(dtTokendet.Rows(iTotalSlCounter)("VSN_TOKEN").ToString())

                                            sdispdate = sdispdate & "</div>"
                                            VText.Value = " "

                                            ' The announcement is "Token No. " plus the token plus
                                            ' COUNTERNAME, with no separator between them. VText
                                            ' is overwritten on every row and by each next patient
                                            ' below, so after the loop it holds whichever token
                                            ' was written last.
                                            VText.Value = "Token No. " & dtTokendet.Rows(iTotalSlCounter)("VSN_TOKEN").ToString() & dtTokendet.Rows(iTotalSlCounter)("COUNTERNAME").ToString() '''''text to speech   
                                        Else
                                            sdispdate = sdispdate & "<div id='divTKview' style='' class='pnumber pulsetv pulsetv" & HttpUtility.HtmlEncode(dtTokendet.Rows(iTotalSlCounter)("VSN_TOKEN").ToString & dtTokendet.Rows(iTotalSlCounter)("DO_CODE").ToString) & "'>"
                                            sdispdate = sdispdate & "W" & HttpUtility.HtmlEncode(dtTokendet.Rows(iTotalSlCounter)("VSN_TOKEN").ToString())

                                            sdispdate = sdispdate & "</div>"
                                            VText.Value = " "

                                            VText.Value = "Token No. " & dtTokendet.Rows(iTotalSlCounter)("VSN_TOKEN").ToString() & dtTokendet.Rows(iTotalSlCounter)("COUNTERNAME").ToString() '''''text to speech   
                                        End If
                                    Else
                                        If Not IsDBNull(dtTokendet.Rows(iTotalSlCounter)("VSN_TOKEN")) Then
                                            sdispdate = sdispdate & "<div id='divTKview' style='' class='pnumber pulsetv pulsetv" & HttpUtility.HtmlEncode(dtTokendet.Rows(iTotalSlCounter)("VSN_TOKEN").ToString & dtTokendet.Rows(iTotalSlCounter)("DO_CODE").ToString) & "'>"
                                            sdispdate = sdispdate & HttpUtility.HtmlEncode(dtTokendet.Rows(iTotalSlCounter)("VSN_TOKEN").ToString())
                                            sdispdate = sdispdate & "</div>"
                                            VText.Value = " "
                                            VText.Value = "Token No. " & dtTokendet.Rows(iTotalSlCounter)("VSN_TOKEN").ToString() & dtTokendet.Rows(iTotalSlCounter)("COUNTERNAME").ToString() '''''text to speech   
                                        End If
                                    End If
                                End If
                                'token end
                                'Patient ID
                                If dtTokendet.Rows(iTotalSlCounter)("TDC_PID") = "Y" Then
                                    If Not IsDBNull(dtTokendet.Rows(iTotalSlCounter)("PT_NO")) Then
                                        ' The pid class takes the same suffix as pulsetv, so the
                                        ' called patient's number blinks together with its token.
                                        sdispdate = sdispdate & "<div id='ptid' style='' class='pid pid" & HttpUtility.HtmlEncode(dtTokendet.Rows(iTotalSlCounter)("VSN_TOKEN").ToString & dtTokendet.Rows(iTotalSlCounter)("DO_CODE").ToString) & "'>"
                                        sdispdate = sdispdate & HttpUtility.HtmlEncode(dtTokendet.Rows(iTotalSlCounter)("PT_NO").ToString())
                                        sdispdate = sdispdate & "</div>"
                                    End If
                                End If
                                'Patient ID
                                'Patient name
                                sdispdate = sdispdate & "<div id='ptname' style='/*padding: 3px 245px !important;overflow:none !important;*/' class='pname pname" & HttpUtility.HtmlEncode(dtTokendet.Rows(iTotalSlCounter)("VSN_TOKEN").ToString & dtTokendet.Rows(iTotalSlCounter)("DO_CODE").ToString) & "'>"
                                If dtTokendet.Rows(iTotalSlCounter)("TDC_PNAME") = "Y" Then
                                    If Not IsDBNull(dtTokendet.Rows(iTotalSlCounter)("DOC_NAME")) Then
                                        ' Names longer than 28 characters are cut to 25 and given
                                        ' "...", so a 30-character name shows as 28 characters.
                                        ' Names of 28 or fewer show whole.
                                        If Len(dtTokendet.Rows(iTotalSlCounter)("DOC_NAME").ToString()) > 28 Then
                                            sdispdate = sdispdate & "Dr. " & HttpUtility.HtmlEncode(StrConv(Left(dtTokendet.Rows(iTotalSlCounter)("DOC_NAME").ToString(), 25) & "...", vbProperCase))
                                        Else
                                            sdispdate = sdispdate & "Dr. " & HttpUtility.HtmlEncode(StrConv(dtTokendet.Rows(iTotalSlCounter)("DOC_NAME").ToString(), vbProperCase))
                                        End If
                                    End If
                                End If
                                sdispdate = sdispdate & "</div>"

                                ' Only the first next patient gets np1. The counter is raised once
                                ' and never again, so every later next patient gets the
                                ' right-floated np2 box.
                                Dim iCounterNx As Integer = 0
                                'Next Ptient
                                If dtNextTKdet.Rows.Count > 0 Then
                                    sdispdate = sdispdate & "<div style='background-color:#F0F0F0;line-height:30px;' class='next'>Next Patients</div> <div style='background-color:#F0F0F0;float:left;width: 100%;'>"
                                    For Each dr As DataRow In dtNextTKdet.Rows


                                        If iCounterNx = 0 Then
                                            sdispdate = sdispdate & "<div class='np1'>"
                                            iCounterNx = iCounterNx + 1
                                        Else
                                            sdispdate = sdispdate & "<div style='float:right;' class='np2'>"
                                        End If
                                        If iShowVisitTypeDetails = 1 Then
                                            ' The lookup uses the next patient's PT_NO but the
                                            ' called row's do_code, and applies the same A/W rule
                                            ' as the called token.
                                            dtBkSlno = bllDispSystem.LoadBkslno(dr("PT_NO").ToString(), dtTokendet.Rows(iTotalSlCounter)("do_code").ToString(), dtFromday)
                                            ' The DBNull test here is on the next patient's
                                            ' VSN_TOKEN, the token shown. The PID and name flags
                                            ' below are taken from the called row, not from the
                                            ' next-patient row.
                                            If dtBkSlno.Rows.Count > 0 AndAlso dtBkSlno.Rows(0)("BK_SLNO") > 0 And Not IsDBNull(dr("VSN_TOKEN")) Then
                                                sdispdate = sdispdate & "<div id='divTKview' style='' class='npnumber'>"
                                                sdispdate = sdispdate & "A" & HttpUtility.HtmlEncode(dr("VSN_TOKEN").ToString())
                                                sdispdate = sdispdate & "</div>"
                                                VText.Value = " "
                                                ' Next-patient tokens also overwrite VText, here
                                                ' without a counter name appended.
                                                VText.Value = "Token No. " & dr("VSN_TOKEN").ToString()
                                            Else
                                                sdispdate = sdispdate & "<div id='divTKview' style='' class='npnumber'>"

                                                sdispdate = sdispdate & "W" & HttpUtility.HtmlEncode(dr("VSN_TOKEN").ToString())
                                                sdispdate = sdispdate & "</div>"
                                                VText.Value = " "
                                                VText.Value = "Token No. " & dr("VSN_TOKEN").ToString()

                                            End If
                                        Else
                                            If Not IsDBNull(dr("VSN_TOKEN")) Then
                                                sdispdate = sdispdate & "<div id='divTKview' style='' class='npnumber'>"
                                                sdispdate = sdispdate & HttpUtility.HtmlEncode(dr("VSN_TOKEN").ToString())
                                                sdispdate = sdispdate & "</div>"
                                                VText.Value = " "
                                                VText.Value = "Token No. " & dr("VSN_TOKEN").ToString()
                                            End If
                                        End If

                                        If dtTokendet.Rows(iTotalSlCounter)("TDC_PID") = "Y" Then
                                            If Not IsDBNull(dr("PT_NO")) Then
                                                sdispdate = sdispdate & "<div id='ptid' style='' class='npid'>"
                                                sdispdate = sdispdate & HttpUtility.HtmlEncode(dr("PT_NO").ToString())
                                                sdispdate = sdispdate & "</div>"
                                            End If
                                        End If
                                        'PatName
                                        If dtTokendet.Rows(iTotalSlCounter)("TDC_PNAME") = "Y" Then
                                            If Not IsDBNull(dr("DOC_NAME")) Then
                                                sdispdate = sdispdate & "<div id='ptname' style='' class='npname'>"
                                                If Len(dr("DOC_NAME").ToString()) > 28 Then
                                                    sdispdate = sdispdate & "Dr. " & HttpUtility.HtmlEncode(StrConv(Left(dr("DOC_NAME").ToString(), 25) & "...", vbProperCase))
                                                Else
                                                    sdispdate = sdispdate & "Dr. " & HttpUtility.HtmlEncode(StrConv(dr("DOC_NAME").ToString(), vbProperCase))
                                                End If
                                                sdispdate = sdispdate & "</div>"
                                            End If
                                        End If
                                        ' Closes one next patient's box. The shared container and
                                        ' the dr1main block are closed after the loop.
                                        sdispdate = sdispdate & "</div>"
                                    Next
                                    sdispdate = sdispdate & "</div>"
                                End If
                                sdispdate = sdispdate & "</div>" 'MainDiv -- whole div
                            Else
                                ' The compact layout tracks serials the same way as the block
                                ' layout, so sound, txtslnos and Session("SlnoToken") behave alike
                                ' in both.
                                If Not IsDBNull(dtTokendet.Rows(iTotalSlCounter)("PCN_SLNO")) Then
                                    If PCN_SLNO.Value = dtTokendet.Rows(iTotalSlCounter)("PCN_SLNO").ToString() Then 'Disable sound if single patient display in tv & have same pcn_slno .

                                        needSound = False
                                    Else
                                        needSound = True
                                        PCN_SLNO.Value = dtTokendet.Rows(iTotalSlCounter)("PCN_SLNO").ToString()

                                    End If
                                    If Trim(strPT_Slno) <> "" Then
                                        strPT_Slno = strPT_Slno + "," + dtTokendet.Rows(iTotalSlCounter)("PCN_SLNO").ToString()
                                    Else
                                        strPT_Slno = strPT_Slno + dtTokendet.Rows(iTotalSlCounter)("PCN_SLNO").ToString()
                                    End If
                                    txtslnos.Value = strPT_Slno.ToString()
                                    Session("SlnoToken") = strPT_Slno.ToString()
                                End If
                                ' Each compact row is a MainDiv holding an optional photo, the
                                ' token, the patient number with doctor name and gender/age, and
                                ' the call room.
                                sdispdate = sdispdate & "<div class='MainDiv' style='overflow:hidden;'>"

                                If dtTokendet.Rows(iTotalSlCounter)("TDC_PPHOTO") = "Y" Then
                                    sdispdate = sdispdate & "<div style='float:left;'>"
                                    If Not IsDBNull(dtTokendet.Rows(iTotalSlCounter)("PTC_PATIENTIMAGENAME")) Then
                                        sdispdate = sdispdate & "<img src='" + HttpUtility.HtmlEncode(hosSetting.WebImagePath + "/PatientPhoto/" + dtTokendet.Rows(iTotalSlCounter)("PTC_PATIENTIMAGENAME").ToString()) + "' style='width:50px;' id='imgPatient'/>"
                                    Else
                                        sdispdate = sdispdate & "<img src='img/nophoto.png' style='width:50px;' id='imgPatient'/>"
                                    End If
                                    sdispdate = sdispdate & "</div>"
                                End If
                                sdispdate = sdispdate & "<div id='TokenViewDiv' style='float:left;' class='TokenViewDiv'>"

                                If dtTokendet.Rows(iTotalSlCounter)("TDC_TOKENVIEW") = "Y" Then
                                    ' Uses the same A/W choice as the block layout. Here the token
                                    ' div has no pulsetv class, and no element gets a pid or pname
                                    ' class, so the blink selectors at the end match nothing in
                                    ' this layout.
                                    If iShowVisitTypeDetails = 1 Then
                                        dtBkSlno = bllDispSystem.LoadBkslno(dtTokendet.Rows(iTotalSlCounter)("PT_NO").ToString(), dtTokendet.Rows(iTotalSlCounter)("do_code").ToString(), dtFromday)
                                        If dtBkSlno.Rows.Count > 0 AndAlso dtBkSlno.Rows(0)("BK_SLNO") > 0 And Not IsDBNull(dtTokendet.Rows(iTotalSlCounter)("VSN_TOKEN")) Then
                                            sdispdate = sdispdate & "<div id='divTKview' class='DispTokenID'>"
                                            sdispdate = sdispdate & "A" & HttpUtility.HtmlEncode(dtTokendet.Rows(iTotalSlCounter)("VSN_TOKEN").ToString())
                                            sdispdate = sdispdate & "</div>"
                                            VText.Value = " "
                                            VText.Value = "Token No. " & dtTokendet.Rows(iTotalSlCounter)("VSN_TOKEN").ToString() & dtTokendet.Rows(iTotalSlCounter)("COUNTERNAME") '''''text to speech   
                                        Else
                                            sdispdate = sdispdate & "<div id='divTKview' class='DispTokenID'>"
                                            sdispdate = sdispdate & "W" & HttpUtility.HtmlEncode(dtTokendet.Rows(iTotalSlCounter)("VSN_TOKEN").ToString())
                                            sdispdate = sdispdate & "</div>"
                                            VText.Value = " "
                                            VText.Value = "Token No. " & dtTokendet.Rows(iTotalSlCounter)("VSN_TOKEN").ToString() & dtTokendet.Rows(iTotalSlCounter)("COUNTERNAME") '''''text to speech   
                                        End If
                                    Else
                                        If Not IsDBNull(dtTokendet.Rows(iTotalSlCounter)("VSN_TOKEN")) Then
                                            sdispdate = sdispdate & "<div id='divTKview' class='DispTokenID'>"
                                            sdispdate = sdispdate & HttpUtility.HtmlEncode(dtTokendet.Rows(iTotalSlCounter)("VSN_TOKEN").ToString())
                                            sdispdate = sdispdate & "</div>"
                                            VText.Value = " "
                                            VText.Value = "Token No. " & dtTokendet.Rows(iTotalSlCounter)("VSN_TOKEN").ToString() & dtTokendet.Rows(iTotalSlCounter)("COUNTERNAME") '''''text to speech   
                                        End If
                                    End If
                                End If
                                sdispdate = sdispdate & "</div>"
                                sdispdate = sdispdate & "<div id='' style='float:left;' class='PatientNameDiv'>"
                                If dtTokendet.Rows(iTotalSlCounter)("TDC_PID") = "Y" Then
                                    If Not IsDBNull(dtTokendet.Rows(iTotalSlCounter)("PT_NO")) Then
                                        sdispdate = sdispdate & "<div id='ptid' class='DispDivPTID'>"
                                        sdispdate = sdispdate & HttpUtility.HtmlEncode(dtTokendet.Rows(iTotalSlCounter)("PT_NO").ToString())
                                        sdispdate = sdispdate & "</div>"
                                    End If
                                End If
                                sdispdate = sdispdate & "<div id='ptname' class='DispDivPTName'>"
                                If dtTokendet.Rows(iTotalSlCounter)("TDC_PNAME") = "Y" Then
                                    If Not IsDBNull(dtTokendet.Rows(iTotalSlCounter)("DOC_NAME")) Then
                                        sdispdate = sdispdate & "Dr. " & HttpUtility.HtmlEncode(StrConv(dtTokendet.Rows(iTotalSlCounter)("DOC_NAME").ToString(), vbProperCase))
                                    End If
                                End If
                                If dtTokendet.Rows(iTotalSlCounter)("TDC_PGENDERAGE") = "Y" Then
                                    If Not IsDBNull(dtTokendet.Rows(iTotalSlCounter)("PCC_PGENDERAGE")) Then
                                        sdispdate = sdispdate & "<span id='ptAge' class='DispDivPTAge'>"

                                        sdispdate = sdispdate & HttpUtility.HtmlEncode(StrConv(dtTokendet.Rows(iTotalSlCounter)("PCC_PGENDERAGE").ToString(), vbProperCase)) + "</span>"
                                    End If
                                End If
                                sdispdate = sdispdate & "</div>" 'PTname

                                sdispdate = sdispdate & "</div>" ' patientnamediv
                                sdispdate = sdispdate & "<div id='' style='float:left;' class='RoomDiv'>"  'Roomdiv
                                ' The room name is shown in proper case, and only when
                                ' TDC_PCALLROOM is "Y" and TRC_DISPLAYNAME is not null.
                                If dtTokendet.Rows(iTotalSlCounter)("TDC_PCALLROOM") = "Y" Then
                                    If Not IsDBNull(dtTokendet.Rows(iTotalSlCounter)("TRC_DISPLAYNAME")) Then
                                        sdispdate = sdispdate & "<div id='ptRoom' class='DispDivRoom'>"
                                        sdispdate = sdispdate & HttpUtility.HtmlEncode(StrConv(dtTokendet.Rows(iTotalSlCounter)("TRC_DISPLAYNAME").ToString(), vbProperCase))
                                        sdispdate = sdispdate & "</div>"
                                    End If
                                End If
                                sdispdate = sdispdate & "</div>" 'Roomdiv

                                sdispdate = sdispdate & "</div>" 'MainDiv -- whole div
                                sdispdate = sdispdate & "<div style='height:5px;background-color:white;'></div>"
                            End If
                            ' Stops once the number of rows drawn equals Nooftokens, e.g. after
                            ' the third row when it is 3. A value of 0 never matches.
                            If iTotalSlCounter + 1 = Nooftokens Then
                                Exit For
                            End If
                        Next
                        'End Normal 
                    End If 'END NORMAL
                    ' hdnfontperc holds a plain number used as a pixel size, e.g. "24" gives the
                    ' board font-size 24px. An empty value keeps the stylesheet size.
                    If sdispdate <> "" Then
                        If hdnfontperc.Value <> "" Then
                            divItemSelection.Style.Add("font-size", hdnfontperc.Value + "px")
                        End If
                        _genFun.RunScript(Me, "setpageheight();", True)
                    End If
                    ' Replaces the board's content in one step with everything built above.
                    divItemSelection.InnerHtml = sdispdate.ToString()
                    ' A non-empty sToken plays the call sound, speaks the token and blinks every
                    ' element whose class ends with sToken followed by sDoCode. Both values are
                    ' encoded as JavaScript strings because they go inside quoted script text and
                    ' jQuery selectors.
                    If sToken <> "" Then
                        Dim sTokenJs As String = HttpUtility.JavaScriptStringEncode(sToken)
                        Dim sTokenDoJs As String = HttpUtility.JavaScriptStringEncode(sToken & sDoCode)
                        _genFun.RunScript(Me, "soundDisp();", False)
                        _genFun.RunScript(Me, "tokenvoice('" & sTokenJs & "');", False)

                        _genFun.RunScript(Me, "setpageheight();", True)
                        _genFun.RunScript(Me, "$('.pulsetv" & sTokenDoJs & ",.pname" & sTokenDoJs & ",.pid" & sTokenDoJs & "').addClass('TokenBlink');", False)
                        _genFun.RunScript(Me, "$('.pulsetv" & sTokenDoJs & ",.pname" & sTokenDoJs & ",.pid" & sTokenDoJs & "').effect('pulsate','10',3000);", False)
                    End If
                    ' "Called" is logged after each render that had rows.
                    _genFun.AddToLogFile("Called")
                    If dtTokendet.Rows(0)("TDC_PCALLROOM") = "Y" And dtTokendet.Rows(0)("TDC_PGENDERAGE") = "Y" And dtTokendet.Rows(0)("TDC_PNAME") = "Y" And dtTokendet.Rows(0)("TDC_PID") = "Y" And dtTokendet.Rows(0)("TDC_PPHOTO") = "Y" Then

                    ElseIf dtTokendet.Rows(0)("TDC_PID") = "N" Then

                    End If
                Else
                    ' With no rows, the info panel takes the board's place and the board's content
                    ' is reset to an empty div.
                    _genFun.RunScript(Me, "$('#infodiv').show();$('#divItemSelection').hide();", True)
                    _genFun.RunScript(Me, "setpageheight();", True)
                    divItemSelection.InnerHtml = "<div></div>"
                End If
                ' _dt is reused to load the display unit, and its first row's TDC_SCROLLNEWS
                ' decides whether the scroller shows. If no row comes back, Rows(0) throws and the
                ' Catch reports it.
                _dt.Clear()
                _dt = bllDispSystem.LoadDisplayUnit(Session("HoCode"), slno)

                If _dt.Rows(0)("TDC_SCROLLNEWS") = "Y" Then
                    divScroller.Visible = True
                    divScroller1.Visible = True

                Else
                    ' When the news flag is off, both scroller panels are hidden and their "hid"
                    ' attribute is removed.
                    divScroller.Visible = False
                    divScroller.Attributes.Remove("hid")
                    divScroller1.Attributes.Remove("hid")
                    divScroller1.Visible = False

                End If

            End If

        Catch ex As Exception
            ' Any failure above, including the date check and missing columns, is shown through
            ' ShowError with the message encoded for a JavaScript string, then logged with a "fill
            ' grid : " prefix.
            _genFun.RunScript(Me, "ShowError('Error','" & HttpUtility.JavaScriptStringEncode(ex.Message) & "');", False)
            _genFun.AddToLogFile("fill grid : " + ex.Message)
        End Try
    End Sub

End Class
