' Builds the full-screen TV page's layout from one display-unit record fetched for the session's
' HoCode and Slno. setDivs copies scroll timings, the news-scroll flag and the video settings into
' hidden fields, shows or hides the header and sets its title, and sizes the media window and the
' item list with inline percentage styles chosen by the video position code. Option Strict Off
' lets the untyped DataRow values be compared with strings, multiplied, and assigned to strings
' and Integers without explicit casts.
Option Strict Off
Imports Cylaza.Mediware.CAS.Domain

Partial Public Class DisplaySystem_TVFullScreen
    Inherits System.Web.UI.Page

#Region "General Functions"
    Private Sub setDivs()
        ' Logs each entry into the method by name.
        Call _genFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: ", Nothing, "", "")
        Dim dtDisplayUnit As New DataTable
        Dim resultTable As New DataTable
        Dim videoPos As String = ""


        Dim videoWidthPerc As String
        Dim videoHeightPerc As String = ""

        Dim fontsizePerc As String


        videoWidthPerc = ""
        fontsizePerc = ""

        ' This is cleared first, so when no display-unit row comes back the news duration stays
        ' empty while the other hidden fields keep their markup values.
        hdnnewsduration.Value = ""

        dtDisplayUnit = _TVDisplayBll.LoadDisplayUnit(Session("HoCode"), Session("Slno"))

        ' Only the first returned row is read; any further rows are ignored.
        If dtDisplayUnit.Rows.Count > 0 Then
            If Not IsDBNull(dtDisplayUnit.Rows(0)("TDN_MSGSCROLLDURATION")) AndAlso dtDisplayUnit.Rows(0)("TDN_MSGSCROLLDURATION") > 0 Then
                ' Durations are stored in seconds and sent to the page in milliseconds, so 15
                ' becomes 15000. A null, zero or negative value falls back to 40000, or forty
                ' seconds.
                hdnnewsduration.Value = dtDisplayUnit.Rows(0)("TDN_MSGSCROLLDURATION") * 1000
            Else
                hdnnewsduration.Value = "40000"
            End If
            If Not IsDBNull(dtDisplayUnit.Rows(0)("TDN_DOCTORSCROLLDURATION")) AndAlso dtDisplayUnit.Rows(0)("TDN_DOCTORSCROLLDURATION") > 0 Then
                ' The doctor-list scroll follows the same seconds-to-milliseconds rule, with the
                ' same 40000 default.
                hdndrleaveduration.Value = dtDisplayUnit.Rows(0)("TDN_DOCTORSCROLLDURATION") * 1000
            Else
                hdndrleaveduration.Value = "40000"
            End If
            If dtDisplayUnit.Rows(0)("TDC_SCROLLNEWS") = "Y" Then
                hdnscrollnews.Value = "Y"
            Else
                hdnscrollnews.Value = "N"

            End If
            If dtDisplayUnit.Rows(0)("tdc_showheader") = "Y" Then
                divhead.Visible = True
                ' The title is replaced only when one is stored; otherwise the markup's text
                ' stays.
                If Not IsDBNull(dtDisplayUnit.Rows(0)("TDC_DISPLAYTITLE")) Then
                    divTitle.InnerText = dtDisplayUnit.Rows(0)("TDC_DISPLAYTITLE")
                End If
            Else
                divhead.Visible = False
            End If

            If dtDisplayUnit.Rows(0)("TDC_VIDEODISPLAY") = "Y" Then
                hdnvideodispyn.Value = "Y"
                ' Null settings become empty strings. Val later reads those as 0, so the size
                ' arithmetic below still runs.
                videoPos = If(Not IsDBNull(dtDisplayUnit.Rows(0)("TDC_VIDEOPOS")), dtDisplayUnit.Rows(0)("TDC_VIDEOPOS"), "")
                videoWidthPerc = If(Not IsDBNull(dtDisplayUnit.Rows(0)("TDN_VIDEOWIDTHPERC")), dtDisplayUnit.Rows(0)("TDN_VIDEOWIDTHPERC"), "")
                videoHeightPerc = If(Not IsDBNull(dtDisplayUnit.Rows(0)("TDN_VIDEOHEIGHTPERC")), dtDisplayUnit.Rows(0)("TDN_VIDEOHEIGHTPERC"), "")
                fontsizePerc = If(Not IsDBNull(dtDisplayUnit.Rows(0)("TDN_FONTSIZEPROPORTION")), dtDisplayUnit.Rows(0)("TDN_FONTSIZEPROPORTION"), "")


                hdnvideopos.Value = videoPos
                hdnvideoheight.Value = videoHeightPerc
                hdnfontperc.Value = fontsizePerc
                hdnvideowidth.Value = videoWidthPerc

                ' The item list sits below the video through a top margin equal to the video
                ' height and takes the rest of a 50% band. For example, a 20% video leaves a 30%
                ' list.
                If (videoPos = "TOP") Then
                    mediaWindow.Style.Add("height", videoHeightPerc + "%")
                    mediaWindow.Style.Add("width", videoWidthPerc + "%")

                    divItemSelection.Style.Add("Position", "absolute")
                    divItemSelection.Style.Add("margin-top", videoHeightPerc + "%")
                    divItemSelection.Style.Add("width", "99%")
                    Dim height As Integer = 0

                    ' Assigning Val's Double to an Integer rounds it, so a height of 12.5 gives 50
                    ' - 12.5 = 37.5, stored as 38.
                    height = 50 - Val(videoHeightPerc)
                    divItemSelection.Style.Add("height", Convert.ToString(height) + "%")

                ElseIf (videoPos = "BOT") Then

                    ' This uses the same 50% split as TOP, but with no top margin; the video
                    ' floats left instead.
                    mediaWindow.Style.Add("height", videoHeightPerc + "%")
                    mediaWindow.Style.Add("width", videoWidthPerc + "%")
                    mediaWindow.Style.Add("float", "left")

                    divItemSelection.Style.Add("width", "99%")
                    Dim height As Integer = 0

                    height = 50 - Val(videoHeightPerc)

                    divItemSelection.Style.Add("height", Convert.ToString(height) + "%")

                ElseIf (videoPos = "LFT") Then

                    mediaWindow.Style.Add("height", videoHeightPerc + "%")
                    mediaWindow.Style.Add("width", videoWidthPerc + "%")

                    Dim width As Integer = 0

                    ' The list takes the width the video leaves, so a 30% video leaves 70%.
                    width = 100 - Val(videoWidthPerc)

                    divItemSelection.Style.Add("width", Convert.ToString(width) + "%")
                    ' Val makes this numeric addition, so "30" gives a 31% left margin, one point
                    ' past the video width, and an empty width gives 1%.
                    divItemSelection.Style.Add("margin-left", Convert.ToString(Val(videoWidthPerc) + 1) + "%")
                    mediaWindow.Style.Add("margin-left", "1%")
                    divItemSelection.Style.Add("float", "left")
                    mediaWindow.Style.Add("float", "left")
                    ' This fixed negative top margin pulls the floated video up by 39%, whatever
                    ' the stored height.
                    mediaWindow.Style.Add("margin-top", "-39%")

                ElseIf (videoPos = "RHT") Then


                    mediaWindow.Style.Add("height", videoHeightPerc + "%")
                    ' For a 30% video, the video is drawn 29% wide and the list gets 100 - 30 - 1
                    ' = 69%. The video is absolutely placed 70% from the left, so the two sit side
                    ' by side with one point spare.
                    mediaWindow.Style.Add("width", Convert.ToString(Val(videoWidthPerc) - 1) + "%")

                    Dim width As Integer = 0

                    width = 100 - Val(videoWidthPerc)


                    divItemSelection.Style.Add("width", Convert.ToString(width - 1) + "%")
                    mediaWindow.Style.Add("margin-left", Convert.ToString(width) + "%")
                    divItemSelection.Style.Add("float", "left")
                    mediaWindow.Style.Add("float", "left")
                    mediaWindow.Style.Add("margin-top", "1%")
                    mediaWindow.Style.Add("position", "absolute")

                Else
                    ' Any other code, including an empty one, gets the same layout as TOP.
                    mediaWindow.Style.Add("height", videoHeightPerc + "%")
                    mediaWindow.Style.Add("width", videoWidthPerc + "%")
                    divItemSelection.Style.Add("Position", "absolute")
                    divItemSelection.Style.Add("margin-top", videoHeightPerc + "%")
                    divItemSelection.Style.Add("width", "99%")
                    Dim height As Integer = 0

                    height = 50 - Val(videoHeightPerc)

                    divItemSelection.Style.Add("height", Convert.ToString(height) + "%")

                End If
            Else
                ' With video off, only this flag is written; the other video hidden fields and the
                ' inline styles stay as in the markup.
                hdnvideodispyn.Value = "N"


            End If


        End If


    End Sub
#End Region


End Class
