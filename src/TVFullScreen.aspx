<%@ Page Language="C#" AutoEventWireup="false" Inherits="DisplaySystem_TVFullScreen" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Queue display</title>
    <link rel="icon" href="data:," />
    <style type="text/css">
        html, body { margin: 0; height: 100%; background: #fff; font-family: Arial, sans-serif; overflow: hidden; }
        .divhead { background: #1f4e79; color: #fff; font-size: 2em; text-align: center; padding: 0.3em; }
        .divItemSelection { overflow: hidden; font-size: 24px; }
        .MainDiv, .dr1main { overflow: hidden; border-bottom: 1px solid #ddd; }
        .TokenViewDiv, .BillViewDiv, .PatientNameDiv, .RoomDiv { padding: 0.2em 0.5em; }
        .DispTokenID, .pnumber, .DispTokenIDForLR { font-weight: bold; color: #1f4e79; }
        .Headdiv { background: #ddd; font-weight: bold; }
        .TokenBlink { background: #ffd700; }
        .infodiv { font-size: 2em; text-align: center; padding: 2em; }
        .mediaWindow video, .mediaWindow iframe { width: 100%; height: 100%; }
        .divScroller, .divScroller1 { position: fixed; left: 0; right: 0; background: #1f4e79; color: #fff; font-size: 1.5em; padding: 0.2em 0; }
        .divScrollerbottom { bottom: 0; }
        .divScrollertop { bottom: 2em; }
        .divScroller1 { bottom: 0; background: #7f1f1f; }
        .scrollbulletin { vertical-align: middle; }
        #btnFullscreen { position: fixed; top: 0; right: 0; opacity: 0.2; }
        #divError { position: fixed; top: 3em; left: 10%; right: 10%; background: #c00; color: #fff; padding: 1em; z-index: 10; }
    </style>
    <script type="text/javascript" src="lib/jquery.min.js"></script>
    <script type="text/javascript" src="lib/jquery-ui.min.js"></script>
    <script type="text/javascript" src="stubs/jquery.newsTicker.js"></script>
    <script type="text/javascript">
        function changeTitle() {
            document.title = $.trim($('#divTitle').text()) || 'Queue display';
        }
        function setpageheight() {
            var used = $('#divhead').outerHeight() || 0;
            $('.divScroller:visible, .divScroller1:visible').each(function () { used += $(this).outerHeight(); });
            $('#divItemSelection').css('max-height', ($(window).height() - used) + 'px');
        }
        function ShowError(title, message) {
            $('#divError').text(title + ': ' + message).show();
        }
        function soundDisp() {
            var AudioContext = window.AudioContext || window.webkitAudioContext;
            if (!AudioContext) return;
            var context = new AudioContext(), tone = context.createOscillator(), volume = context.createGain();
            tone.frequency.value = 880;
            volume.gain.setValueAtTime(0.3, context.currentTime);
            volume.gain.exponentialRampToValueAtTime(0.001, context.currentTime + 0.8);
            tone.connect(volume);
            volume.connect(context.destination);
            tone.start();
            tone.stop(context.currentTime + 0.8);
        }
        function tokenvoice(text) {
            if (window.speechSynthesis) window.speechSynthesis.speak(new SpeechSynthesisUtterance(text));
        }
        function newsTicker() {
            $('#divScroller').newsTicker({ base: { time: parseInt($('#hdnnewsduration').val(), 10) || 40000 } });
        }
        function newsTicker1() {
            $('#divScroller').show();
        }
        function reloadPage() {
            window.location.replace(window.location.href);
        }
        function getDateRefresh() {
            reloadPage();
        }
        $(function () {
            $('#btnFullscreen').click(function () {
                if (navigator.userActivation && !navigator.userActivation.isActive) return;
                var page = document.documentElement, request = page.requestFullscreen && page.requestFullscreen();
                if (request && request.catch) request.catch(function () { });
            });
            window.setInterval(function () {
                if (!Sys.WebForms.PageRequestManager.getInstance().get_isInAsyncPostBack()) $('#btnrefreshs').click();
            }, 5000);
        });
    </script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManger1" runat="server" />
        <button type="button" id="btnFullscreen">&#x26F6;</button>
        <div id="divError" style="display: none;"></div>
        <asp:UpdatePanel ID="UpdatePanel2" runat="server">
            <ContentTemplate>
                <div id="divhead" runat="server" class="divhead"><div id="divTitle" runat="server"></div></div>
                <input type="hidden" id="txtslnos" runat="server" />
                <input type="hidden" id="txtmsgslno" runat="server" />
                <input type="hidden" id="txtvdeoslno" runat="server" />
                <input type="hidden" id="prvNRToken" runat="server" />
                <input type="hidden" id="prvRVToken" runat="server" />
                <input type="hidden" id="prvBRToken" runat="server" />
                <input type="hidden" id="PCN_SLNO" runat="server" />
                <input type="hidden" id="prvPtid" runat="server" />
                <input type="hidden" id="hdnvideoheight" runat="server" />
                <input type="hidden" id="hdnvideowidth" runat="server" />
                <input type="hidden" id="hdnfontperc" runat="server" />
                <input type="hidden" id="hdnvideopos" runat="server" />
                <input type="hidden" id="hdnvideodispyn" runat="server" />
                <input type="hidden" id="hdnscrollnews" runat="server" />
                <input type="hidden" id="hdnnewsduration" runat="server" />
                <input type="hidden" id="hdndrleaveduration" runat="server" />
                <input type="hidden" id="hdnOldMsg" runat="server" />
                <input type="hidden" id="hdnNewMsg" runat="server" />
                <input type="hidden" id="hdnCallTime" runat="server" />
                <input type="hidden" id="hdnPcnSlno" runat="server" />
                <input type="hidden" id="hdnPtno" runat="server" />
                <input type="text" id="VText" runat="server" style="display: none;" />
                <input type="button" id="btnrefreshs" runat="server" value="Refresh" style="display: none;" />
            </ContentTemplate>
        </asp:UpdatePanel>
        <asp:UpdateProgress ID="UpdateProgess1" runat="server" AssociatedUpdatePanelID="UpdatePanel2">
            <ProgressTemplate></ProgressTemplate>
        </asp:UpdateProgress>
        <asp:UpdatePanel ID="updPanel1" runat="server">
            <ContentTemplate>
                <div id="infodiv" runat="server" class="infodiv" style="display: none;">Please wait for your token to be called.</div>
                <div id="divItemSelection" runat="server" class="divItemSelection"></div>
            </ContentTemplate>
        </asp:UpdatePanel>
        <asp:UpdatePanel ID="uplDetail" runat="server" UpdateMode="Conditional">
            <ContentTemplate>
                <div id="MedTable" runat="server"><div id="mediaWindow" runat="server" class="mediaWindow"></div></div>
                <div id="divScroller" runat="server" class="divScroller divScrollerbottom"><div id="divData" runat="server"></div></div>
                <asp:PlaceHolder ID="plhldr" runat="server" />
            </ContentTemplate>
        </asp:UpdatePanel>
        <asp:UpdatePanel ID="UpdatePanel1News" runat="server" UpdateMode="Conditional">
            <ContentTemplate>
                <div id="divScroller1" runat="server" class="divScroller1"><div id="divData1" runat="server"></div></div>
            </ContentTemplate>
        </asp:UpdatePanel>
        <asp:UpdatePanel ID="UpdatePanle1token" runat="server">
            <ContentTemplate>
                <div id="Audiotokendiv" runat="server"></div>
                <div id="AudioDiv" runat="server"></div>
            </ContentTemplate>
        </asp:UpdatePanel>
    </form>
</body>
</html>
