Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>The hospital's image server settings: where patient photos and TV videos are found.</summary>
    Public Class HospitalSettingsDto
        Public Property FtpImagePath As String = ""
        Public Property FtpUserName As String = ""
        Public Property FtpPassword As String = ""
        Public Property WebImagePath As String = ""
    End Class

End Namespace
