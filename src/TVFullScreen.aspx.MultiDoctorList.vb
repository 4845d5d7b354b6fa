' Renders the queue display for a TV screen. It loads the current token rows through
' TVDisplaySystemBLL, builds one HTML string, writes it into divItemSelection and queues client
' scripts through _genFun.RunScript for sizing, sound, speech and blinking. Row 0 of the token
' table picks the layout from its TDC_* flags: a single lab-result card, a doctor table, a
' per-room card with upcoming patients, or a plain per-row card. Across refreshes the method keeps
' state in hidden fields (VText, PCN_SLNO, prvPtid, txtslnos, hdnPcnSlno), in Session and in the
' needSound field. HtmlText encodes every database value before it is placed in the markup.
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Partial Class DisplaySystem_TVFullScreen
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds the whole display for one refresh. sToken and sDoCode name the token and doctor code
    ''' of a call just made. When sToken is not empty, the method plays the sound and speech scripts
    ''' after rendering and makes blink every element whose class ends with that token followed by
    ''' that doctor code. When Session("type") is "OPR", all work is handed to fillgridOPRecp, and
    ''' the token grid and the scroller settings below are skipped.
    ''' </summary>
    Private Sub fillGridMultDr(Optional ByVal sToken As String = "", Optional ByVal sDoCode As String = "")
        Dim sMsg As String = ""
        Dim index As Integer = 0
        Dim hosDto As New HospitalSettingsDto
        Dim objSettingsBll As New SettingsBLL
        Try
            ' needSound starts each refresh as False. Each rendered row can then set it, so its
            ' value after the call comes from the last assignment made, usually the last row that
            ' had a serial or patient number.
            needSound = False
            Dim objTVDisplaySystemBLL As New TVDisplaySystemBLL
            Dim _dtToken As New DataTable
            Dim _dtNextToken As New DataTable
            Dim SlNo As String = ""
            Dim strType As String
            Dim sSlnos As String = ""
            ' Clearing txtslnos means it lists only serials rendered in this refresh. If no row
            ' has a PCN_SLNO, it stays empty.
            txtslnos.Value = ""
            ' Slno and type are read from Session only after fillsession runs, so both reads use
            ' whatever that call leaves in the session.
            Call fillsession()
            SlNo = Session("Slno")
            strType = Session("type")
            If Session("type") = "OPR" Then
                Call fillgridOPRecp()
            Else
                ' The hospital settings are loaded only on this path. Only their WebImagePath is
                ' used, as the base for the patient photo URLs below.
                hosDto = objSettingsBll.GetHospitalSettings()
                txtslnos.Value = ""
                ' Each returned row becomes one display entry. Row 0 also supplies the TDC_*
                ' configuration flags that choose the layout and the header columns.
                _dtToken = objTVDisplaySystemBLL.LoadTokensinTV(Session("HoCode"), SlNo, "", "")
                ' An empty table skips all rendering and goes to the branch that shows infodiv and
                ' blanks the grid.
                If _dtToken.Rows.Count > 0 Then
                    ' The info panel is hidden before the grid is filled, and setpageheight is
                    ' queued so the page can resize around the new content.
                    _genFun.RunScript(Me, "$('#infodiv').hide();", True)
                    _genFun.RunScript(Me, "setpageheight();", True)
                    Dim Nooftokens As Integer = 0
                    ' index is still 0 here, so the row limit comes from the first row. When
                    ' TDN_NOTOKENS is null, Nooftokens stays 0 and the check at the end of the loop
                    ' never matches, so every row is rendered.
                    If Not IsDBNull(_dtToken.Rows(index)("TDN_NOTOKENS")) Then
                        Nooftokens = _dtToken.Rows(index)("TDN_NOTOKENS")
                    End If
                    ' The lab-result card is used only when the first row's PCC_TYPE is "LR" and
                    ' the table has exactly one row. Two LR rows fall through to the general
                    ' layouts below.
                    If _dtToken.Rows(0)("PCC_TYPE") = "LR" And _dtToken.Rows.Count = 1 Then
                        sMsg = sMsg & "<div class='MainDivforLR' style='overflow:hidden;'>"
                        sMsg = sMsg & "<div class='MainDiv' style='overflow:hidden;'>"
                        sMsg = sMsg & "<div  class='DispDivTitleForLR'>"
                        sMsg = sMsg & "Next Lab Result Delivery"
                        sMsg = sMsg & "</div>"
                        sMsg = sMsg & "</div>"
                        sMsg = sMsg & "<div id='' style='padding-top: 1%;' class='PatientNameDivForLR'>"
                        ' The "Token" label and the token value further down test the same
                        ' condition, so the label appears only when there is a value to show.
                        If _dtToken.Rows(0)("TDC_TOKENVIEW") = "Y" AndAlso Not IsDBNull(_dtToken.Rows(0)("VSN_TOKEN")) Then
                            sMsg = sMsg & "<span  class='DispLabelForLR' >"
                            sMsg = sMsg & "Token"
                            sMsg = sMsg & "</span>"

                            ' VText holds the text for speech. It is reset to a single space
                            ' whenever a token is shown, then set to, for example, "Token Number
                            ' 7" only when TDC_TOKENSPEECH is "Y". When no token is shown, VText
                            ' keeps whatever value it had before.
                            VText.Value = " "
                            If _dtToken.Rows(0)("TDC_TOKENSPEECH") = "Y" Then
                                VText.Value = "Token Number " & _dtToken.Rows(0)("VSN_TOKEN")
                            Else
                            End If
                        End If
                        sMsg = sMsg & "</div>"
                        sMsg = sMsg & "<div id='TokenViewDiv'  class='PatientNameDivForLR'>"
                        If _dtToken.Rows(0)("TDC_TOKENVIEW") = "Y" AndAlso Not IsDBNull(_dtToken.Rows(0)("VSN_TOKEN")) Then
                            sMsg = sMsg & "<div id='divTKview'  class='DispTokenIDForLR'>"
                            ' HtmlText encodes the token before it goes into the markup. A null
                            ' token cannot reach here because of the IsDBNull test above.
                            sMsg = sMsg & HtmlText(_dtToken.Rows(0)("VSN_TOKEN"))
                            sMsg = sMsg & "</div>"
                            VText.Value = " "
                            If _dtToken.Rows(0)("TDC_TOKENSPEECH") = "Y" Then
                                VText.Value = "Token Number " & _dtToken.Rows(0)("VSN_TOKEN").ToString
                            Else
                            End If
                        End If
                        sMsg = sMsg & "</div>"
                        sMsg = sMsg & "<div style='float:right; padding: 2% 0%;'>"
                        ' The photo URL is WebImagePath followed by "/PatientPhoto/" and the
                        ' encoded image name, for example "<WebImagePath>/PatientPhoto/p1.jpg". A
                        ' null image name falls back to img/nophoto.png. No img tag is written
                        ' when TDC_PPHOTO is not "Y".
                        If _dtToken.Rows(0)("TDC_PPHOTO") = "Y" Then
                            If Not IsDBNull(_dtToken.Rows(0)("PTC_PATIENTIMAGENAME")) Then
                                sMsg = sMsg & "<img src='" & hosDto.WebImagePath & "/PatientPhoto/" & HtmlText(_dtToken.Rows(0)("PTC_PATIENTIMAGENAME")) & "' style='height: 100px;margin-top: -35px;' id='imgPatient'/>"
                            Else
                                sMsg = sMsg & "<img src='img/nophoto.png' style='width:70%;height:1%;' id='imgPatient'/>"
                            End If
                        End If
                        sMsg = sMsg & "</div>"

                        sMsg = sMsg & "<div id='' style='padding-top: 2%;' class='PatientNameDivForLR'>"
                        If _dtToken.Rows(0)("TDC_PID") = "Y" AndAlso Not IsDBNull(_dtToken.Rows(0)("PT_NO")) Then

                            ' prvPtid remembers the last patient number shown in this card, so a
                            ' new number replaces it. The needSound value set in this block is
                            ' overwritten by the hdnPtno check that follows.
                            If _dtToken.Rows(0)("PT_NO") = prvPtid.Value Then
                            Else
                                needSound = True
                                prvPtid.Value = _dtToken.Rows(0)("PT_NO")
                            End If
                            ' needSound is decided by whether the comma list hdnPtno already
                            ' holds this patient number as a whole entry, so "12" is not found
                            ' in "112,305".
                            If (("," & hdnPtno.Value & ",").IndexOf("," & _dtToken.Rows(0)("PT_NO") & ",") >= 0) Then
                                needSound = False
                            Else
                                needSound = True
                            End If
                            sMsg = sMsg & "<span  class='DispLabelForLR'>"
                            sMsg = sMsg & "Patient Number"
                            sMsg = sMsg & "</span>"
                        End If
                        sMsg = sMsg & "</div>"
                        sMsg = sMsg & "<div id='' class='PatientNameDivForLR'>"
                        If _dtToken.Rows(0)("TDC_PID") = "Y" AndAlso Not IsDBNull(_dtToken.Rows(0)("PT_NO")) Then
                            ' The class suffix is the token followed by DO_CODE. For example,
                            ' token 7 and doctor D2 give "pulsetv7D2", which is the class that the
                            ' blink selector built from sToken and sDoCode at the end of the
                            ' method targets.
                            sMsg = sMsg & "<div id='ptid' class='DispDivPTID pulsetv" & HtmlText(_dtToken.Rows(0)("VSN_TOKEN")) & HtmlText(_dtToken.Rows(0)("DO_CODE")) & "'>"
                            sMsg = sMsg & HtmlText(_dtToken.Rows(0)("PT_NO"))
                            sMsg = sMsg & "</div>"
                        End If
                        sMsg = sMsg & "</div>"
                        sMsg = sMsg & "<div id='' style='padding-top: 2%;' class='PatientNameDivForLR'>"
                        sMsg = sMsg & "<div id='' class='DispLabelForLR'>"
                        If _dtToken.Rows(0)("TDC_PNAME") = "Y" AndAlso Not IsDBNull(_dtToken.Rows(0)("PCC_PATIENTNAME")) Then
                            sMsg = sMsg & "Patient Name"
                        End If
                        sMsg = sMsg & "</div>"
                        sMsg = sMsg & "</div>"
                        sMsg = sMsg & "<div id='' style='float:left;width:100%;' class='PatientNameDiv'>"
                        sMsg = sMsg & "<div id='ptname' class='DispDivPTName'>"
                        If _dtToken.Rows(0)("TDC_PNAME") = "Y" AndAlso Not IsDBNull(_dtToken.Rows(0)("PCC_PATIENTNAME")) Then
                            ' ProperCase capitalises each word, so "ABC DEF" is displayed as "Abc
                            ' Def". Encoding is done after the case change.
                            sMsg = sMsg & HtmlText(StrConv(_dtToken.Rows(0)("PCC_PATIENTNAME").ToString(), VbStrConv.ProperCase))
                        End If
                        sMsg = sMsg & "</div>"
                        sMsg = sMsg & "</div>"
                        sMsg = sMsg & "<div id='' style='padding-top: 2%;' class='PatientNameDivForLR'>"
                        ' The Gender/Age label and the value below share the same condition, so
                        ' the label never appears without its value.
                        If _dtToken.Rows(0)("TDC_PGENDERAGE") = "Y" AndAlso Not IsDBNull(_dtToken.Rows(0)("PCC_PGENDERAGE")) Then
                            sMsg = sMsg & "<span id='ptAge' class='DispLabelForLR'>"
                            sMsg = sMsg & "Gender/Age"
                            sMsg = sMsg & "</span>"
                        End If
                        sMsg = sMsg & "</div>"
                        sMsg = sMsg & "<div id='' class='PatientNameDivForLR'>"
                        If _dtToken.Rows(0)("TDC_PGENDERAGE") = "Y" AndAlso Not IsDBNull(_dtToken.Rows(0)("PCC_PGENDERAGE")) Then
                            sMsg = sMsg & "<span id='ptAge' class='DispDivGdrForLR'>"
                            sMsg = sMsg & HtmlText(StrConv(_dtToken.Rows(0)("PCC_PGENDERAGE").ToString(), VbStrConv.ProperCase))
                            sMsg = sMsg & "</span>"
                        End If
                        sMsg = sMsg & "</div>"
                        sMsg = sMsg & "</div>"
                        sMsg = sMsg & "<div  class='divTvNormal' style='height:5px;background-color:white;'></div>"
                    Else
                        ' The layout flags are read only from row 0, because index is still 0 at
                        ' this point. ShowDoc selects the doctor table and takes priority over
                        ' shwnext, which selects the per-room card with next patients. When
                        ' neither is "Y", the plain card is used.
                        Dim shwnext As String = "N"
                        Dim ShowDoc As String = ""
                        Dim expReciveToken As String = "N"
                        Dim ShowRecDoc As String = ""
                        ' The null check reads Rows(0) and the comparison reads Rows(index).
                        ' Because index is 0 here, both refer to the same row.
                        If Not IsDBNull(_dtToken.Rows(0)("TDC_DOCTORVIEW")) Then
                            If _dtToken.Rows(index)("TDC_DOCTORVIEW") = "Y" Then
                                ShowDoc = "Y"
                            End If
                        End If
                        If Not IsDBNull(_dtToken.Rows(0)("TDC_OPNEXTTOKENVIEW")) Then
                            If _dtToken.Rows(index)("TDC_OPNEXTTOKENVIEW") = "Y" Then
                                shwnext = "Y"
                            End If

                        End If

                        ' The loop reuses index, so after it index points at the last row
                        ' rendered. Every row is counted toward the Nooftokens limit checked at
                        ' the bottom, whichever branch renders it.
                        For index = 0 To _dtToken.Rows.Count - 1
                            If ShowDoc = "Y" Then

                                ' PCN_SLNO keeps the last serial seen. A different serial sets
                                ' needSound, and the rows' serials are collected comma-separated
                                ' in sSlnos, for example "101,102", for txtslnos and
                                ' Session("SlnoToken").
                                If Not IsDBNull(_dtToken.Rows(index)("PCN_SLNO")) Then
                                    If PCN_SLNO.Value = _dtToken.Rows(index)("PCN_SLNO").ToString Then
                                        needSound = False
                                    Else
                                        needSound = True
                                        PCN_SLNO.Value = _dtToken.Rows(index)("PCN_SLNO").ToString
                                    End If
                                    If Trim(sSlnos) <> "" Then
                                        sSlnos = sSlnos & "," & _dtToken.Rows(index)("PCN_SLNO").ToString
                                    Else
                                        sSlnos = sSlnos & _dtToken.Rows(index)("PCN_SLNO").ToString
                                    End If
                                    txtslnos.Value = sSlnos
                                    Session("SlnoToken") = sSlnos
                                End If

                                ' The header table is written once, before the first row. Its
                                ' columns follow row 0's flags, while the cells written for each
                                ' later row follow that row's own flags.
                                If index = 0 Then
                                    sMsg = sMsg & "<div class='Headdiv' style='overflow:hidden;width:100%;'>"
                                    sMsg = sMsg & "<table>"
                                    sMsg = sMsg & "<tr>"
                                    If _dtToken.Rows(index)("TDC_TOKENVIEW") = "Y" Then
                                        sMsg = sMsg & "<td class='roomdisp  TokenHead'>TOKEN</td>"
                                    End If
                                    If _dtToken.Rows(index)("TDC_PID") = "Y" Then
                                        sMsg = sMsg & "<td class='roomdisp PatientHead'>PATIENT ID</td>"
                                    End If
                                    If _dtToken.Rows(index)("TDC_PNAME") = "Y" Then
                                        sMsg = sMsg & "<td class='roomdisp PatientnameHead'>PATIENT NAME</td>"
                                    End If
                                    If _dtToken.Rows(index)("TDC_DOCTORVIEW") = "Y" Then
                                        sMsg = sMsg & "<td   class='roomdisp DoctorHead'>DOCTOR</td>"
                                    End If
                                    If _dtToken.Rows(index)("TDC_PCALLROOM") = "Y" Then
                                        sMsg = sMsg & "<td  class='roomdisp Roomhead'>OPD ROOM</td>"
                                    End If
                                    sMsg = sMsg & "</tr>"
                                    sMsg = sMsg & "</table>"
                                    sMsg = sMsg & "</div>"
                                End If
                                ' Each row becomes a MainDiv block holding the token, then the
                                ' patient number and name, then the doctor, room and photo,
                                ' followed by a 5px white divTvNormal spacer.
                                sMsg = sMsg & "<div class='MainDiv' >"
                                sMsg = sMsg & "<div id='TokenViewDiv' style='float:left;' class='TokenViewDiv'>"
                                If _dtToken.Rows(index)("TDC_TOKENVIEW") = "Y" AndAlso Not IsDBNull(_dtToken.Rows(index)("VSN_TOKEN")) Then
                                    sMsg = sMsg & "<div id='divTKview' class='DispTokenID pulsetv" & HtmlText(_dtToken.Rows(index)("VSN_TOKEN")) & HtmlText(_dtToken.Rows(index)("DO_CODE")) & "'>"
                                    sMsg = sMsg & HtmlText(_dtToken.Rows(index)("VSN_TOKEN"))
                                    sMsg = sMsg & "</div>"
                                    ' VText is overwritten on every row that shows a token. After
                                    ' the loop it holds the last such row's speech text, or a
                                    ' single space.
                                    VText.Value = " "
                                    If _dtToken.Rows(index)("TDC_TOKENSPEECH") = "Y" Then
                                        VText.Value = "Token Number " & _dtToken.Rows(index)("VSN_TOKEN").ToString
                                    Else
                                    End If
                                End If
                                sMsg = sMsg & "</div>"
                                sMsg = sMsg & "<div id='' style='float:left;width:50%;' >"
                                ' The patient number div carries the same pulsetv class as the
                                ' token, so both blink together when this row is the called one.
                                If _dtToken.Rows(index)("TDC_PID") = "Y" AndAlso Not IsDBNull(_dtToken.Rows(index)("PT_NO")) Then
                                    sMsg = sMsg & "<div id='ptid' class='DispDivPTID pulsetv" & HtmlText(_dtToken.Rows(index)("VSN_TOKEN")) & HtmlText(_dtToken.Rows(index)("DO_CODE")) & "'>"
                                    sMsg = sMsg & HtmlText(_dtToken.Rows(index)("PT_NO"))
                                    sMsg = sMsg & "</div>"
                                End If

                                sMsg = sMsg & "<div id='ptname' style ='margin-left : 217px !important;' class='DispDivPTName'>"
                                If _dtToken.Rows(index)("TDC_PNAME") = "Y" AndAlso Not IsDBNull(_dtToken.Rows(index)("PCC_PATIENTNAME")) Then
                                    sMsg = sMsg & HtmlText(StrConv(_dtToken.Rows(index)("PCC_PATIENTNAME").ToString(), VbStrConv.ProperCase))
                                End If
                                sMsg = sMsg & "</div>"
                                sMsg = sMsg & "</div>"
                                ' The doctor name gets a "Dr." prefix with no space, so "ABC DEF"
                                ' becomes "Dr.Abc Def". The outer dicDocName div is still written
                                ' when DOC_NAME is null, but it stays empty.
                                If _dtToken.Rows(index)("TDC_DOCTORVIEW") = "Y" Then
                                    sMsg = sMsg & "<div id='' class='dicDocName' >"
                                    If Not IsDBNull(_dtToken.Rows(index)("DOC_NAME")) Then
                                        sMsg = sMsg & "<div id='ptRoom' class='DispDivPTName'>"
                                        sMsg = sMsg & "Dr." & HtmlText(StrConv(_dtToken.Rows(index)("DOC_NAME").ToString(), VbStrConv.ProperCase))
                                        sMsg = sMsg & "</div>"
                                    End If
                                    sMsg = sMsg & "</div>"
                                End If

                                sMsg = sMsg & "<div id='' style='float:left;' class='RoomDiv'>"
                                ' The room cell is written even when hidden or null, so the
                                ' RoomDiv placeholder keeps its place in the row.
                                If _dtToken.Rows(index)("TDC_PCALLROOM") = "Y" AndAlso Not IsDBNull(_dtToken.Rows(index)("TRC_DISPLAYNAME")) Then
                                    sMsg = sMsg & "<div id='ptRoom' class='DispDivRoom'>"
                                    sMsg = sMsg & HtmlText(StrConv(_dtToken.Rows(index)("TRC_DISPLAYNAME").ToString(), VbStrConv.ProperCase))
                                    sMsg = sMsg & "</div>"
                                End If
                                sMsg = sMsg & "</div>"
                                ' Here the photo comes last in the row and is fixed at 50px wide.
                                ' The plain layout places it first.
                                If _dtToken.Rows(index)("TDC_PPHOTO") = "Y" Then
                                    sMsg = sMsg & "<div style='float:left;'>"
                                    If Not IsDBNull(_dtToken.Rows(index)("PTC_PATIENTIMAGENAME")) Then
                                        sMsg = sMsg & "<img src='" & hosDto.WebImagePath & "/PatientPhoto/" & HtmlText(_dtToken.Rows(index)("PTC_PATIENTIMAGENAME")) & "' style='width:50px;' id='imgPatient'/>"
                                    Else
                                        sMsg = sMsg & "<img src='img/nophoto.png' style='width:50px;' id='imgPatient'/>"
                                    End If
                                    sMsg = sMsg & "</div>"
                                End If
                                sMsg = sMsg & "</div>"
                                sMsg = sMsg & "<div class='divTvNormal' style='height:5px;background-color:white;'></div>"
                            Else
                                If shwnext = "Y" Then
                                    ' _dtNextToken is replaced for every row, so a row whose
                                    ' CS_CODE is null shows no next patients instead of the
                                    ' previous row's list.
                                    _dtNextToken = New DataTable
                                    If Not IsDBNull(_dtToken.Rows(index)("CS_CODE")) Then
                                        ' The upcoming patients are looked up per row by hospital,
                                        ' that row's DO_CODE and CS_CODE. Each returned row must
                                        ' have VSN_TOKEN and PT_NO columns for the loop further
                                        ' down.
                                        _dtNextToken = objTVDisplaySystemBLL.LoadNextTokensinTV(Session("HoCode"), _dtToken.Rows(index)("DO_CODE"), _dtToken.Rows(index)("CS_CODE"), "")
                                    End If
                                    ' This branch updates txtslnos but not Session("SlnoToken"),
                                    ' unlike the doctor-table and plain branches.
                                    If Not IsDBNull(_dtToken.Rows(index)("PCN_SLNO")) Then
                                        If PCN_SLNO.Value = _dtToken.Rows(index)("PCN_SLNO").ToString Then
                                            needSound = False
                                        Else
                                            needSound = True
                                            PCN_SLNO.Value = _dtToken.Rows(index)("PCN_SLNO").ToString
                                        End If
                                        If Trim(sSlnos) <> "" Then
                                            sSlnos = sSlnos & "," & _dtToken.Rows(index)("PCN_SLNO").ToString
                                        Else
                                            sSlnos = sSlnos & _dtToken.Rows(index)("PCN_SLNO").ToString
                                        End If
                                        txtslnos.Value = sSlnos
                                        ' hdnPcnSlno accumulates serials across refreshes, so a
                                        ' serial already listed there as a whole entry is not
                                        ' announced again. The list grows by one entry for each
                                        ' rendered row on every refresh.
                                        If ("," & hdnPcnSlno.Value & ",").IndexOf("," & _dtToken.Rows(index)("PCN_SLNO").ToString & ",") >= 0 Then
                                            needSound = False
                                        Else
                                            needSound = True
                                        End If
                                        If hdnPcnSlno.Value <> "" Then
                                            hdnPcnSlno.Value = hdnPcnSlno.Value & ","
                                        End If
                                        hdnPcnSlno.Value = hdnPcnSlno.Value & _dtToken.Rows(index)("PCN_SLNO").ToString
                                        ' In the browser, hdnPcnSlno is then set to sSlnos, which
                                        ' holds only the serials gathered so far in this render.
                                        _genFun.RunScript(Me, "$('#hdnPcnSlno').val('" & sSlnos & "');", True)
                                        _genFun.RunScript(Me, "$('#hdnPcnSlno').val('" & sSlnos & "');", False)
                                    End If
                                    sMsg = sMsg & "<div class='dr1main' style='overflow:hidden; margin-top: 4px;'>"
                                    ' TRC_DISPLAYNAME is not null-checked here. A null value
                                    ' converts to an empty string, which gives an empty drname
                                    ' div.
                                    sMsg = sMsg & "<div class='drname'>" & HtmlText(StrConv(_dtToken.Rows(index)("TRC_DISPLAYNAME").ToString(), VbStrConv.ProperCase)) & "</div>"

                                    If _dtToken.Rows(index)("TDC_TOKENVIEW") = "Y" AndAlso Not IsDBNull(_dtToken.Rows(index)("VSN_TOKEN")) Then
                                        ' The token div carries both the bare pulsetv class and
                                        ' the token-and-doctor variant, for example "pulsetv
                                        ' pulsetv7D2". The targeted blink at the end of the method
                                        ' therefore reaches only the called row.
                                        sMsg = sMsg & "<div id='divTKview' style='' class='pnumber pulsetv pulsetv" & HtmlText(_dtToken.Rows(index)("VSN_TOKEN")) & HtmlText(_dtToken.Rows(index)("DO_CODE")) & "'>"
                                        sMsg = sMsg & HtmlText(_dtToken.Rows(index)("VSN_TOKEN"))
                                        sMsg = sMsg & "</div>"
                                        VText.Value = " "
                                        If _dtToken.Rows(index)("TDC_TOKENSPEECH") = "Y" Then
                                            VText.Value = "Token Number " & _dtToken.Rows(index)("VSN_TOKEN").ToString
                                        Else
                                        End If
                                    End If
                                    If _dtToken.Rows(index)("TDC_PID") = "Y" AndAlso Not IsDBNull(_dtToken.Rows(index)("PT_NO")) Then
                                        sMsg = sMsg & "<div id='ptid' style='' class='pid pid" & HtmlText(_dtToken.Rows(index)("VSN_TOKEN")) & HtmlText(_dtToken.Rows(index)("DO_CODE")) & "'>"
                                        sMsg = sMsg & HtmlText(_dtToken.Rows(index)("PT_NO"))
                                        sMsg = sMsg & "</div>"
                                    End If
                                    ' The pname class with the token-and-doctor suffix, for
                                    ' example "pname7D2", is one of the three classes in the blink
                                    ' selector. That selector's .pname and .pid parts therefore
                                    ' only match in this per-room layout.
                                    sMsg = sMsg & "<div id='ptname' style='/*padding: 3px 245px !important;overflow:none !important;*/' class='pname pname" & HtmlText(_dtToken.Rows(index)("VSN_TOKEN")) & HtmlText(_dtToken.Rows(index)("DO_CODE")) & "'>"
                                    If _dtToken.Rows(index)("TDC_PNAME") = "Y" AndAlso Not IsDBNull(_dtToken.Rows(index)("PCC_PATIENTNAME")) Then
                                        ' Names longer than 28 characters are cut to their first
                                        ' 25 characters and given "...", so a 30-character name
                                        ' shows as 28 characters. Names of 26 to 28 characters are
                                        ' shown whole. ProperCase is applied after the cut.
                                        If Len(_dtToken.Rows(index)("PCC_PATIENTNAME").ToString) > 28 Then
                                            sMsg = sMsg & HtmlText(StrConv(Left(_dtToken.Rows(index)("PCC_PATIENTNAME").ToString, 25) & "...", VbStrConv.ProperCase))
                                        Else
                                            sMsg = sMsg & HtmlText(StrConv(_dtToken.Rows(index)("PCC_PATIENTNAME").ToString(), VbStrConv.ProperCase))
                                        End If
                                    End If
                                    sMsg = sMsg & "</div>"
                                    sMsg = sMsg & "</div>"

                                    ' PTindex becomes 1 after the first upcoming patient and never
                                    ' changes again. The first entry gets np1, and every later
                                    ' entry gets np2 floated right.
                                    Dim PTindex As Integer = 0

                                    ' The "Next Patients" strip is written only when the lookup
                                    ' returned rows. A room with no queue shows just its dr1main
                                    ' card.
                                    If _dtNextToken.Rows.Count > 0 Then

                                        sMsg = sMsg & "<div style='background-color:#F0F0F0;line-height:30px;' class='next'>Next Patients</div> <div style='background-color:#F0F0F0;float:left;width: 100%;'>"
                                        For Each ndr As DataRow In _dtNextToken.Rows
                                            If PTindex = 0 Then
                                                sMsg = sMsg & "<div class='np1'>"
                                                PTindex = PTindex + 1
                                            Else
                                                sMsg = sMsg & "<div style='float:right;' class='np2'>"
                                            End If
                                            ' The blink class uses the called row's token and
                                            ' doctor, so upcoming patients pulse together with the
                                            ' current call. The visibility check and the displayed
                                            ' text come from ndr.
                                            If Not IsDBNull(ndr("VSN_TOKEN")) Then
                                                sMsg = sMsg & "<div id='divTKview' style='' class='npnumber pulsetv pulsetv" & HtmlText(_dtToken.Rows(index)("VSN_TOKEN")) & HtmlText(_dtToken.Rows(index)("DO_CODE")) & "'>"
                                                sMsg = sMsg & HtmlText(ndr("VSN_TOKEN"))
                                                sMsg = sMsg & "</div>"
                                            End If
                                            ' Whether a next patient's number is shown follows the
                                            ' called row's TDC_PID flag, while the number itself
                                            ' comes from ndr.
                                            If _dtToken.Rows(index)("TDC_PID") = "Y" AndAlso Not IsDBNull(ndr("PT_NO")) Then
                                                sMsg = sMsg & "<div id='ptid' style='' class='npid'>"
                                                sMsg = sMsg & HtmlText(ndr("PT_NO"))
                                                sMsg = sMsg & "</div>"
                                            End If
                                            sMsg = sMsg & "</div>"
                                        Next
                                        sMsg = sMsg & "</div>"

                                    End If

                                Else
                                    ' The plain layout records serials exactly as the doctor-table
                                    ' branch does, including Session("SlnoToken"), but it does not
                                    ' touch hdnPcnSlno.
                                    If Not IsDBNull(_dtToken.Rows(index)("PCN_SLNO")) Then
                                        If PCN_SLNO.Value = _dtToken.Rows(index)("PCN_SLNO").ToString Then
                                            needSound = False
                                        Else
                                            needSound = True
                                            PCN_SLNO.Value = _dtToken.Rows(index)("PCN_SLNO").ToString
                                        End If
                                        If Trim(sSlnos) <> "" Then
                                            sSlnos = sSlnos & "," & _dtToken.Rows(index)("PCN_SLNO").ToString
                                        Else
                                            sSlnos = sSlnos & _dtToken.Rows(index)("PCN_SLNO").ToString
                                        End If
                                        txtslnos.Value = sSlnos
                                        Session("SlnoToken") = sSlnos
                                    End If
                                    sMsg = sMsg & "<div class='MainDiv' style='overflow:hidden;'>"
                                    ' In this layout the photo leads the row, followed by the
                                    ' token, the bill number, the patient number with name and
                                    ' age, and the room.
                                    If _dtToken.Rows(index)("TDC_PPHOTO") = "Y" Then
                                        sMsg = sMsg & "<div style='float:left;'>"
                                        If Not IsDBNull(_dtToken.Rows(index)("PTC_PATIENTIMAGENAME")) Then
                                            sMsg = sMsg & "<img src='" & hosDto.WebImagePath & "/PatientPhoto/" & HtmlText(_dtToken.Rows(index)("PTC_PATIENTIMAGENAME")) & "' style='width:50px;' id='imgPatient'/>"
                                        Else
                                            sMsg = sMsg & "<img src='img/nophoto.png' style='width:50px;' id='imgPatient'/>"
                                        End If
                                        sMsg = sMsg & "</div>"
                                    End If
                                    sMsg = sMsg & "<div id='TokenViewDiv' style='float:left;' class='TokenViewDiv'>"
                                    If _dtToken.Rows(index)("TDC_TOKENVIEW") = "Y" AndAlso Not IsDBNull(_dtToken.Rows(index)("VSN_TOKEN")) Then
                                        sMsg = sMsg & "<div id='divTKview' class='DispTokenID pulsetv" & HtmlText(_dtToken.Rows(index)("VSN_TOKEN")) & HtmlText(_dtToken.Rows(index)("DO_CODE")) & "'>"
                                        sMsg = sMsg & HtmlText(_dtToken.Rows(index)("VSN_TOKEN"))
                                        sMsg = sMsg & "</div>"
                                        VText.Value = " "
                                        If _dtToken.Rows(index)("TDC_TOKENSPEECH") = "Y" Then
                                            VText.Value = "Token Number " & _dtToken.Rows(index)("VSN_TOKEN").ToString
                                        Else
                                        End If
                                    End If
                                    sMsg = sMsg & "</div>"
                                    sMsg = sMsg & "<div id='BillViewDiv' style='float:left;' class='BillViewDiv'>"
                                    ' The bill number is shown only when Tdc_Billno is "Y" and
                                    ' Pcc_Billno is not null. Otherwise BillViewDiv stays empty so
                                    ' the columns keep their positions.
                                    If _dtToken.Rows(index)("Tdc_Billno") = "Y" AndAlso Not IsDBNull(_dtToken.Rows(index)("Pcc_Billno")) Then
                                        sMsg = sMsg & "<div id='divBillview' class='DispBillNo'>"
                                        sMsg = sMsg & HtmlText(_dtToken.Rows(index)("Pcc_Billno"))
                                        sMsg = sMsg & "</div>"
                                    End If

                                    sMsg = sMsg & "</div>"

                                    sMsg = sMsg & "<div id='' style='float:left;' class='PatientNameDiv'>"
                                    If _dtToken.Rows(index)("TDC_PID") = "Y" AndAlso Not IsDBNull(_dtToken.Rows(index)("PT_NO")) Then
                                        sMsg = sMsg & "<div id='ptid' class='DispDivPTID pulsetv" & HtmlText(_dtToken.Rows(index)("VSN_TOKEN")) & HtmlText(_dtToken.Rows(index)("DO_CODE")) & "'>"
                                        sMsg = sMsg & HtmlText(_dtToken.Rows(index)("PT_NO"))
                                        sMsg = sMsg & "</div>"
                                    End If

                                    sMsg = sMsg & "<div id='ptname' class='DispDivPTName'>"
                                    If _dtToken.Rows(index)("TDC_PNAME") = "Y" AndAlso Not IsDBNull(_dtToken.Rows(index)("PCC_PATIENTNAME")) Then
                                        sMsg = sMsg & HtmlText(StrConv(_dtToken.Rows(index)("PCC_PATIENTNAME").ToString(), VbStrConv.ProperCase))
                                    End If
                                    ' Gender and age are placed as a span inside the name div, so
                                    ' they follow the name on the same line.
                                    If _dtToken.Rows(index)("TDC_PGENDERAGE") = "Y" AndAlso Not IsDBNull(_dtToken.Rows(index)("PCC_PGENDERAGE")) Then
                                        sMsg = sMsg & "<span id='ptAge' class='DispDivPTAge'>"
                                        sMsg = sMsg & HtmlText(StrConv(_dtToken.Rows(index)("PCC_PGENDERAGE").ToString(), VbStrConv.ProperCase))
                                        sMsg = sMsg & "</span>"
                                    End If
                                    sMsg = sMsg & "</div>"
                                    sMsg = sMsg & "</div>"
                                    sMsg = sMsg & "<div id='' style='float:left;' class='RoomDiv'>"
                                    If _dtToken.Rows(index)("TDC_PCALLROOM") = "Y" AndAlso Not IsDBNull(_dtToken.Rows(index)("TRC_DISPLAYNAME")) Then
                                        sMsg = sMsg & "<div id='ptRoom' class='DispDivRoom'>"
                                        sMsg = sMsg & HtmlText(StrConv(_dtToken.Rows(index)("TRC_DISPLAYNAME").ToString(), VbStrConv.ProperCase))
                                        sMsg = sMsg & "</div>"
                                    End If
                                    sMsg = sMsg & "</div>"
                                    sMsg = sMsg & "</div>"
                                    sMsg = sMsg & "<div class='divTvNormal' style='height:5px;background-color:white;'></div>"

                                End If
                            End If
                            ' With Nooftokens = 3, rows 0 to 2 are rendered and the loop ends
                            ' after the third. A limit larger than the row count has no effect.
                            If index + 1 = Nooftokens Then Exit For
                        Next
                    End If
                    ' The font size is applied only when something was rendered. An hdnfontperc
                    ' value of "24" becomes font-size:24px on divItemSelection.
                    If sMsg <> "" Then
                        If hdnfontperc.Value <> "" Then
                            divItemSelection.Style.Add("font-size", hdnfontperc.Value & "px")
                        End If
                        _genFun.RunScript(Me, "setpageheight();", True)
                    End If
                    ' The grid's content is fully replaced on each refresh. Nothing from the
                    ' previous markup survives except through the hidden fields.
                    divItemSelection.InnerHtml = sMsg.ToString
                    ' The call effects run only after the new markup is assigned, so the blink
                    ' selector finds the freshly rendered elements.
                    If sToken <> "" Then
                        _genFun.RunScript(Me, "soundDisp();", False)
                        _genFun.RunScript(Me, "tokenvoice('" & sToken & "');", False)
                        _genFun.RunScript(Me, "setpageheight();", True)
                        ' With sToken "7" and sDoCode "D2", the selector is
                        ' ".pulsetv7D2,.pname7D2,.pid7D2". Those elements get TokenBlink and a
                        ' pulsate effect of 3000 ms.
                        _genFun.RunScript(Me, "$('.pulsetv" & sToken & sDoCode & ",.pname" & sToken & sDoCode & ",.pid" & sToken & sDoCode & "').addClass('TokenBlink');", False)
                        _genFun.RunScript(Me, "$('.pulsetv" & sToken & sDoCode & ",.pname" & sToken & sDoCode & ",.pid" & sToken & sDoCode & "').effect('pulsate','10',3000);", False)
                    End If
                    If _dtToken.Rows(0)("TDC_PCALLROOM") = "Y" And _dtToken.Rows(0)("TDC_PGENDERAGE") = "Y" And _dtToken.Rows(0)("TDC_PNAME") = "Y" And _dtToken.Rows(0)("TDC_PID") = "Y" And _dtToken.Rows(0)("TDC_PPHOTO") = "Y" Then
                    ElseIf _dtToken.Rows(0)("TDC_PID") = "N" Then
                    End If
                Else
                    ' With no rows, the info panel is shown, the grid is hidden and emptied, and
                    ' the scroller settings below are still applied.
                    _genFun.RunScript(Me, "$('#infodiv').show();$('#divItemSelection').hide();", True)
                    _genFun.RunScript(Me, "setpageheight();", True)
                    divItemSelection.InnerHtml = "<div></div>"
                End If

                ' _dt is cleared and refilled from LoadDisplayUnit for the same hospital and
                ' serial. Both scroller divs stay visible only when that first row's
                ' TDC_SCROLLNEWS is "Y". Otherwise both are hidden and their "hid" attribute is
                ' removed. The same happens when no display unit row is found.
                _dt.Clear()
                divScroller.Visible = True
                divScroller1.Visible = True
                _dt = objTVDisplaySystemBLL.LoadDisplayUnit(Session("HoCode"), SlNo)
                If _dt.Rows.Count > 0 Then
                    If (_dt.Rows(0)("TDC_SCROLLNEWS") = "Y") Then
                        divScroller.Visible = True
                        divScroller1.Visible = True
                    Else
                        divScroller.Visible = False
                        divScroller.Attributes.Remove("hid")
                        divScroller1.Attributes.Remove("hid")
                        divScroller1.Visible = False
                    End If

                Else
                    divScroller.Visible = False
                    divScroller.Attributes.Remove("hid")
                    divScroller1.Attributes.Remove("hid")
                    divScroller1.Visible = False
                End If
            End If
        Catch ex As Exception
            ' The exception message is JavaScript-encoded before it goes inside the single-quoted
            ' ShowError call. It is then logged with the method name and the request's raw URL.
            _genFun.RunScript(Me, "ShowError('Error','" & HttpUtility.JavaScriptStringEncode(ex.Message) & "');", False)
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Converts any value to text and HTML-encodes it. Convert.ToString gives an empty string for
    ''' Nothing and for DBNull, so a null column renders as nothing instead of failing, and
    ''' "&lt;b&gt;" becomes "&amp;lt;b&amp;gt;".
    ''' </summary>
    Private Shared Function HtmlText(ByVal value As Object) As String
        Return HttpUtility.HtmlEncode(Convert.ToString(value))
    End Function
End Class
