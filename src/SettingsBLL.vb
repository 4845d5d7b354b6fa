Imports Cylaza.Mediware.CAS.Core

Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>Reads the hospital's settings row (schema.sql).</summary>
    Public Class SettingsBLL

        Public Function GetHospitalSettings() As HospitalSettingsDto
            ' The DTO starts with every property set to an empty string, so when no settings row
            ' exists the caller gets "" for each path and credential.
            Dim settings As New HospitalSettingsDto
            ' LIMIT 1 has no ORDER BY, so if the table holds several rows, the one returned is
            ' whichever the database yields first.
            Dim dt As DataTable = TVDisplaySystemBLL.GetData("SELECT FTP_IMAGE_PATH, FTP_USER_NAME, FTP_PASSWORD, WEB_IMAGE_PATH FROM HOSPITAL_SETTINGS LIMIT 1")
            If dt.Rows.Count > 0 Then
                settings.FtpImagePath = dt.Rows(0)("FTP_IMAGE_PATH")
                settings.FtpUserName = dt.Rows(0)("FTP_USER_NAME")
                settings.FtpPassword = dt.Rows(0)("FTP_PASSWORD")
                settings.WebImagePath = dt.Rows(0)("WEB_IMAGE_PATH")
            End If
            Return settings
        End Function

    End Class

End Namespace
