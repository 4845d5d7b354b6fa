Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>Each test starts from empty tables; Unit and CallPatient add the rows a test needs.</summary>
<Collection("Site")>
Public MustInherit Class SiteTests
    ''' <summary>
    ''' Shared by every test in the "Site" collection; xUnit does not run tests of one collection in
    ''' parallel, so the Reset in the constructor cannot clear tables under another running test.
    ''' </summary>
    Protected ReadOnly Site As SiteFixture

    ''' <summary>
    ''' xUnit builds a new test class instance for each test, so this Reset runs before every test
    ''' and each test sees only the rows it inserts itself.
    ''' </summary>
    Protected Sub New(ByVal fixture As SiteFixture)
        Site = fixture
        Site.Reset()
    End Sub

    ''' <summary>Adds display unit slno of hospital H1; settings is a SET list such as "TDC_PID = 'N'".</summary>
    Protected Sub Unit(ByVal slno As Integer, Optional ByVal settings As String = "")
        ' The same slno is bound as @p0 in both statements, so the optional UPDATE touches only
        ' the row just inserted.
        Site.Sql("INSERT INTO TV_DISPLAY_UNIT (TDN_SLNO, MH_CODE) VALUES (@p0, 'H1')", slno)
        ' The settings text is spliced into the SQL as is, so it must be a valid SET list; an
        ' empty string leaves every column at its table default.
        If settings <> "" Then Site.Sql("UPDATE TV_DISPLAY_UNIT SET " & settings & " WHERE TDN_SLNO = @p0", slno)
    End Sub

    ''' <summary>
    ''' Records a call at hospital H1, session C1 and counter 'COUNTER 2'; the patient number is
    ''' built from the token, so token 12 gives "P12", which later BOOKING rows can match on.
    ''' </summary>
    Protected Sub CallPatient(ByVal slno As Integer, ByVal token As Integer, ByVal name As String, Optional ByVal doctor As String = "D1", Optional ByVal room As String = "ROOM 1")
        Site.Sql("INSERT INTO TV_PATIENT_CALL (MH_CODE, TDN_SLNO, VSN_TOKEN, DO_CODE, CS_CODE, PT_NO, PCC_PATIENTNAME, TRC_DISPLAYNAME, COUNTERNAME)" &
                 " VALUES ('H1', @p0, @p1, @p2, 'C1', @p3, @p4, @p5, 'COUNTER 2')", slno, token, doctor, "P" & token, name, room)
    End Sub

    Protected Sub Doctor(ByVal code As String, ByVal name As String)
        ' Every doctor added here gets the alias 'Dr.' and the department 'CARDIOLOGY', which
        ' later show up on the page as "Dr." and "(Cardiology)".
        Site.Sql("INSERT INTO DOCTOR (DO_CODE, DOC_NAME, SAC_ALIAS, DPC_DESC) VALUES (@p0, @p1, 'Dr.', 'CARDIOLOGY')", code, name)
    End Sub

    ''' <summary>
    ''' Pass an empty query with a client address to make the page find its unit by the address
    ''' alone, as Job02 does.
    ''' </summary>
    Protected Function Open(ByVal query As String, Optional ByVal clientAddress As String = Nothing) As DisplayPage
        Return New DisplayPage(Site, query, clientAddress)
    End Function
End Class

''' <summary>One test for each job of the page (../shared/NOTES.md), as a TV uses it.</summary>
Public Class JobTests
    Inherits SiteTests

    Public Sub New(ByVal fixture As SiteFixture)
        MyBase.New(fixture)
    End Sub

    <Fact>
    Public Sub Job01_OpensTheUnitNamedInTheUrl()
        Unit(1)
        CallPatient(1, 12, "MARY JONES", room:="ROOM 3")
        Dim page = Open("Slno=1&type=OP")
        ' Names stored in capitals come back in title case, so "MARY JONES" is expected as "Mary
        ' Jones" and "ROOM 3" as "Room 3".
        Assert.Contains("DispTokenID_12'>12</div>", page.Html)
        Assert.Contains(">Mary Jones<", page.Html)
        Assert.Contains(">Room 3<", page.Html)
    End Sub

    <Fact>
    Public Sub Job02_OpensTheUnitRegisteredForTheTvsAddress()
        ' No Slno is given in the query, so the page can find unit 2 only through its stored IP
        ' address.
        Unit(2, "TDC_IPADDRESS = '10.0.0.7', TDC_DISPLAYTITLE = 'Lab counter'")
        CallPatient(2, 5, "JOHN DOE")
        Dim page = Open("", "10.0.0.7")
        Assert.Contains(">Lab counter</div>", page.Html)
        Assert.Contains(">John Doe<", page.Html)
    End Sub

    <Fact>
    Public Sub Job03_VerificationCodeOpensThatHospitalsDisplay()
        ' The unit and the call are added by hand so that they belong to hospital H2 instead of
        ' the H1 that Unit and CallPatient always use.
        Site.Sql("INSERT INTO TV_DISPLAY_UNIT (TDN_SLNO, MH_CODE) VALUES (1, 'H2')")
        Site.Sql("INSERT INTO TV_PATIENT_CALL (MH_CODE, TDN_SLNO, VSN_TOKEN, PT_NO, PCC_PATIENTNAME) VALUES ('H2', 1, 4, 'P4', 'ANN LEE')")
        ' The two codes differ only in their last segment, and only the one ending in the unit's
        ' hospital code shows the call; EscapeDataString is needed because Base64 output can
        ' contain '+', '/' and '='.
        Assert.Contains(">Ann Lee<", Open("Slno=1&type=OP&verificationcode=" & Uri.EscapeDataString(VerificationCode("ADM1-20261216-H2"))).Html)
        Assert.DoesNotContain("Ann Lee", Open("Slno=1&type=OP&verificationcode=" & Uri.EscapeDataString(VerificationCode("ADM1-20261216-H1"))).Html)
    End Sub

    ''' <summary>A code as another part of the hospital system makes it, with the site's key.</summary>
    Friend Function VerificationCode(ByVal plainText As String) As String
        ' Reads the key straight from the site's Web.config with a regex, so the test always
        ' encrypts with whatever key the site is configured with.
        Dim key As String = Regex.Match(IO.File.ReadAllText(IO.Path.Combine(Site.Root, "src", "Web.config")), "key=""DecryptKeyA"" value=""([^""]*)""").Groups(1).Value
        Using aes As Aes = Aes.Create(), sha As SHA256 = SHA256.Create()
            ' SHA-256 always yields 32 bytes, so the AES key is 256 bits whatever the length of
            ' the configured text.
            aes.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(key))
            ' A fresh random IV is made for each call, so the same plain text encrypts to a
            ' different code every time.
            aes.GenerateIV()
            Dim plain() As Byte = Encoding.UTF8.GetBytes(plainText)
            Dim cipher() As Byte = aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)
            ' The IV comes first and the cipher text after it, all as one Base64 string, so
            ' whoever decrypts the code must split off the first 16 bytes as the IV.
            Return Convert.ToBase64String(aes.IV.Concat(cipher).ToArray())
        End Using
    End Function

    <Fact>
    Public Sub Job04_LayoutFollowsTheUnitsSettings()
        Unit(1, "TDC_DISPLAYTITLE = 'OP Block A', TDC_SCROLLNEWS = 'Y', TDN_MSGSCROLLDURATION = 25, TDC_VIDEODISPLAY = 'Y', TDC_VIDEOPOS = 'LFT', TDN_VIDEOWIDTHPERC = 30, TDN_VIDEOHEIGHTPERC = 40, TDN_FONTSIZEPROPORTION = 24")
        CallPatient(1, 1, "A B")
        Dim page = Open("Slno=1&type=OP")
        Assert.Contains("<div id=""divTitle"">OP Block A</div>", page.Html)
        ' The news duration is stored in seconds and sent in milliseconds: 25 becomes "25000".
        Assert.Equal("25000", page.Fields("hdnnewsduration"))
        ' TDN_DOCTORSCROLLDURATION is not set here, and the doctor ticker falls back to 40000 ms.
        Assert.Equal("40000", page.Fields("hdndrleaveduration"))
        ' With the video on the left and height 40, the media window has a top margin of -39%, one
        ' less than the height.
        Assert.Contains("id=""mediaWindow"" class=""mediaWindow"" style=""height:40%;width:30%;margin-left:1%;float:left;margin-top:-39%;""", page.Html)
        ' The list takes the width the video leaves, 100 - 30 = 70%, and starts at 30 + 1 = 31%;
        ' TDN_FONTSIZEPROPORTION 24 becomes 24px.
        Assert.Contains("id=""divItemSelection"" class=""divItemSelection"" style=""width:70%;margin-left:31%;float:left;font-size:24px;""", page.Html)
    End Sub

    <Fact>
    Public Sub Job05_DefaultFormatListsTheCallsWithBillNumbersAndCounters()
        Unit(1, "TDC_BILLNO = 'Y'")
        CallPatient(1, 7, "FIRST PATIENT")
        ' The bill number shows only when the unit has TDC_BILLNO 'Y' and the call's type is 'PB'.
        Site.Sql("UPDATE TV_PATIENT_CALL SET PCC_TYPE = 'PB', PCC_BILLNO = 'B-77'")
        Dim page = Open("Slno=1&type=OP")
        Assert.Contains("<div id='divBillview'>Bill#</div>", page.Html)
        Assert.Contains("<div id='divBillview' class='DispBillNo'>B-77</div>", page.Html)
        ' The room column in this format shows the counter name, title cased, not the room name.
        Assert.Contains("<div id='ptRoom' class='DispDivRoom'>Counter 2</div>", page.Html)
        ' Because the unit has a call, the info panel is hidden once.
        Assert.Equal(1, page.ScriptCount("$('#infodiv').hide();"))
    End Sub

    <Fact>
    Public Sub Job06_FormatOneShowsTheCallsWithTheirDoctors()
        Unit(1, "TDC_DOCTORVIEW = 'Y'")
        Doctor("D1", "JOHN SMITH")
        CallPatient(1, 3, "MARY JONES")
        Dim page = Open("Slno=1&type=OP&Format=1")
        Assert.Contains("<td   class='roomdisp DoctorHead'>DOCTOR</td>", page.Html)
        ' The pulse class joins the token and the doctor code, here 3 and D1.
        Assert.Contains("class='DispTokenID pulsetv3D1'>3</div>", page.Html)
        Assert.Contains("Dr.John Smith", page.Html)
    End Sub

    <Fact>
    Public Sub Job07_FormatTwoPrefixesBookedAndWalkInTokens()
        Unit(1, "TDC_OPNEXTTOKENVIEW = 'Y'")
        CallPatient(1, 3, "BOOKED PATIENT")
        CallPatient(1, 4, "WALK IN", doctor:="D2")
        ' P3 is booked with its own doctor today and so gets "A"; P4's booking is from yesterday,
        ' so it counts as a walk-in and gets "W".
        Site.Sql("INSERT INTO BOOKING (PT_NO, DO_CODE, BK_DATE) VALUES ('P3', 'D1', current_date), ('P4', 'D2', current_date - 1)")
        Dim page = Open("Slno=1&type=OP&Format=2")
        Assert.Contains("pulsetv3D1'>A3</div>", page.Html)
        Assert.Contains("pulsetv4D2'>W4</div>", page.Html)
    End Sub

    <Fact>
    Public Sub Job08_FormatThreeShowsTheDoctorOfEachCall()
        Unit(1, "TDC_OPNEXTTOKENVIEW = 'Y', TDC_DOCTORVIEW = 'Y'")
        Doctor("D1", "JOHN SMITH")
        CallPatient(1, 9, "MARY JONES")
        Dim page = Open("Slno=1&type=OP&Format=3")
        Assert.Contains("<div id='ptRoom' class='DispDivPTName'>Dr. John Smith</div>", page.Html)
        ' No BOOKING row exists, so token 9 is shown as a walk-in.
        Assert.Contains("pulsetv9D1'>W9</div>", page.Html)
    End Sub

    <Fact>
    Public Sub Job09_ReceptionShowsTokensNewestFirstAndAnnouncesChanges()
        Unit(1, "TDC_SCROLLNEWS = 'N'")
        Site.Sql("INSERT INTO TOKEN_CALL (MH_CODE, TDN_SLNO, TTN_TOKEN, TOKENNUMBER, ROOMNAME, TTD_CALLTIME) VALUES" &
                 " ('H1', 1, 'A - 101', 101, 'ROOM ONE', now() - interval '2 minutes'), ('H1', 1, 'A - 102', 102, 'ROOM TWO', now() - interval '1 minute')")
        Dim page = Open("Slno=1&type=OPR")
        ' Token 102 was called a minute after 101, so it must come earlier in the markup.
        Assert.True(page.Html.IndexOf(">102<") < page.Html.IndexOf(">101<"))
        Assert.Equal(1, page.ScriptCount("tokenvoice('102 ROOM TWO');"))
        page.Refresh()
        ' A refresh with no new or repeated call announces nothing.
        Assert.Equal(0, page.ScriptCount("tokenvoice("))
        ' A second call of token 101 raises NOOFCALLS and moves its call time to now, which counts
        ' as a change.
        Site.Sql("UPDATE TOKEN_CALL SET NOOFCALLS = 2, TTD_CALLTIME = now() WHERE TOKENNUMBER = 101")
        page.Refresh()
        Assert.Equal(1, page.ScriptCount("tokenvoice('101 ROOM ONE');"))
        Assert.Equal(1, page.ScriptCount("$('#clsOPTokenDetails101').addClass('TokenBlink');"))
        Assert.Contains("<div id='clsOPTokenDetails101'", page.Html)
    End Sub

    <Fact>
    Public Sub Job10_NewsTickerShowsTheMessagesScheduledNow()
        Unit(1, "TDC_SCROLLNEWS = 'Y'")
        Site.Sql("INSERT INTO TV_SCHEDULE (TSC_DISPLAYTYPE, TSC_TEXTMESSAGE, TSC_DISPLAYIN, TSC_SCHTYPE, TSD_STARTTIME, TSD_ENDTIME)" &
                 " VALUES ('TT', 'Clinic closes at noon & opens at two', 'AC', 'P', now() - interval '1 day', now() + interval '1 day')")
        Dim page = Open("Slno=1&type=OP")
        Assert.Contains("Clinic closes at noon &amp; opens at two", page.Html)
        ' The ampersand must be HTML-encoded; the raw form must not appear anywhere on the page.
        Assert.DoesNotContain("noon & opens", page.Html)
        Assert.Equal(1, page.ScriptCount("newsTicker();newsTicker1();"))
    End Sub

    <Fact>
    Public Sub Job11_DoctorsOnLeaveTodayScrollInTheSecondTicker()
        Unit(1, "TDC_SCROLLNEWS = 'Y', TDN_DOCTORSCROLLDURATION = 30")
        Doctor("D1", "ANNA LEE")
        Site.Sql("INSERT INTO DOCTOR (DO_CODE, DOC_NAME, SAC_ALIAS) VALUES ('D2', 'BOB RAY', 'Dr.')")
        Site.Sql("INSERT INTO DOCTOR_LEAVE (DO_CODE, LEAVE_DATE) VALUES ('D1', current_date), ('D2', current_date)")
        Dim page = Open("Slno=1&type=OP")
        Assert.Contains("Dr.Anna Lee(Cardiology)     is on leave today", page.Html)
        ' A doctor with no department still gets the parentheses, left empty.
        Assert.Contains("Dr.Bob Ray()     is on leave today", page.Html)
        ' The duration of 30 seconds is passed to the second ticker as 30000 ms.
        Assert.Equal(1, page.ScriptCount("$('#divScroller1').newsTicker({ base: {time: 30000 } });"))
    End Sub

    <Fact>
    Public Sub Job12_VideoWindowPlaysTheScheduledFile()
        Unit(1, "TDC_VIDEODISPLAY = 'Y', TDC_VIDEOPOS = 'TOP', TDN_VIDEOWIDTHPERC = 50, TDN_VIDEOHEIGHTPERC = 30")
        Site.Sql("INSERT INTO TV_SCHEDULE (TSC_DISPLAYTYPE, TSC_FILENAME, TSC_FILETYPE, TSC_DISPLAYIN, TSC_SCHTYPE, TSD_STARTTIME, TSD_ENDTIME)" &
                 " VALUES ('VD', 'welcome.mp4', 'F', 'AC', 'P', now() - interval '1 day', now() + interval '1 day')")
        Dim page = Open("Slno=1&type=OP")
        ' A plain file name (file type 'F') is served from the /PatientDocs/TVVideo/ folder.
        Assert.Contains("<video id='videot'  controls autoplay loop> <source src='/PatientDocs/TVVideo/welcome.mp4' >", page.Html)
    End Sub

    <Fact>
    Public Sub Job13_RefreshShowsAndAnnouncesANewCallOnce()
        Unit(1)
        CallPatient(1, 1, "FIRST PATIENT")
        Dim page = Open("Slno=1&type=OP")
        ' The calls already present on the first load are not announced.
        Assert.Equal(0, page.ScriptCount("soundDisp();"))
        CallPatient(1, 2, "SECOND PATIENT", room:="ROOM 5")
        page.Refresh()
        Assert.Contains(">Second Patient<", page.Html)
        Assert.Equal(1, page.ScriptCount("soundDisp();"))
        ' The spoken text here is the token followed by two spaces; the room name is not part of
        ' it.
        Assert.Equal(1, page.ScriptCount("tokenvoice('2  ');"))
        Assert.Equal(1, page.ScriptCount(".DispTokenID_2').addClass('TokenBlink');"))
        page.Refresh()
        Assert.Contains(">Second Patient<", page.Html)
        ' Once a call has been announced, the next refresh does not announce it again.
        Assert.Equal(0, page.ScriptCount("soundDisp();"))
        Assert.Equal(0, page.ScriptCount("tokenvoice("))
    End Sub

    <Fact>
    Public Sub Job14_ABadUnitNumberIsShownAndLogged()
        Dim page = Open("Slno=abc&type=OP")
        Assert.Equal(1, page.ScriptCount("ShowError('Error','Conversion from string \""abc\"" to type \u0027Integer\u0027 is not valid.');"))
        ' The item list is still rendered after the error, so the page layout survives a bad unit
        ' number.
        Assert.Contains("id=""divItemSelection""", page.Html)
        Assert.Contains("Method : fillGrid , Exception: Conversion from string ""abc""", Site.LogText())
    End Sub
End Class
