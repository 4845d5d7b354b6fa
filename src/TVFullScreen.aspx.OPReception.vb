' Builds the token board for the outpatient-reception screen of a full-screen TV display, and
' fires client-side sound, speech and highlight scripts when the set of calls changes.
' fillgridOPRecp loads the display unit's settings and current calls for the session's HoCode and
' Slno. It sorts the calls newest first and joins one HTML panel per call, up to TDN_NOTOKENS. A
' string of tokens and call counts is checked against the value saved in prvNRToken on the last
' run, so the announcement plays only when that string changes. Flags equal to "Y" in the unit's
' settings turn on the token view, speech, room name and news scroller.
Imports Cylaza.Mediware.CAS.Domain

Partial Public Class DisplaySystem_TVFullScreen
    Inherits System.Web.UI.Page


#Region " OP Reception "

    ''' <summary>
    ''' Writes the panels into divItemSelection. Without a display unit row nothing is touched; a
    ''' unit with no calls leaves sTable empty, which clears the board.
    ''' </summary>
    Private Sub fillgridOPRecp()

        Dim sTable As String = ""
        Dim index As Integer = 0
        Dim slno As String
        Dim dtDisplayUnit As DataTable = New DataTable

        Dim shownCalls As String = ""
        Dim Token, roomname As String
        slno = Session("Slno")
        Token = ""
        roomname = ""
        dtDisplayUnit = _TVDisplayBll.LoadDisplayUnit(Session("HoCode"), CInt(slno))
        Dim tvresult As DataTable = _TVDisplayBll.GetOPCallsDisplay(Session("HoCode"), slno)

        If dtDisplayUnit.Rows.Count > 0 Then
            If tvresult.Rows.Count > 0 Then

                Dim Nooftokens As Integer = 0
                ' A null or zero limit leaves Nooftokens at 0, so index + 1 never matches and
                ' every call gets a panel.
                If Not IsDBNull(dtDisplayUnit.Rows(0)("TDN_NOTOKENS")) Then
                    Nooftokens = CInt(dtDisplayUnit.Rows(0)("TDN_NOTOKENS"))
                End If


                ' The empty filter only sorts, putting the latest call in row 0. The Rows.Count
                ' check above means CopyToDataTable always gets rows here.
                tvresult = tvresult.Select("", "TTD_CALLTIME DESC").CopyToDataTable

                Dim tokenGenerateType As String = _genFun.GetConfiguration("QMSTokenGenerateType")

                For index = 0 To tvresult.Rows.Count - 1

                    ' Types "S" and "SVI" show TokenNumber; any other type shows TTN_TOKEN without
                    ' hyphens and spaces, so "A-12 " becomes "A12" and can form part of an element
                    ' id.
                    If tokenGenerateType = "S" Or tokenGenerateType = "SVI" Then
                        Token = tvresult.Rows(index)("TokenNumber").ToString()
                    Else
                        Token = tvresult.Rows(index)("TTN_TOKEN").ToString.Replace("-", "").Replace(" ", "")
                    End If


                    ' Joins each shown row's raw token with its call count. A repeat call raises
                    ' NoOfcalls and changes this string even when the tokens stay the same.
                    shownCalls = shownCalls & tvresult.Rows(index)("TTN_TOKEN") & tvresult.Rows(index)("NoOfcalls")


                    If (dtDisplayUnit.Rows(0)("TDC_TOKENVIEW") = "Y") Then

                        ' The id suffix matches the one that the blink scripts build from
                        ' scrolltokenid.
                        sTable = sTable + "<div id='clsOPTokenDetails" + System.Web.HttpUtility.HtmlEncode(Token) + "' class='MainDiv OPMainDiv changeHeightOP' >"

                        sTable = sTable + "<div  id='TokenViewDiv'  style='float:left;' class='TokenViewDiv TokenViewOP'>"

                        If Not IsDBNull(tvresult.Rows(index)("TTN_TOKEN")) Then
                            sTable = sTable + "<div  id='divTKview' class='DispTokenID changesizeOP'>"
                            sTable = sTable + System.Web.HttpUtility.HtmlEncode(Token)
                            sTable = sTable + "</div>"
                            ' The single space is not "", so the digit loop puts a separator
                            ' before the first digit too. Token "123" becomes "  1 2 3", and the
                            ' result is "Token Number   1 2 3". Digits are read one by one, while
                            ' tokens of one or two characters are read whole.
                            VText.Value = " "
                            'speak content


                            If (dtDisplayUnit.Rows(0)("TDC_TOKENSPEECH") = "Y") Then
                                If tokenGenerateType = "S" Then
                                    Token = tvresult.Rows(index)("TokenNumber").ToString()
                                    If Token.Length > 2 Then
                                        For digit As Integer = 0 To Token.Length - 1
                                            If VText.Value <> "" Then
                                                VText.Value = VText.Value + " "
                                            End If
                                            VText.Value = VText.Value & Token.Substring(digit, 1)
                                        Next
                                        VText.Value = "Token Number " & VText.Value
                                    Else
                                        VText.Value = "Token Number " & Token
                                    End If


                                Else
                                    VText.Value = "Token Number " & Token
                                End If

                                ' The room comes from row 0, the latest call, not from the current
                                ' row, so the spoken room always belongs to the newest token.
                                roomname = tvresult.Rows(0)("ROOMNAME").ToString()
                            End If
                        End If

                        sTable = sTable + "</div>"

                        sTable = sTable + "<div id='' style='float:left;' class='RoomDiv ChangeRoomOP'>"
                        If dtDisplayUnit.Rows(0)("TDC_PCALLROOM") = "Y" Then
                            If Not IsDBNull(tvresult.Rows(index)("ROOMNAME")) Then
                                sTable = sTable + "<div id='ptRoom' class='DispDivRoom changesizeOP'>"
                                sTable = sTable + System.Web.HttpUtility.HtmlEncode(StrConv(tvresult.Rows(index)("ROOMNAME").ToString(), VbStrConv.ProperCase))
                                sTable = sTable + "</div>"

                            End If
                        End If

                        sTable = sTable + "</div>"
                        sTable = sTable + "</div>"

                    End If

                    If sTable <> "" Then
                        If hdnfontperc.Value <> "" Then
                            Dim fontSize As Decimal
                            ' Parsing with the invariant culture turns "18.5" into "18.5px"
                            ' whatever the server locale; a value that fails to parse leaves the
                            ' font size unchanged.
                            If Decimal.TryParse(hdnfontperc.Value, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, fontSize) Then
                                divItemSelection.Style.Add("font-size", fontSize.ToString(System.Globalization.CultureInfo.InvariantCulture) + "px")
                            End If
                        End If
                        _genFun.RunScript(Me, "setpageheight();", True)
                    End If


                    ' Stops after Nooftokens panels, so no clearing div follows the last one.
                    If index + 1 = Nooftokens Then
                        Exit For
                    End If
                    sTable = sTable + "  <div class='clear' ></div>"


                Next

                Dim scrolltokenid As String = ""

                ' Derived the same way as Token, but for the newest row, so it names the first
                ' panel's id.
                If tokenGenerateType = "S" Or tokenGenerateType = "SVI" Then
                    scrolltokenid = tvresult.Rows(0)("TokenNumber").ToString()
                Else
                    scrolltokenid = tvresult.Rows(0)("TTN_TOKEN").ToString.Replace("-", "").Replace(" ", "")
                End If

                ' Unchanged calls across refreshes give the same string, so sound and blinking are
                ' not replayed.
                If shownCalls <> prvNRToken.Value Then
                    Dim jsTokenId As String = System.Web.HttpUtility.JavaScriptStringEncode(scrolltokenid)
                    Dim jsRoomName As String = System.Web.HttpUtility.JavaScriptStringEncode(roomname)
                    ' Type "OPR" speaks the token and the room; other types put "Counter" before
                    ' the room.
                    If Session("type") = "OPR" Then
                        _genFun.RunScript(Me, "soundDisp();tokenvoice('" & jsTokenId & " " & jsRoomName & "');", False)
                    Else
                        _genFun.RunScript(Me, "soundDisp();tokenvoice('" & jsTokenId & "  Counter " & jsRoomName & "');", False)
                    End If
                    _genFun.RunScript(Me, "setpageheight();", True)
                    _genFun.RunScript(Me, "$('#clsOPTokenDetails" + jsTokenId + "').addClass('TokenBlink');", False)
                    _genFun.RunScript(Me, "$('#clsOPTokenDetails" + jsTokenId + "').effect('pulsate','10',3000);", False)
                    prvNRToken.Value = shownCalls
                End If
                '==========Blink code ends here=======



            End If

            ' Runs even with no calls, so an empty sTable blanks the board.
            divItemSelection.InnerHtml = sTable

            If dtDisplayUnit.Rows(0)("TDC_SCROLLNEWS") = "Y" Then
                divScroller.Visible = True
                divScroller1.Visible = True
            Else
                divScroller.Visible = False
                divScroller1.Visible = False
                ' The "hid" attribute is removed only when the scroller is hidden.
                divScroller1.Attributes.Remove("hid")
                divScroller.Attributes.Remove("hid")
            End If
        End If

    End Sub


#End Region

End Class
