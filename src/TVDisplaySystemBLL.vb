Imports System.Configuration
Imports Npgsql

Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' Reads the TV display's data from the database named by the "TVDisplay" connection string
    ''' (schema.sql). Every method returns a DataTable whose columns carry the names the page reads.
    ''' A display unit number is compared as text, so one that is not a number finds nothing, and
    ''' an empty hospital code does not narrow the search.
    ''' </summary>
    Public Class TVDisplaySystemBLL

        Friend Shared Function GetData(ByVal sql As String, ByVal ParamArray parameters() As Object) As DataTable
            Dim result As New DataTable
            Using connection As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("TVDisplay").ConnectionString)
                Using command As New NpgsqlCommand(sql, connection)
                    For i As Integer = 0 To parameters.Length - 1 Step 2
                        command.Parameters.AddWithValue(CStr(parameters(i)), parameters(i + 1))
                    Next
                    Using adapter As New NpgsqlDataAdapter(command)
                        adapter.Fill(result)
                    End Using
                End Using
            End Using
            Return result
        End Function

        Public Function GetDISPDetails(ByVal ipAddress As String) As DataTable
            Return GetData("SELECT TDN_SLNO, MH_CODE, TDC_TYPE FROM TV_DISPLAY_UNIT WHERE TDC_IPADDRESS = @ip", "ip", If(ipAddress, ""))
        End Function

        Public Function LoadDisplayUnit(ByVal hoCode As String, ByVal slno As String) As DataTable
            Return GetData("SELECT * FROM TV_DISPLAY_UNIT WHERE TDN_SLNO::text = @slno AND (@ho = '' OR MH_CODE = @ho)", "slno", If(slno, ""), "ho", If(hoCode, ""))
        End Function

        ''' <summary>
        ''' Today's calls on the unit, newest first, at most TDN_NOTOKENS of them (all when it is
        ''' null or 0), less those whose PCN_SLNO is in the comma list selectedSlnos.
        ''' </summary>
        Public Function LoadTokensinTV(ByVal hoCode As String, ByVal slno As String, ByVal selectedSlnos As String, ByVal doCode As String) As DataTable
            Return GetData("SELECT * FROM (SELECT c.PCN_SLNO, c.VSN_TOKEN, c.DO_CODE, c.CS_CODE, c.PT_NO, c.PCC_PATIENTNAME, c.PCC_PGENDERAGE, c.PCC_TYPE," &
                " c.PTC_PATIENTIMAGENAME, c.TRC_DISPLAYNAME, d.DOC_NAME, c.COUNTERNAME, c.PCC_BILLNO, to_char(c.PCD_CALLTIME, 'DD/MM/YYYY') AS CALLTIME," &
                " u.TDN_NOTOKENS, u.TDC_TOKENVIEW, u.TDC_TOKENSPEECH, u.TDC_PID, u.TDC_PNAME, u.TDC_PGENDERAGE, u.TDC_PPHOTO, u.TDC_PCALLROOM," &
                " u.TDC_BILLNO, u.TDC_DOCTORVIEW, u.TDC_OPNEXTTOKENVIEW" &
                " FROM TV_PATIENT_CALL c JOIN TV_DISPLAY_UNIT u ON u.TDN_SLNO = c.TDN_SLNO LEFT JOIN DOCTOR d ON d.DO_CODE = c.DO_CODE" &
                " WHERE c.TDN_SLNO::text = @slno AND (@ho = '' OR c.MH_CODE = @ho) AND (@do = '' OR c.DO_CODE = @do) AND c.PCD_CALLTIME::date = current_date" &
                " ORDER BY c.PCN_SLNO DESC LIMIT (SELECT NULLIF(GREATEST(TDN_NOTOKENS, 0), 0) FROM TV_DISPLAY_UNIT WHERE TDN_SLNO::text = @slno)) calls" &
                " WHERE NOT PCN_SLNO::text = ANY(@shown)",
                "slno", If(slno, ""), "ho", If(hoCode, ""), "do", If(doCode, ""), "shown", If(selectedSlnos, "").Split(","c))
        End Function

        ''' <summary>
        ''' The patients of that doctor and session still waiting today (no call made for them),
        ''' in token order, without ptNo.
        ''' </summary>
        Public Function LoadNextTokensinTV(ByVal hoCode As String, ByVal doCode As String, ByVal csCode As String, ByVal ptNo As String) As DataTable
            Return GetData("SELECT v.VSN_TOKEN, v.PT_NO, v.PCC_PATIENTNAME, d.DOC_NAME FROM OP_VISIT v LEFT JOIN DOCTOR d ON d.DO_CODE = v.DO_CODE" &
                " WHERE (@ho = '' OR v.MH_CODE = @ho) AND v.DO_CODE = @do AND v.CS_CODE = @cs AND v.PT_NO <> @pt AND v.VSD_DATE = current_date" &
                " AND NOT EXISTS (SELECT 1 FROM TV_PATIENT_CALL c WHERE c.PT_NO = v.PT_NO AND c.DO_CODE = v.DO_CODE AND c.PCD_CALLTIME::date = v.VSD_DATE)" &
                " ORDER BY v.VSN_TOKEN",
                "ho", If(hoCode, ""), "do", If(doCode, ""), "cs", If(csCode, ""), "pt", If(ptNo, ""))
        End Function

        Public Function LoadBkslno(ByVal ptNo As String, ByVal doCode As String, ByVal bookingDate As Date) As DataTable
            Return GetData("SELECT BK_SLNO FROM BOOKING WHERE PT_NO = @pt AND DO_CODE = @do AND BK_DATE = @day::date", "pt", If(ptNo, ""), "do", If(doCode, ""), "day", bookingDate)
        End Function

        Public Function GetOPCallsDisplay(ByVal hoCode As String, ByVal slno As String) As DataTable
            Return GetData("SELECT TTN_TOKEN, TOKENNUMBER AS ""TokenNumber"", NOOFCALLS AS ""NoOfcalls"", TTD_CALLTIME, ROOMNAME FROM TOKEN_CALL" &
                " WHERE TDN_SLNO::text = @slno AND (@ho = '' OR MH_CODE = @ho) AND TTD_CALLTIME::date = current_date",
                "slno", If(slno, ""), "ho", If(hoCode, ""))
        End Function

        ''' <summary>The scheduled text messages whose text is not in the comma list shownMessages.</summary>
        Public Function LoadTVMessages(ByVal shownMessages As String) As DataTable
            Return GetData("SELECT TSC_DISPLAYTYPE, TSC_TEXTMESSAGE, TSC_DISPLAYIN, TSC_SCHTYPE, TSD_STARTTIME, TSD_ENDTIME, MH_CODE, TDN_SLNO FROM TV_SCHEDULE" &
                " WHERE TSC_DISPLAYTYPE = 'TT' AND NOT COALESCE(TSC_TEXTMESSAGE, '') = ANY(@shown) ORDER BY TSC_SLNO",
                "shown", If(shownMessages, "").Split(","c))
        End Function

        ''' <summary>The scheduled videos whose file is not in the comma list shownFiles, with the unit's video position.</summary>
        Public Function LoadTVMessagesVideo(ByVal shownFiles As String, ByVal slno As String) As DataTable
            Return GetData("SELECT s.TSC_FILENAME, s.TSC_FILETYPE, s.TSC_DISPLAYIN, s.TSC_SCHTYPE, s.TSD_STARTTIME, s.TSD_ENDTIME, s.MH_CODE, s.TDN_SLNO, u.TDC_VIDEOPOS" &
                " FROM TV_SCHEDULE s LEFT JOIN TV_DISPLAY_UNIT u ON u.TDN_SLNO::text = @slno" &
                " WHERE s.TSC_DISPLAYTYPE = 'VD' AND NOT COALESCE(s.TSC_FILENAME, '') = ANY(@shown) ORDER BY s.TSC_SLNO",
                "slno", If(slno, ""), "shown", If(shownFiles, "").Split(","c))
        End Function

        Public Function LoadDrLeave(ByVal leaveDate As Date) As DataTable
            Return GetData("SELECT d.DOC_NAME, d.SAC_ALIAS, COALESCE(d.DPC_DESC, '') AS dpc_desc FROM DOCTOR_LEAVE l JOIN DOCTOR d ON d.DO_CODE = l.DO_CODE" &
                " WHERE l.LEAVE_DATE = @day::date ORDER BY d.DOC_NAME", "day", leaveDate)
        End Function

    End Class

End Namespace
