' Builds the HTML for a full-screen token display board from the rows that TVDisplaySystemBLL
' returns for the display unit held in session. The single routine first refreshes session values
' through fillsession. For type OPR it hands off to fillgridOPRecp; otherwise it loads and sorts
' the current tokens, picks one of four layouts, concatenates markup into a string and writes it
' into divItemSelection. Along the way it records the called serials in hidden fields and
' Session("SlnoToken"), sets needSound and the spoken text in VText, and registers client scripts
' through _genFun for sizing, highlighting and voice. It ends by switching the news scroller on or
' off from the display-unit settings.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System.Web.HttpContext
Imports System.IO
Imports System.Web.HttpServerUtility
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.Parameter
Imports System.Web.UI.WebControls.DataBinder
Imports System.Web.HttpRequest
Imports System.Web
Imports System.Web.AspNetHostingPermissionAttribute
Imports System.Security.Permissions


Partial Class DisplaySystem_TVFullScreen
    Inherits System.Web.UI.Page

#Region "Methods"

    ''' <summary>
    ''' Redraws the board on each call. sToken is a just-called token to highlight and announce,
    ''' sCounterName is spoken after it, and sDoCode forms the tail of the CSS selector used for the
    ''' highlight. With all three empty, the board is rebuilt with no highlight, voice call or log
    ''' entry. In the doctor layout no serials are recorded in that case.
    ''' </summary>
    Private Sub fillGrid(Optional ByVal sToken As String = "", Optional ByVal sDoCode As String = "", Optional ByVal sCounterName As String = "")
        ' tbl accumulates the whole board's markup. count is the row index of the layout loop, and
        ' before that loop it is index 0 for the first-row reads.
        Dim tbl As String = ""
        Dim count As Integer = 0
        ' Hospital settings supply WebImagePath, the base URL that patient photo file names are
        ' appended to. They are only loaded on the non-OPR path.
        Dim vHospitalSettings As New HospitalSettingsDto()
        Dim _SettingsBLL As New SettingsBLL


        Try

            ' needSound starts False on every call. It is only set True below when a displayed
            ' serial differs from the one kept in a hidden field from the previous refresh, or, in
            ' the lab-result layout, when the patient number differs.
            needSound = False

            Dim vHoCode As String = Session("HoCode")
            Dim _TVDisplaySystemBLL As New TVDisplaySystemBLL

            Dim dt As New DataTable
            Dim dtnext As New DataTable
            Dim slno As String = ""
            Dim typ As String = ""
            Dim nextslnos As String = ""
            ' txtslnos is cleared up front so that a refresh that records no serials leaves it
            ' empty rather than holding the previous list.
            txtslnos.Value = ""


            ' When no doctor code is given, the counter name with its spaces removed is used
            ' instead. For example "Counter 3" becomes "Counter3", which then forms the end of the
            ' highlight selector.
            If sDoCode = "" Then
                sDoCode = sCounterName.Replace(" ", "")
            End If


            ' Slno and type are read from session right after fillsession runs, so they reflect
            ' whatever that call leaves there. Slno is later converted with CInt for the
            ' display-unit lookup, so a non-numeric value ends in the Catch block.
            Call fillsession()
            slno = Session("Slno")
            typ = Session("type")

            ' Type OPR is handled wholly by fillgridOPRecp. None of the token loading, layout
            ' building or news-scroller handling below runs for it.
            If Session("type") = "OPR" Then
                Call fillgridOPRecp()
            Else



                vHospitalSettings = _SettingsBLL.GetHospitalSettings()
                txtslnos.Value = ""
                ' Loads the current tokens for the hospital code and display unit, with the last
                ' two arguments left empty.
                dt = _TVDisplaySystemBLL.LoadTokensinTV(Session("HoCode"), slno, "", "")

                If dt.Rows.Count > 0 Then

                    ' Rows are sorted ascending by TRC_DISPLAYNAME, so rooms or counters appear in
                    ' name order. CopyToDataTable throws when given no rows, which the Count check
                    ' above rules out.
                    dt = dt.Select("", "TRC_DISPLAYNAME").CopyToDataTable()

                    ' With data present, the information panel is hidden and the page height is
                    ' recalculated by client script.
                    _genFun.RunScript(Me, "$('#infodiv').hide();", True)
                    _genFun.RunScript(Me, "setpageheight();", True)

                    Dim Nooftokens As Integer = 0

                    ' count is still 0 here, so the token limit comes from the first row. A null
                    ' leaves Nooftokens at 0, and since count + 1 is never 0 in the loop below,
                    ' every row is then drawn.
                    If Not IsDBNull(dt.Rows(count)("TDN_NOTOKENS")) Then
                        Nooftokens = dt.Rows(count)("TDN_NOTOKENS")
                    End If



                    ' The single-patient lab-result layout is used only when the first row's type
                    ' is LR and it is the only row. With two or more rows, even of type LR, one of
                    ' the grid layouts below is chosen.
                    If dt.Rows(0)("PCC_TYPE") = "LR" And dt.Rows.Count = 1 Then
                        tbl = tbl + "<div class='MainDivforLR' style='overflow:hidden;'>"

                        tbl = tbl + "<div class='MainDiv' style='overflow:hidden;'>"
                        tbl = tbl + "<div  class='DispDivTitleForLR'>"
                        tbl = tbl + "Next Lab Result Delivery"
                        tbl = tbl + "</div>"
                        tbl = tbl + "</div>"


                        tbl = tbl + "<div id='' style='padding-top: 1%;' class='PatientNameDivForLR'>"
                        ' The token label and the token value are rendered in two separate blocks,
                        ' each checking TDC_TOKENVIEW and a non-null VSN_TOKEN. VText starts as a
                        ' single space and becomes "Token Number" followed by the token only when
                        ' TDC_TOKENSPEECH is Y.
                        If dt.Rows(0)("TDC_TOKENVIEW") = "Y" Then
                            If Not IsDBNull(dt.Rows(0)("VSN_TOKEN")) Then

                                tbl = tbl + "<span  class='DispLabelForLR' >"
                                tbl = tbl + "Token"
                                tbl = tbl + "</span>"
                                VText.Value = " "
                                If dt.Rows(0)("TDC_TOKENSPEECH") = "Y" Then
                                    VText.Value = "Token Number " & dt.Rows(0)("VSN_TOKEN")
                                End If
                            End If
                        End If
                        tbl = tbl + "</div>"

                        tbl = tbl + "<div id='TokenViewDiv'  class='PatientNameDivForLR'>"
                        If dt.Rows(0)("TDC_TOKENVIEW") = "Y" Then
                            If Not IsDBNull(dt.Rows(0)("VSN_TOKEN")) Then
                                tbl = tbl + "<div id='divTKview'  class='DispTokenIDForLR'>"
                                tbl = tbl + dt.Rows(0)("VSN_TOKEN").ToString()
                                tbl = tbl + "</div>"
                                VText.Value = " "
                                If dt.Rows(0)("TDC_TOKENSPEECH") = "Y" Then
                                    VText.Value = "Token Number " & dt.Rows(0)("VSN_TOKEN").ToString()
                                End If
                            End If
                        End If
                        tbl = tbl + "</div>"


                        tbl = tbl + "<div style='float:right; padding: 2% 0%;'>"
                        ' The photo URL is WebImagePath, then /PatientPhoto/, then the
                        ' HTML-encoded image name. With no image name a placeholder image is
                        ' shown. When TDC_PPHOTO is not Y, the wrapper div is emitted empty.
                        If dt.Rows(0)("TDC_PPHOTO") = "Y" Then
                            If Not IsDBNull(dt.Rows(0)("PTC_PATIENTIMAGENAME")) Then
                                tbl = tbl + "<img src='" & vHospitalSettings.WebImagePath & "/PatientPhoto/" + HttpUtility.HtmlEncode(dt.Rows(0)("PTC_PATIENTIMAGENAME").ToString()) & "' style='height: 100px;margin-top: -35px;' id='imgPatient'/>"
                            Else
                                tbl = tbl + "<img src='img/nophoto.png' style='width:70%;height:1%;' id='imgPatient'/>"
                            End If
                        End If
                        tbl = tbl + "</div>"


                        'Patient No right
                        tbl = tbl + "<div id='' style='padding-top: 2%;' class='PatientNameDivForLR'>"
                        If dt.Rows(0)("TDC_PID") = "Y" Then
                            If Not IsDBNull(dt.Rows(0)("PT_NO")) Then

                                ' In this layout the sound decision follows the patient number
                                ' instead of the serial. prvPtid holds the last shown PT_NO, and a
                                ' different value sets needSound and replaces it, so the same
                                ' patient on the next refresh stays silent.
                                If dt.Rows(0)("PT_NO") = Me.prvPtid.Value Then
                                Else
                                    Me.needSound = True
                                    Me.prvPtid.Value = dt.Rows(0)("PT_NO")
                                End If

                                tbl = tbl + "<span  class='DispLabelForLR'>"
                                tbl = tbl + "Patient Number"
                                tbl = tbl + "</span>"
                            End If
                        End If
                        tbl = tbl + "</div>"

                        tbl = tbl + "<div id='' class='PatientNameDivForLR'>"
                        If dt.Rows(0)("TDC_PID") = "Y" Then
                            If Not IsDBNull(dt.Rows(0)("PT_NO")) Then
                                tbl = tbl + "<div id='ptid' class='DispDivPTID'>"
                                tbl = tbl + dt.Rows(0)("PT_NO").ToString()
                                tbl = tbl + "</div>"
                            End If
                        End If
                        tbl = tbl + "</div>"


                        ' Patient Name
                        tbl = tbl + "<div id='' style='padding-top: 2%;' class='PatientNameDivForLR'>"
                        tbl = tbl + "<div id='' class='DispLabelForLR'>"
                        If dt.Rows(0)("TDC_PNAME") = "Y" Then
                            If Not IsDBNull(dt.Rows(0)("PCC_PATIENTNAME")) Then

                                tbl = tbl + "Patient Name"
                            End If
                        End If
                        tbl = tbl + "</div>"
                        tbl = tbl + "</div>"


                        tbl = tbl + "<div id='patnamediv' style='float:left;width:100%;' class='PatientNameDiv'>"
                        tbl = tbl + "<div id='ptname' class='DispDivPTName'>"
                        If dt.Rows(0)("TDC_PNAME") = "Y" Then
                            If Not IsDBNull(dt.Rows(0)("PCC_PATIENTNAME")) Then

                                ' Each word is capitalised and the rest lower-cased, then the
                                ' result is HTML-encoded so characters such as < and & show as
                                ' text.
                                tbl = tbl + HttpUtility.HtmlEncode(StrConv(dt.Rows(0)("PCC_PATIENTNAME").ToString(), VbStrConv.ProperCase))
                            End If
                        End If
                        tbl = tbl + "</div>"
                        tbl = tbl + "</div>"

                        'gender/age
                        tbl = tbl + "<div id='' style='padding-top: 2%;' class='PatientNameDivForLR'>"
                        If dt.Rows(0)("TDC_PGENDERAGE") = "Y" Then
                            If Not IsDBNull(dt.Rows(0)("PCC_PGENDERAGE")) Then
                                tbl = tbl + "<span id='ptAge' class='DispLabelForLR'>"
                                tbl = tbl + "Gender/Age"
                                tbl = tbl + "</span>"

                            End If
                        End If
                        tbl = tbl + "</div>"


                        tbl = tbl + "<div id='' class='PatientNameDivForLR'>"
                        If dt.Rows(0)("TDC_PGENDERAGE") = "Y" Then
                            If Not IsDBNull(dt.Rows(0)("PCC_PGENDERAGE")) Then
                                tbl = tbl + "<span id='ptAge' class='DispDivGdrForLR'>"
                                ' Gender/age goes through the same proper-case and encoding step,
                                ' e.g. "MALE/32" is shown as "Male/32".
                                tbl = tbl + HttpUtility.HtmlEncode(StrConv(dt.Rows(0)("PCC_PGENDERAGE").ToString(), VbStrConv.ProperCase))
                                tbl = tbl + "</span>"
                            End If
                        End If
                        tbl = tbl + "</div>"


                        tbl = tbl + "</div>"
                        ' A thin white spacer follows this block; the grid layouts add the same
                        ' spacer after every row.
                        tbl = tbl + "<div class='divTvNormal' style='height:5px;background-color:white;'></div>"
                    Else
                        ' The grid layout is chosen once, from the first row. Doctor view wins
                        ' over next-token view, and when neither is Y the default token layout is
                        ' used for all rows. A null flag leaves its default in place.
                        Dim shwnext As String = "N"
                        Dim shwDr As String = ""
                        Dim shwPB As String = "N"

                        If Not IsDBNull(dt.Rows(0)("TDC_DOCTORVIEW")) Then
                            If dt.Rows(count)("TDC_DOCTORVIEW") = "Y" Then

                                shwDr = "Y"
                            End If
                        End If

                        If Not IsDBNull(dt.Rows(0)("TDC_OPNEXTTOKENVIEW")) Then
                            If dt.Rows(count)("TDC_OPNEXTTOKENVIEW") = "Y" Then

                                shwnext = "Y"
                            End If
                        End If

                        ' Builds one block per row in the sorted order. The loop may stop early at
                        ' the Nooftokens limit checked at the end of the body.
                        For count = 0 To dt.Rows.Count - 1

                            If shwDr = "Y" Then
                                If Not IsDBNull(dt.Rows(count)("PCN_SLNO")) Then
                                    ' In the doctor layout, serials are recorded only for the row
                                    ' whose token equals the called sToken. Without a called
                                    ' token, txtslnos stays empty, needSound stays False and
                                    ' hdnCallTime is not touched.
                                    If Not sToken = "" Then
                                        If sToken = dt.Rows(count)("VSN_TOKEN").ToString() Then

                                            ' PCN_SLNO holds the serial seen on the previous
                                            ' refresh. A different serial marks a new call, sets
                                            ' needSound and becomes the stored value.
                                            If PCN_SLNO.Value = dt.Rows(count)("PCN_SLNO").ToString() Then
                                                needSound = False
                                            Else
                                                needSound = True
                                                PCN_SLNO.Value = dt.Rows(count)("PCN_SLNO").ToString()
                                            End If


                                            ' nextslnos is a comma-joined list of serials, e.g. 7
                                            ' then 9 gives "7,9". It is copied into txtslnos after
                                            ' each addition.
                                            If Trim(nextslnos) <> "" Then
                                                nextslnos = nextslnos & "," & dt.Rows(count)("PCN_SLNO").ToString()
                                            Else
                                                nextslnos = nextslnos & dt.Rows(count)("PCN_SLNO").ToString()
                                            End If
                                            txtslnos.Value = nextslnos.ToString()
                                            ' hdnCallTime ends up with the CallTime of the last
                                            ' matching row, since each match overwrites it.
                                            Me.hdnCallTime.Value = dt.Rows(count)("CallTime").ToString()

                                            ' In this branch Session("SlnoToken") is appended to
                                            ' with each called row's serial, e.g. "12" and then
                                            ' "12,15". The other two layouts replace it instead.
                                            If Session("SlnoToken") <> "" Then
                                                Session("SlnoToken") = Session("SlnoToken") & ","
                                            End If
                                            Session("SlnoToken") = Session("SlnoToken") & dt.Rows(count)("PCN_SLNO").ToString()
                                        End If
                                    End If

                                End If

                                ' The header row is built once, before the first data row, from
                                ' the first row's flags. PB rows are headed COUNTER instead of OPD
                                ' ROOM and get no DOCTOR column heading.
                                If count = 0 Then
                                    tbl = tbl + "<div class='Headdiv' style='overflow:hidden;width:100%;'>"
                                    tbl = tbl + "<table>"
                                    tbl = tbl + "<tr>"

                                    If dt.Rows(count)("TDC_PCALLROOM") = "Y" Then
                                        If dt.Rows(count)("PCC_TYPE") = "PB" Then
                                            tbl = tbl + "<td  class='divDisplayHead Roomhead'>COUNTER</td>"
                                        Else
                                            tbl = tbl + "<td  class='divDisplayHead Roomhead'>OPD ROOM</td>"
                                        End If
                                    End If
                                    If dt.Rows(count)("TDC_DOCTORVIEW") = "Y" And dt.Rows(count)("PCC_TYPE") <> "PB" Then
                                        tbl = tbl + "<td   class='divDisplayHead DoctorHead'>DOCTOR</td>"
                                    End If

                                    If dt.Rows(count)("TDC_TOKENVIEW") = "Y" Then
                                        tbl = tbl + "<td class='divDisplayHead TokenHead'>TOKEN</td>"
                                    End If

                                    tbl = tbl + "</tr>"
                                    tbl = tbl + "</table>"
                                    tbl = tbl + "</div>"
                                End If
                                ' Each row block holds up to four parts in this order: room,
                                ' doctor, photo and token, each only when its TDC_ flag is Y.
                                tbl = tbl + "<div class='MainDiv' style='overflow:hidden;'>"

                                'ROOM
                                tbl = tbl + "<div id='' style='float:left;' class='RoomDiv'>"
                                If dt.Rows(count)("TDC_PCALLROOM") = "Y" Then
                                    If Not IsDBNull(dt.Rows(count)("TRC_DISPLAYNAME")) Then

                                        tbl = tbl + "<div id='ptRoom' class='DispDivRoom'>"
                                        tbl = tbl + HttpUtility.HtmlEncode(StrConv(dt.Rows(count)("TRC_DISPLAYNAME").ToString(), VbStrConv.ProperCase))

                                        tbl = tbl + "</div>"
                                    End If
                                End If
                                tbl = tbl + "</div>"
                                'Doctor
                                If dt.Rows(count)("TDC_DOCTORVIEW") = "Y" Then
                                    tbl = tbl + "<div id='divDocName' style='float:left;' class='PatientNameDiv'>"
                                    If Not IsDBNull(dt.Rows(count)("DOC_NAME")) Then
                                        tbl = tbl + "<div id='ptRoom' class='DispDivPTName'>"
                                        ' The doctor name is prefixed with "Dr." and proper-cased
                                        ' before encoding.
                                        tbl = tbl + "Dr." + HttpUtility.HtmlEncode(StrConv(dt.Rows(count)("DOC_NAME").ToString(), VbStrConv.ProperCase))

                                        tbl = tbl + "</div>"
                                    End If
                                    tbl = tbl + "</div>"
                                End If

                                'patient photo
                                If dt.Rows(count)("TDC_PPHOTO") = "Y" Then
                                    tbl = tbl + "<div style='float:left;'>"
                                    If Not IsDBNull(dt.Rows(count)("PTC_PATIENTIMAGENAME")) Then
                                        tbl = tbl + "<img src='" & vHospitalSettings.WebImagePath & "/PatientPhoto/" + HttpUtility.HtmlEncode(dt.Rows(count)("PTC_PATIENTIMAGENAME").ToString()) & "' style='width:50px;' id='imgPatient'/>"

                                    Else
                                        tbl = tbl + "<img src='img/nophoto.png' style='width:50px;' id='imgPatient'/>"
                                    End If
                                    tbl = tbl + "</div>"
                                End If

                                'tokenview

                                tbl = tbl + "<div id='TokenViewDiv' style='float:left;' class='TokenViewDiv'>"
                                If dt.Rows(count)("TDC_TOKENVIEW") = "Y" Then
                                    If Not IsDBNull(dt.Rows(count)("VSN_TOKEN")) Then
                                        tbl = tbl + "<div id='divTKview' class='DispTokenID'>"
                                        tbl = tbl + dt.Rows(count)("VSN_TOKEN").ToString()
                                        tbl = tbl + "</div>"
                                        ' For each shown token VText is reset and rebuilt, so
                                        ' after the loop it carries the last shown row's text. The
                                        ' PB check below assigns VText in both of its branches, so
                                        ' the text is set whether or not TDC_TOKENSPEECH is Y. PB
                                        ' rows add the display name, e.g. "Token Number 14 Counter
                                        ' 2".
                                        VText.Value = " "
                                        If dt.Rows(count)("TDC_TOKENSPEECH") = "Y" Then
                                            VText.Value = "Token Number " & dt.Rows(count)("VSN_TOKEN").ToString()
                                        End If
                                        If dt.Rows(count)("PCC_TYPE") = "PB" Then
                                            VText.Value = "Token Number " & dt.Rows(count)("VSN_TOKEN").ToString() & " " & dt.Rows(count)("TRC_DISPLAYNAME").ToString()
                                        Else
                                            VText.Value = "Token Number " & dt.Rows(count)("VSN_TOKEN").ToString()
                                        End If
                                    End If

                                End If


                                tbl = tbl + "</div>"

                                tbl = tbl + "</div>"
                                tbl = tbl + "<div class='divTvNormal' style='height:5px;background-color:white;'></div>"

                            ElseIf shwnext = "Y" Then
                                ' When CS_CODE is null, dtnext stays empty, so the row shows no
                                ' next patients.
                                dtnext = New DataTable
                                If Not IsDBNull(dt.Rows(count)("CS_CODE")) Then
                                    ' Next tokens are fetched per row by DO_CODE and CS_CODE, so
                                    ' this layout makes one further LoadNextTokensinTV call for
                                    ' each row that has a CS_CODE.
                                    dtnext = _TVDisplaySystemBLL.LoadNextTokensinTV(Session("HoCode"), dt.Rows(count)("DO_CODE"), dt.Rows(count)("CS_CODE"), "")
                                End If

                                ' Unlike the doctor layout, every row with a serial is recorded
                                ' here, and Session("SlnoToken") is replaced with the full list so
                                ' far. Each row also overwrites needSound and PCN_SLNO.Value, so
                                ' after the loop they reflect the last row that had a serial.
                                If Not IsDBNull(dt.Rows(count)("PCN_SLNO")) Then
                                    If PCN_SLNO.Value = dt.Rows(count)("PCN_SLNO").ToString() Then
                                        needSound = False
                                    Else

                                        needSound = True
                                        PCN_SLNO.Value = dt.Rows(count)("PCN_SLNO").ToString()
                                    End If
                                    If Trim(nextslnos) <> "" Then
                                        nextslnos = nextslnos & "," & dt.Rows(count)("PCN_SLNO").ToString()
                                    Else
                                        nextslnos = nextslnos & dt.Rows(count)("PCN_SLNO").ToString()
                                    End If
                                    txtslnos.Value = nextslnos.ToString()
                                    Me.hdnCallTime.Value = dt.Rows(count)("CallTime").ToString()
                                    Session("SlnoToken") = nextslnos.ToString()
                                End If


                                tbl = tbl + "<div class='dr1main' style='overflow:hidden; margin-top: 4px;'>"

                                ' The room or counter display name heads each block in this layout
                                ' and is shown regardless of TDC_PCALLROOM.
                                tbl = tbl + "<div class='drname'>" & HttpUtility.HtmlEncode(StrConv(dt.Rows(count)("TRC_DISPLAYNAME").ToString(), VbStrConv.ProperCase)) & "</div>"

                                ' The token cell and its spoken text follow the same rule as in
                                ' the other layouts: VText is reset to a space and filled only
                                ' when TDC_TOKENSPEECH is Y.
                                If dt.Rows(count)("TDC_TOKENVIEW") = "Y" Then
                                    If Not IsDBNull(dt.Rows(count)("VSN_TOKEN")) Then

                                        tbl = tbl + "<div id='divTKview' style='' class='pnumber'>"
                                        tbl = tbl + dt.Rows(count)("VSN_TOKEN").ToString()
                                        tbl = tbl + "</div>"
                                        VText.Value = " "
                                        If dt.Rows(count)("TDC_TOKENSPEECH") = "Y" Then
                                            VText.Value = "Token Number " & dt.Rows(count)("VSN_TOKEN").ToString()
                                        End If
                                    End If
                                End If

                                'patid
                                If dt.Rows(count)("TDC_PID") = "Y" Then
                                    If Not IsDBNull(dt.Rows(count)("PT_NO")) Then
                                        tbl = tbl + "<div id='ptid' style='' class='pid'>"
                                        tbl = tbl + dt.Rows(count)("PT_NO").ToString()
                                        tbl = tbl + "</div>"

                                    End If
                                End If

                                'patName
                                tbl = tbl + "<div id='ptname' style='/*padding: 3px 245px !important;overflow:none !important;*/' class='pname'>"

                                If dt.Rows(count)("TDC_PNAME") = "Y" Then
                                    If Not IsDBNull(dt.Rows(count)("PCC_PATIENTNAME")) Then
                                        ' Names longer than 28 characters are cut to 25 characters
                                        ' plus "...", so the result is 28. For example, a
                                        ' 30-character name becomes 25 characters and an ellipsis;
                                        ' names of 26 to 28 characters are shown whole.
                                        If Len(dt.Rows(count)("PCC_PATIENTNAME").ToString()) > 28 Then
                                            tbl = tbl + HttpUtility.HtmlEncode(StrConv(Left(dt.Rows(count)("PCC_PATIENTNAME").ToString(), 25) + "...", VbStrConv.ProperCase))
                                        Else

                                            tbl = tbl + HttpUtility.HtmlEncode(StrConv(dt.Rows(count)("PCC_PATIENTNAME").ToString(), VbStrConv.ProperCase))
                                        End If
                                    End If
                                End If
                                tbl = tbl + "</div>"

                                tbl = tbl + "</div>"

                                'next

                                Dim iCounterNx As Integer = 0

                                ' The Next Patients strip is added only when LoadNextTokensinTV
                                ' returned rows. Its wrapping div is closed after the loop.
                                If dtnext.Rows.Count > 0 Then

                                    tbl = tbl + "<div style='background-color:#F0F0F0;line-height:30px;' class='next'>Next Patients</div> <div style='background-color:#F0F0F0;float:left;width: 100%;'>"

                                    For Each dr As DataRow In dtnext.Rows
                                        ' The first next patient gets the np1 block. iCounterNx
                                        ' only ever goes from 0 to 1, so every later one gets a
                                        ' right-floated np2 block.
                                        If iCounterNx = 0 Then
                                            tbl = tbl + "<div class='np1'>"
                                            iCounterNx = iCounterNx + 1
                                        Else
                                            tbl = tbl + "<div style='float:right;' class='np2'>"
                                        End If

                                        If Not IsDBNull(dr("VSN_TOKEN")) Then
                                            tbl = tbl + "<div id='divTKview' style='' class='npnumber'>"
                                            tbl = tbl + dr("VSN_TOKEN").ToString()
                                            tbl = tbl + "</div>"
                                        End If

                                        'patid
                                        If dt.Rows(count)("TDC_PID") = "Y" Then
                                            If Not IsDBNull(dr("PT_NO")) Then
                                                tbl = tbl + "<div id='ptid' style='' class='npid'>"
                                                tbl = tbl + dr("PT_NO").ToString()
                                                tbl = tbl + "</div>"

                                            End If
                                        End If

                                        tbl = tbl + "</div>"


                                    Next
                                    tbl = tbl + "</div>"
                                End If


                            Else
                                ' Serial tracking here matches the next-token layout. Each row
                                ' with a serial is appended to the list and stored in SlnoToken,
                                ' and it overwrites needSound, PCN_SLNO and hdnCallTime.
                                If Not IsDBNull(dt.Rows(count)("PCN_SLNO")) Then
                                    If PCN_SLNO.Value = dt.Rows(count)("PCN_SLNO").ToString() Then
                                        needSound = False
                                    Else

                                        needSound = True
                                        PCN_SLNO.Value = dt.Rows(count)("PCN_SLNO").ToString()
                                    End If
                                    If Trim(nextslnos) <> "" Then
                                        nextslnos = nextslnos & "," & dt.Rows(count)("PCN_SLNO").ToString()
                                    Else
                                        nextslnos = nextslnos & dt.Rows(count)("PCN_SLNO").ToString()
                                    End If
                                    txtslnos.Value = nextslnos.ToString()
                                    Me.hdnCallTime.Value = dt.Rows(count)("CallTime").ToString()
                                    Session("SlnoToken") = nextslnos.ToString()
                                End If

                                ' Column headings are built once from the first row's flags. They
                                ' follow the same order as the row cells below: photo, token, bill
                                ' number, patient number and name, then room.
                                If count = 0 Then
                                    tbl = tbl + "<div class='Headdiv' style='overflow:hidden;width:100%;'>"
                                    tbl = tbl + "<table style='width:100%'>"
                                    tbl = tbl + "<tr>"


                                    tbl = tbl + "<td class='divDisplayHead' style='width:100%'>"

                                    ' The photo column gets an empty div in the heading row; it
                                    ' has no caption.
                                    If dt.Rows(count)("TDC_PPHOTO") = "Y" Then
                                        tbl = tbl + "<div style='float:left;'>"
                                        tbl = tbl + "</div>"
                                    End If

                                    tbl = tbl + "<div id='TokenHeadView' style='float:left;' class='TokenHeadView'>"
                                    If dt.Rows(count)("TDC_TOKENVIEW") = "Y" Then
                                        ' When session hocode is WC, the token heading gets the
                                        ' divTKviewCls class. In the same case the room heading
                                        ' below reads Counter with the ptRoomCls class instead of
                                        ' Room.
                                        If (Session("hocode") IsNot Nothing) AndAlso Session("hocode").ToString() = "WC" Then
                                            tbl = tbl + "<div class='divTKviewCls' id='divTKview'>Token</div>"
                                        Else
                                            tbl = tbl + "<div id='divTKview'>Token</div>"
                                        End If
                                    End If
                                    tbl = tbl + "</div>"

                                    tbl = tbl + "<div id='BillHeadView' style='float:left;' class='BillHeadView'>"
                                    If dt.Rows(count)("Tdc_Billno") = "Y" Then
                                        tbl = tbl + "<div id='divBillview'>Bill#"
                                        tbl = tbl + "</div>"
                                    End If
                                    tbl = tbl + "</div>"

                                    tbl = tbl + "<div id='' style='float:left;' class='PatientHeadView'>"

                                    tbl = tbl + "<div id='PatientNoHeadView' style='float:left;' class='PatientNoHeadView'>"
                                    If dt.Rows(count)("TDC_PID") = "Y" Then
                                        tbl = tbl + "<div id='ptid' class='NoHead'>Patient#"
                                        tbl = tbl + "</div>"
                                    End If
                                    tbl = tbl + "</div>"

                                    tbl = tbl + "<div id='PatientHeadView' style='float:left;' class='PatientNameHeadView'>"
                                    If dt.Rows(count)("TDC_PNAME") = "Y" Then
                                        tbl = tbl + "<div id='ptname' class='NameHead'>"
                                        tbl = tbl + "Name"
                                        tbl = tbl + "</div>"
                                    End If

                                    tbl = tbl + "</div>"
                                    tbl = tbl + "</div>"


                                    'Room
                                    tbl = tbl + "<div id='RoomHeadView' style='float:left;' class='RoomHeadView'>"
                                    If dt.Rows(count)("TDC_PCALLROOM") = "Y" Then
                                        If (Session("hocode") IsNot Nothing) AndAlso Session("hocode").ToString() = "WC" Then
                                            tbl = tbl + "<div class='ptRoomCls' id='ptRoom'>Counter</div>"
                                        Else
                                            tbl = tbl + "<div id='ptRoomCls'>Room</div>"
                                        End If
                                    End If
                                    tbl = tbl + "</div>"

                                    tbl = tbl + "</td>"


                                    tbl = tbl + "</tr>"

                                    tbl = tbl + "</table>"
                                    tbl = tbl + "</div>"


                                End If
                                tbl = tbl + "<div class='MainDiv' style='overflow:hidden;'>"
                                ' Photo, token and bill wrappers are emitted for each row so the
                                ' columns stay in place. Their contents appear only when the
                                ' matching flag is Y and the value is not null.
                                If dt.Rows(count)("TDC_PPHOTO") = "Y" Then
                                    tbl = tbl + "<div style='float:left;'>"
                                    If Not IsDBNull(dt.Rows(count)("PTC_PATIENTIMAGENAME")) Then
                                        tbl = tbl + "<img src='" & vHospitalSettings.WebImagePath & "/PatientPhoto/" + HttpUtility.HtmlEncode(dt.Rows(count)("PTC_PATIENTIMAGENAME").ToString()) & "' style='width:50px;' id='imgPatient'/>"

                                    Else
                                        tbl = tbl + "<img src='img/nophoto.png' style='width:50px;' id='imgPatient'/>"
                                    End If
                                    tbl = tbl + "</div>"
                                End If

                                'tokenview

                                tbl = tbl + "<div id='TokenViewDiv' style='float:left;' class='TokenViewDiv'>"
                                If dt.Rows(count)("TDC_TOKENVIEW") = "Y" Then
                                    If Not IsDBNull(dt.Rows(count)("VSN_TOKEN")) Then
                                        ' Each token cell also carries the class DispTokenID_
                                        ' followed by the token, e.g. DispTokenID_14. The
                                        ' highlight script further down selects this class to
                                        ' blink the called token.
                                        tbl = tbl + "<div id='divTKview' class='DispTokenID DispTokenID_" + dt.Rows(count)("VSN_TOKEN").ToString() + "'>"
                                        tbl = tbl + dt.Rows(count)("VSN_TOKEN").ToString()
                                        tbl = tbl + "</div>"
                                        VText.Value = " "
                                        If dt.Rows(count)("TDC_TOKENSPEECH") = "Y" Then

                                            ' The counter name is appended to the spoken text when
                                            ' the first row, not the current one, is of type PB.
                                            ' The same first-row check below chooses COUNTERNAME
                                            ' over TRC_DISPLAYNAME for the room cell.
                                            If dt.Rows(0)("PCC_TYPE") = "PB" Then
                                                VText.Value = "Token Number " & dt.Rows(count)("VSN_TOKEN").ToString() & " " & dt.Rows(count)("COUNTERNAME").ToString()
                                            Else
                                                VText.Value = "Token Number " & dt.Rows(count)("VSN_TOKEN").ToString()
                                            End If
                                        End If
                                    End If

                                End If


                                tbl = tbl + "</div>"

                                'bill
                                tbl = tbl + "<div id='BillViewDiv' style='float:left;' class='BillViewDiv'>"
                                If dt.Rows(count)("Tdc_Billno") = "Y" Then
                                    If Not IsDBNull(dt.Rows(count)("Pcc_Billno")) Then
                                        tbl = tbl + "<div id='divBillview' class='DispBillNo'>"
                                        tbl = tbl + dt.Rows(count)("Pcc_Billno").ToString()
                                        tbl = tbl + "</div>"
                                    End If
                                End If
                                tbl = tbl + "</div>"


                                ' When any of patient number, name or gender/age is shown, a
                                ' PatientNameDiv wrapper is opened here. After the ptname div
                                ' closes, the repeated three-flag test adds an empty divptnameid
                                ' and the wrapper's closing tag, so both tests must stay
                                ' identical.
                                If dt.Rows(count)("TDC_PID") = "Y" Or dt.Rows(count)("TDC_PNAME") = "Y" Or dt.Rows(count)("TDC_PGENDERAGE") = "Y" Then
                                    tbl = tbl + "<div id='patnamediv' style='float:left;' class='PatientNameDiv'>"
                                End If
                                If dt.Rows(count)("TDC_PID") = "Y" Then
                                    If Not IsDBNull(dt.Rows(count)("PT_NO")) Then
                                        tbl = tbl + "<div id='ptid' class='DispDivPTID'>"
                                        tbl = tbl + dt.Rows(count)("PT_NO").ToString()
                                        tbl = tbl + "</div>"
                                    End If
                                End If

                                'patName
                                tbl = tbl + "<div id='ptname' class='DispDivPTName'>"

                                If dt.Rows(count)("TDC_PNAME") = "Y" Then
                                    If Not IsDBNull(dt.Rows(count)("PCC_PATIENTNAME")) Then

                                        tbl = tbl + HttpUtility.HtmlEncode(StrConv(dt.Rows(count)("PCC_PATIENTNAME").ToString(), VbStrConv.ProperCase))
                                    End If
                                End If
                                ' Gender/age sits in a span inside the name div, after the name.
                                If dt.Rows(count)("TDC_PGENDERAGE") = "Y" Then
                                    If Not IsDBNull(dt.Rows(count)("PCC_PGENDERAGE")) Then
                                        tbl = tbl + "<span id='ptAge' class='DispDivPTAge'>"
                                        tbl = tbl + HttpUtility.HtmlEncode(StrConv(dt.Rows(count)("PCC_PGENDERAGE").ToString(), VbStrConv.ProperCase))
                                        tbl = tbl + "</span>"
                                    End If

                                End If
                                tbl = tbl + "</div>"
                                If dt.Rows(count)("TDC_PID") = "Y" Or dt.Rows(count)("TDC_PNAME") = "Y" Or dt.Rows(count)("TDC_PGENDERAGE") = "Y" Then
                                    tbl = tbl + "<div id='divptnameid' style='float:left;' class='PatientNameDiv'>"
                                    tbl = tbl + "</div>"
                                    tbl = tbl + "</div>"
                                End If


                                'Room
                                tbl = tbl + "<div id='' style='float:left;' class='RoomDiv'>"
                                If dt.Rows(count)("TDC_PCALLROOM") = "Y" Then
                                    If Not IsDBNull(dt.Rows(count)("TRC_DISPLAYNAME")) Then

                                        tbl = tbl + "<div id='ptRoom' class='DispDivRoom'>"
                                        If dt.Rows(0)("PCC_TYPE") = "PB" Then
                                            tbl = tbl + HttpUtility.HtmlEncode(StrConv(dt.Rows(count)("COUNTERNAME").ToString(), VbStrConv.ProperCase))
                                        Else
                                            tbl = tbl + HttpUtility.HtmlEncode(StrConv(dt.Rows(count)("TRC_DISPLAYNAME").ToString(), VbStrConv.ProperCase))
                                        End If

                                        tbl = tbl + "</div>"
                                    End If
                                End If
                                tbl = tbl + "</div>"


                                tbl = tbl + "</div>"


                                tbl = tbl + "<div class='divTvNormal' style='height:5px;background-color:white;'></div>"

                            End If


                            ' Stops after Nooftokens rows, e.g. a limit of 3 ends the loop once
                            ' count reaches 2. With a limit of 0, or one larger than the row
                            ' count, every row is drawn.
                            If count + 1 = Nooftokens Then
                                Exit For
                            End If

                        Next
                    End If
                    If tbl <> "" Then


                        ' The hdnfontperc value is applied as a pixel size, e.g. 24 gives
                        ' font-size 24px, and the page height is then recalculated.
                        If hdnfontperc.Value <> "" Then
                            divItemSelection.Style.Add("font-size", hdnfontperc.Value & "px")
                        End If

                        _genFun.RunScript(Me, "setpageheight();", True)

                    End If
                    ' The grid's content is replaced as a whole on each refresh that has data.
                    ' When no rows come back this line is not reached, and the panel is hidden
                    ' instead.
                    divItemSelection.InnerHtml = tbl.ToString()


                    ' A called token triggers the client effects: a sound, then a spoken
                    ' announcement of the token followed by two spaces and the counter name, then
                    ' a blink and pulsate on elements whose classes end in the token joined to
                    ' sDoCode.
                    If sToken <> "" Then

                        _genFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & sToken, Nothing, "", "")

                        'After dynamic generation of html is bound, Inorder to show the pulsating effect
                        'We are into pulsating effect, highlighting effect and voice call effect to specific person in display
                        Dim jsToken As String = HttpUtility.JavaScriptStringEncode(sToken)
                        ' Token and code are JavaScript-string encoded because they are placed
                        ' inside single-quoted strings in the generated script. For example, token
                        ' 14 and code Counter3 give the selector .pulsetv14Counter3.
                        Dim jsDoCode As String = HttpUtility.JavaScriptStringEncode(sDoCode)
                        _genFun.RunScript(Me, "soundDisp();", False)
                        _genFun.RunScript(Me, "tokenvoice('" + HttpUtility.JavaScriptStringEncode(sToken + "  " + sCounterName) + "');", False)
                        _genFun.RunScript(Me, "setpageheight();", True)
                        _genFun.RunScript(Me, "$(document).find('.pulsetv" + jsToken + jsDoCode + ",.pname" + jsToken + jsDoCode + ",.pid" + jsToken + jsDoCode + ",.DispTokenID_" + jsToken + "').addClass('TokenBlink');", False)
                        _genFun.RunScript(Me, "$(document).find('.pulsetv" + jsToken + jsDoCode + ",.pname" + jsToken + jsDoCode + ",.pid" + jsToken + jsDoCode + ",.DispTokenID_" + jsToken + "').effect('pulsate','10',3000);", False)

                    End If

                    If dt.Rows(0)("TDC_PCALLROOM") = "Y" And dt.Rows(0)("TDC_PGENDERAGE") = "Y" And dt.Rows(0)("TDC_PNAME") = "Y" And dt.Rows(0)("TDC_PID") = "Y" And dt.Rows(0)("TDC_PPHOTO") = "Y" Then


                    ElseIf dt.Rows(0)("TDC_PID") = "N" Then

                    End If
                Else

                    ' With no rows, the info panel is shown and the grid is hidden by client
                    ' script; the grid markup is not rebuilt on this path.
                    _genFun.RunScript(Me, "$('#infodiv').show();$('#divItemSelection').hide();", True)
                    _genFun.RunScript(Me, "setpageheight();", True)
                End If

                '' DISPLAY UNIT
                _dt.Clear()
                ' The display unit's settings decide whether the pair of news scroller divs is
                ' shown. CInt throws for a non-numeric slno, and that lands in the Catch below.
                _dt = _TVDisplaySystemBLL.LoadDisplayUnit(Session("HoCode"), CInt(slno))
                If _dt.Rows.Count > 0 Then
                    If _dt.Rows(0)("TDC_SCROLLNEWS") = "Y" Then
                        divScroller.Visible = True
                        divScroller1.Visible = True
                    Else
                        ' Whether there is no display-unit row or scrolling is not Y, hiding also
                        ' removes the hid attribute from both scroller divs.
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

            ' Any failure is shown on the page through ShowError with the JavaScript-encoded
            ' message, and logged along with the request's raw URL. Markup built up to that point
            ' is lost unless it was already assigned to the grid.
            _genFun.RunScript(Me, "ShowError('Error','" + HttpUtility.JavaScriptStringEncode(ex.Message) + "');", False)
            _genFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub


#End Region

End Class
