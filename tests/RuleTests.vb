Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>The rules, branches and error paths that the jobs rest on.</summary>
Public Class RuleTests
    Inherits SiteTests

    ''' <summary>
    ''' A period window that contains the current moment.
    ''' </summary>
    Private Const Now As String = "now() - interval '1 day', now() + interval '1 day'"
    ''' <summary>
    ''' A period that ended a day ago, so it never contains the current moment.
    ''' </summary>
    Private Const Past As String = "now() - interval '2 days', now() - interval '1 day'"
    ''' <summary>
    ''' Spans today from midnight to 23:59, so a daily schedule with this window covers the current
    ''' time of day.
    ''' </summary>
    Private Const AllDay As String = "current_date, current_date + time '23:59'"
    ''' <summary>
    ''' An hour in the other half of the day: before noon it is 13:00 to 14:00, otherwise 01:00 to
    ''' 02:00, so it never contains the current time.
    ''' </summary>
    Private Const NotThisHour As String = "current_date + CASE WHEN localtime < '12:00' THEN time '13:00' ELSE time '01:00' END, current_date + CASE WHEN localtime < '12:00' THEN time '14:00' ELSE time '02:00' END"

    Public Sub New(ByVal fixture As SiteFixture)
        MyBase.New(fixture)
    End Sub

    ''' <summary>Schedules a text message (TT) or a video (VD); window is "start, end" in SQL.</summary>
    Private Sub Schedule(ByVal kind As String, ByVal text As String, ByVal displayIn As String, ByVal schType As String, ByVal window As String, Optional ByVal hospital As String = Nothing, Optional ByVal slno As Object = Nothing, Optional ByVal fileType As String = "F")
        ' The text is bound as @p1 to both the message and the file name columns, so one argument
        ' serves both TT and VD rows; the window is spliced into the SQL as two expressions.
        Site.Sql("INSERT INTO TV_SCHEDULE (TSC_DISPLAYTYPE, TSC_TEXTMESSAGE, TSC_FILENAME, TSC_FILETYPE, TSC_DISPLAYIN, TSC_SCHTYPE, MH_CODE, TDN_SLNO, TSD_STARTTIME, TSD_ENDTIME)" &
                 " VALUES (@p0, @p1, @p1, @p2, @p3, @p4, @p5, @p6, " & window & ")", kind, text, fileType, displayIn, schType, If(hospital, CObj(DBNull.Value)), If(slno, DBNull.Value))
    End Sub

    Private Shared Function NewsHtml(ByVal page As DisplayPage) As String
        ' Singleline lets the match span lines, and the non-greedy match stops at the first
        ' closing div; with no news block the result is an empty string.
        Return Regex.Match(page.Html, "<div id=""divData"">(.*?)</div>", RegexOptions.Singleline).Groups(1).Value
    End Function

    Private Shared Function ItemHtml(ByVal page As DisplayPage) As String
        ' The match runs from the list's opening tag to the end of that line, so it holds the
        ' whole list only if the list is written on one line.
        Return Regex.Match(page.Html, "<div id=""divItemSelection"".*?\n", RegexOptions.Singleline).Value
    End Function

    <Fact>
    Public Sub TheTvsAddressFindsOnlyItsOwnUnit()
        Unit(2, "TDC_IPADDRESS = '10.0.0.8', TDC_DISPLAYTITLE = 'Lab'")
        CallPatient(2, 5, "JOHN DOE")
        Dim page = Open("", "10.0.0.9")
        Assert.DoesNotContain("John Doe", page.Html)
        ' With no matching unit, the title div is empty and no call appears.
        Assert.Contains("<div id=""divTitle""></div>", page.Html)
    End Sub

    <Fact>
    Public Sub AVerificationCodeThatDoesNotDecryptIsShownAsAnError()
        Unit(1)
        CallPatient(1, 4, "ANN LEE")
        Dim page = Open("Slno=1&type=OP&verificationcode=not-a-code")
        Assert.DoesNotContain("Ann Lee", page.Html)
        ' A code that cannot be decrypted shows an error and no calls at all.
        Assert.Equal(1, page.ScriptCount("ShowError('Error','Failed to load from direct url');"))
    End Sub

    <Fact>
    Public Sub HeaderDurationsVideoPositionsAndFontFollowTheSettings()
        Unit(1, "tdc_showheader = 'N', TDC_SCROLLNEWS = 'Y', TDN_MSGSCROLLDURATION = 0, TDN_DOCTORSCROLLDURATION = 12, TDC_VIDEODISPLAY = 'Y', TDC_VIDEOPOS = 'TOP', TDN_VIDEOWIDTHPERC = 50, TDN_VIDEOHEIGHTPERC = 30")
        Dim page = Open("Slno=1&type=OP")
        ' The settings column is written here in lower case; the page still reads it and drops the
        ' header.
        Assert.DoesNotContain("id=""divhead""", page.Html)
        ' A message duration of 0 is treated as unset and falls back to 40000 ms, while the doctor
        ' duration of 12 gives 12000.
        Assert.Equal("40000", page.Fields("hdnnewsduration"))
        Assert.Equal("12000", page.Fields("hdndrleaveduration"))
        Assert.Contains("id=""mediaWindow"" class=""mediaWindow"" style=""height:30%;width:50%;""", page.Html)
        ' With the video at the top, the list starts below it at margin-top 30%, the video's
        ' height; no call exists yet, so the style has height:20% and no font size.
        Assert.Contains("class=""divItemSelection"" style=""Position:absolute;margin-top:30%;width:99%;height:20%;""", page.Html)
        Site.Sql("UPDATE TV_DISPLAY_UNIT SET TDC_VIDEOPOS = 'BOT'")
        ' With the video at the bottom, the list has no top margin.
        Assert.Contains("class=""divItemSelection"" style=""width:99%;height:20%;""", Open("Slno=1&type=OP").Html)
        Site.Sql("UPDATE TV_DISPLAY_UNIT SET TDC_VIDEOPOS = 'RHT', TDN_FONTSIZEPROPORTION = 30")
        CallPatient(1, 1, "A B")
        page = Open("Slno=1&type=OP")
        ' On the right, the video starts at margin-left 50%, and its width of 50 becomes 49%.
        Assert.Contains("style=""height:30%;width:49%;margin-left:50%;float:left;margin-top:1%;position:absolute;""", page.Html)
        ' The list gets the remaining 100 - 50 - 1 = 49%.
        Assert.Contains("class=""divItemSelection"" style=""width:49%;float:left;font-size:30px;""", page.Html)
        Site.Sql("UPDATE TV_DISPLAY_UNIT SET TDN_VIDEOWIDTHPERC = NULL")
        ' With no video width, the list takes 100 - 0 - 1 = 99%.
        Assert.Contains("class=""divItemSelection"" style=""width:99%;float:left;font-size:30px;""", Open("Slno=1&type=OP").Html)
        Site.Sql("UPDATE TV_DISPLAY_UNIT SET TDC_VIDEOPOS = 'LFT'")
        ' On the left with no width, the list takes 100% and starts at 0 + 1 = 1%.
        Assert.Contains("class=""divItemSelection"" style=""width:100%;margin-left:1%;float:left;font-size:30px;""", Open("Slno=1&type=OP").Html)
    End Sub

    <Fact>
    Public Sub OneLabResultGetsTheLabResultLayout()
        Unit(1)
        CallPatient(1, 8, "LAB PATIENT")
        Site.Sql("UPDATE TV_PATIENT_CALL SET PCC_TYPE = 'LR'")
        ' The lab result layout shows only when the list holds exactly one call of type 'LR'.
        Assert.Contains("<div  class='DispDivTitleForLR'>Next Lab Result Delivery</div>", Open("Slno=1&type=OP").Html)
        CallPatient(1, 9, "SECOND")
        ' This UPDATE sets both calls to 'LR', so the check below covers two lab results, which
        ' lose the special layout.
        Site.Sql("UPDATE TV_PATIENT_CALL SET PCC_TYPE = 'LR'")
        Assert.DoesNotContain("Next Lab Result Delivery", Open("Slno=1&type=OP").Html)
    End Sub

    <Fact>
    Public Sub DoctorViewListsRoomDoctorAndToken()
        Unit(1, "TDC_DOCTORVIEW = 'Y'")
        Doctor("D1", "JOHN SMITH")
        CallPatient(1, 6, "MARY JONES", room:="ROOM 3")
        Dim html = Open("Slno=1&type=OP").Html
        Assert.Contains("<td  class='divDisplayHead Roomhead'>OPD ROOM</td><td   class='divDisplayHead DoctorHead'>DOCTOR</td>", html)
        Assert.Contains("<div id='ptRoom' class='DispDivRoom'>Room 3</div></div><div id='divDocName' style='float:left;' class='PatientNameDiv'><div id='ptRoom' class='DispDivPTName'>Dr.John Smith</div>", html)
    End Sub

    <Fact>
    Public Sub NextTokenViewListsTheDoctorsWaitingPatientsInTokenOrder()
        Unit(1, "TDC_OPNEXTTOKENVIEW = 'Y'")
        CallPatient(1, 7, "NO SESSION", doctor:="D2", room:="ROOM 2")
        ' This UPDATE must run before the second CallPatient, because it clears the session of
        ' every row; at this point only token 7 has been added.
        Site.Sql("UPDATE TV_PATIENT_CALL SET CS_CODE = NULL")
        CallPatient(1, 3, "CALLED NOW")
        Site.Sql("INSERT INTO OP_VISIT (MH_CODE, DO_CODE, CS_CODE, VSN_TOKEN, PT_NO, PCC_PATIENTNAME) VALUES" &
                 " ('H1', 'D1', 'C1', 9, 'P9', 'NINE'), ('H1', 'D1', 'C1', 5, 'P5', 'FIVE'), ('H1', 'D1', 'C1', 3, 'P3', 'CALLED NOW')," &
                 " ('H1', 'D2', 'C1', 4, 'P4', 'OTHER DOCTOR'), ('H1', 'D1', 'C2', 6, 'P6', 'OTHER SESSION')")
        ' A visit from yesterday for the same doctor and session must be left out.
        Site.Sql("INSERT INTO OP_VISIT (MH_CODE, DO_CODE, CS_CODE, VSN_TOKEN, PT_NO, VSD_DATE) VALUES ('H1', 'D1', 'C1', 2, 'P2', current_date - 1)")
        Dim html = Open("Slno=1&type=OP").Html
        Assert.Contains(">Next Patients</div>", html)
        ' Only D1's visits in session C1 from today are listed, without the token being called now
        ' (3) and in ascending order, so 5 and 9 remain.
        Assert.Equal({"5", "9"}, Regex.Matches(html, "class='npnumber'>(\d+)<").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray())
        For Each layout In {"1", "2", "3"}
            ' Each format shows the next-patients panel exactly once.
            Assert.Equal(1, Regex.Matches(Open("Slno=1&type=OP&Format=" & layout).Html, ">Next Patients<").Count)
        Next
    End Sub

    <Fact>
    Public Sub TheListShowsTodaysNewestCallsUpToTheUnitsNumber()
        Unit(1, "TDN_NOTOKENS = 2")
        CallPatient(1, 1, "OLDEST")
        CallPatient(1, 2, "MIDDLE")
        CallPatient(1, 3, "NEWEST")
        CallPatient(1, 4, "YESTERDAY")
        ' Token 4 is moved to yesterday, so it is dropped even though it was called last.
        Site.Sql("UPDATE TV_PATIENT_CALL SET PCD_CALLTIME = now() - interval '1 day' WHERE VSN_TOKEN = 4")
        Dim page = Open("Slno=1&type=OP")
        Assert.Contains(">Middle<", page.Html)
        Assert.Contains(">Newest<", page.Html)
        ' TDN_NOTOKENS 2 keeps only the two newest of today's calls.
        Assert.DoesNotContain(">Oldest<", page.Html)
        Assert.DoesNotContain(">Yesterday<", page.Html)
        page.Refresh()
        ' A refresh with no new call plays no sound.
        Assert.Equal(0, page.ScriptCount("soundDisp();"))
    End Sub

    <Fact>
    Public Sub WithNoCallsTheInfoPanelShows()
        Unit(1)
        Dim page = Open("Slno=1&type=OP")
        ' With no calls, the info panel is shown and the list is hidden in one script.
        Assert.Equal(1, page.ScriptCount("$('#infodiv').show();$('#divItemSelection').hide();"))
    End Sub

    <Fact>
    Public Sub TheWcCentreHeadsItsListWithCounters()
        Site.Sql("INSERT INTO TV_DISPLAY_UNIT (TDN_SLNO, MH_CODE, TDC_IPADDRESS) VALUES (3, 'WC', '10.0.0.3')")
        Site.Sql("INSERT INTO TV_PATIENT_CALL (MH_CODE, TDN_SLNO, VSN_TOKEN, PT_NO, PCC_PATIENTNAME, TRC_DISPLAYNAME) VALUES ('WC', 3, 1, 'P1', 'A', 'ROOM 1')")
        Dim html = Open("", "10.0.0.3").Html
        ' For hospital WC, the list headers read Token and Counter.
        Assert.Contains("<div class='divTKviewCls' id='divTKview'>Token</div>", html)
        Assert.Contains("<div class='ptRoomCls' id='ptRoom'>Counter</div>", html)
    End Sub

    <Fact>
    Public Sub TheListsLeaveNoDivOpen()
        Unit(1)
        Doctor("D1", "JOHN SMITH")
        CallPatient(1, 1, "A B")
        CallPatient(1, 2, "C D")
        For Each settings In {"TDC_DOCTORVIEW = 'N'", "TDC_DOCTORVIEW = 'Y'"}
            Site.Sql("UPDATE TV_DISPLAY_UNIT SET " & settings)
            For Each query In {"Slno=1&type=OP", "Slno=1&type=OP&Format=1"}
                Dim html = ItemHtml(Open(query))
                ' Each opening div on the list's line must have a closing one, for both doctor
                ' view settings and both formats.
                Assert.Equal(Regex.Matches(html, "<div\b").Count, Regex.Matches(html, "</div>").Count)
            Next
        Next
    End Sub

    <Fact>
    Public Sub FormatTwoShowsAndAnnouncesOnlyTheRequestedDoctorsCalls()
        Unit(1)
        CallPatient(1, 3, "FIRST DOCTORS", doctor:="D1")
        CallPatient(1, 4, "SECOND DOCTORS", doctor:="D2")
        ' DoCode limits format 2 to that doctor's calls.
        Dim page = Open("Slno=1&type=OP&Format=2&DoCode=D2")
        Assert.Contains(">Second Doctors<", page.Html)
        Assert.DoesNotContain("First Doctors", page.Html)
        CallPatient(1, 5, "ANOTHER FIRST", doctor:="D1")
        page.Refresh()
        page.Refresh()
        ' A new call for another doctor leads to no sound on either refresh.
        Assert.Equal(0, page.ScriptCount("soundDisp();"))
        CallPatient(1, 13, "ANOTHER SECOND", doctor:="D2")
        page.Refresh()
        ' The new call for D2 is announced once.
        Assert.Equal(1, page.ScriptCount("tokenvoice('13"))
        page.Refresh()
        ' It is not announced again on the next refresh.
        Assert.Equal(0, page.ScriptCount("soundDisp();"))
        Assert.DoesNotContain("Another First", page.Html)
    End Sub

    <Fact>
    Public Sub MessagesShowForTheirAudienceInTheirWindow()
        Unit(2, "TDC_IPADDRESS = '10.0.0.8', TDC_SCROLLNEWS = 'Y', TDC_VIDEODISPLAY = 'Y'")
        ' AC reaches every display; P uses the window's full dates and D the window's times on
        ' each day.
        Schedule("TT", "All period now", "AC", "P", Now)
        Schedule("TT", "All period past", "AC", "P", Past)
        Schedule("TT", "All daily now", "AC", "D", AllDay)
        Schedule("TT", "All daily other hours", "AC", "D", NotThisHour)
        ' SD reaches only the display with both this hospital and this slno.
        Schedule("TT", "This display", "SD", "P", Now, "H1", 2)
        Schedule("TT", "Another display", "SD", "P", Now, "H1", 3)
        ' SC reaches every display of the given hospital.
        Schedule("TT", "This centre", "SC", "D", AllDay, "H1")
        Schedule("TT", "Another centre", "SC", "P", Now, "H9")
        Schedule("VD", "display-two.mp4", "SD", "P", Now, "H1", 2)
        Schedule("VD", "display-three.mp4", "SD", "P", Now, "H1", 3)
        Schedule("VD", "centre-nine.mp4", "SC", "P", Now, "H9")
        Dim page = Open("", "10.0.0.8")
        Dim html = NewsHtml(page)
        For Each shown In {"All period now", "All daily now", "This display", "This centre"}
            Assert.Contains(shown, html)
        Next
        For Each hidden In {"All period past", "All daily other hours", "Another display", "Another centre"}
            Assert.DoesNotContain(hidden, html)
        Next
        ' Of the three videos, only the one for this display is played.
        Assert.Contains("<source src='/PatientDocs/TVVideo/display-two.mp4' >", page.Html)
    End Sub

    <Fact>
    Public Sub ARefreshRestartsTheTickerOnlyForANewMessage()
        Unit(1, "TDC_SCROLLNEWS = 'Y'")
        Schedule("TT", "First news", "AC", "P", Now)
        Dim page = Open("Slno=1&type=OP")
        page.Refresh()
        ' A refresh with the same message does not restart the ticker.
        Assert.Equal(0, page.ScriptCount("newsTicker();"))
        Schedule("TT", "Second news", "AC", "P", Now)
        page.Refresh()
        ' A new message restarts both tickers and is sent in the page.
        Assert.Equal(1, page.ScriptCount("newsTicker();newsTicker1();"))
        Assert.Contains("Second news", page.Html)
    End Sub

    <Fact>
    Public Sub OnlyTodaysLeaveShowsAndNoneHidesTheTicker()
        Unit(1, "TDC_SCROLLNEWS = 'Y'")
        Doctor("D1", "ANNA LEE")
        Site.Sql("INSERT INTO DOCTOR_LEAVE (DO_CODE, LEAVE_DATE) VALUES ('D1', current_date - 1)")
        Dim html = Open("Slno=1&type=OP").Html
        ' Leave from yesterday does not show, and with no leave today the second ticker is left
        ' out.
        Assert.DoesNotContain("id=""divScroller1""", html)
        Assert.DoesNotContain("Anna Lee", html)
    End Sub

    <Fact>
    Public Sub LinksPlayInAnIframe()
        Unit(1, "TDC_VIDEODISPLAY = 'Y', TDC_VIDEOPOS = 'TOP', TDN_VIDEOWIDTHPERC = 50, TDN_VIDEOHEIGHTPERC = 30")
        ' File type 'L' plays the name as a link in an iframe.
        Schedule("VD", "https://video.example/embed/7?list=1", "AC", "D", AllDay, fileType:="L")
        ' A link that already has a query string gets its options appended with '&'.
        Assert.Contains("<iframe id='videot' src='https://video.example/embed/7?list=1&loop=1&autoplay=1&controls=1'", Open("Slno=1&type=OP").Html)
        Site.Sql("UPDATE TV_SCHEDULE SET TSC_FILENAME = 'https://video.example/embed/7'")
        ' A link with no query string gets them after '?'.
        Assert.Contains("<iframe id='videot' src='https://video.example/embed/7?loop=1&autoplay=1&controls=1'", Open("Slno=1&type=OP").Html)
        Site.Sql("UPDATE TV_SCHEDULE SET TSC_FILENAME = '<iframe width=""560"" src=""https://video.example/embed/8""></iframe>'")
        ' For a pasted iframe tag, only its src is used and no options are appended.
        Assert.Contains("<iframe id='videot' src='https://video.example/embed/8'", Open("Slno=1&type=OP").Html)
    End Sub

    <Fact>
    Public Sub ARefreshPicksUpANewVideo()
        Unit(1, "TDC_VIDEODISPLAY = 'Y', TDC_VIDEOPOS = 'TOP', TDN_VIDEOWIDTHPERC = 50, TDN_VIDEOHEIGHTPERC = 30")
        Schedule("VD", "old.mp4", "AC", "P", Past)
        Dim page = Open("Slno=1&type=OP")
        ' A video whose window has passed gives no media window.
        Assert.DoesNotContain("id=""mediaWindow""", page.Html)
        Schedule("VD", "new.mp4", "AC", "P", Now)
        page.Refresh()
        ' A video that starts to play is picked up on the next refresh.
        Assert.Contains("<source src='/PatientDocs/TVVideo/new.mp4' >", page.Html)
        page.Refresh()
        ' A refresh with the same video sends no media window again.
        Assert.DoesNotContain("id=""mediaWindow""", page.Html)
        Site.Sql("UPDATE TV_SCHEDULE SET TSD_ENDTIME = now() - interval '1 minute' WHERE TSC_FILENAME = 'new.mp4'")
        Schedule("VD", "later.mp4", "AC", "P", Past)
        page.Refresh()
        ' Once new.mp4 has ended and only past videos remain, a refresh no longer shows it.
        Assert.DoesNotContain("<source src='/PatientDocs/TVVideo/new.mp4' >", page.Html)
    End Sub

    <Fact>
    Public Sub ARefreshOnANewDayReloadsThePage()
        Unit(1)
        CallPatient(1, 1, "A B")
        Dim page = Open("Slno=1&type=OP")
        ' hdnCallTime holds today's date as dd/MM/yyyy in the invariant culture.
        Assert.Equal(Date.Today.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture), page.Fields("hdnCallTime"))
        page.Refresh()
        Assert.Equal(0, page.ScriptCount("reloadPage();"))
        Site.Sql("UPDATE TV_PATIENT_CALL SET PCD_CALLTIME = now() - interval '1 day'")
        ' The refresh sends yesterday's date as hdnCallTime, and the calls are moved to yesterday,
        ' so the page sees that the day has changed and asks to reload.
        page.Refresh(New Dictionary(Of String, String) From {{"hdnCallTime", Date.Today.AddDays(-1).ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)}})
        Assert.Equal(1, page.ScriptCount("reloadPage();"))
    End Sub
End Class
