Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.UI

''' <summary>The page's helpers: client scripts, the log file, dates, the client's address, settings.</summary>
Public Class GenFunction

    Private Shared ReadOnly LogLock As New Object

    ''' <summary>
    ''' Has the browser run the script once the page has loaded, and again after the refresh
    ''' postback that registers it. Scripts run in the order they are registered, each in a script
    ''' tag of its own. A page script (once = True: layout, title, panels) runs once per response
    ''' however often it is registered; any other script (a sound, a voice, a blink, an error) runs
    ''' each time it is registered.
    ''' </summary>
    Public Sub RunScript(ByVal page As Page, ByVal script As String, ByVal once As Boolean)
        Dim key As String = script
        If Not once Then
            page.Items("RunScript") = CInt(page.Items("RunScript")) + 1
            key = "RunScript" & page.Items("RunScript")
        End If
        ScriptManager.RegisterStartupScript(page, page.GetType(), key, "<script type=""text/javascript"">" & script & "</script>", False)
    End Sub

    ''' <summary>Appends a line to the day's log file in the LogFolder setting.</summary>
    Public Sub AddToLogFile(ByVal message As String, Optional ByVal ex As Exception = Nothing, Optional ByVal source As String = "", Optional ByVal details As String = "")
        Dim folder As String = ConfigurationManager.AppSettings("LogFolder")
        If folder.StartsWith("~") Then
            folder = HostingEnvironment.MapPath(folder)
        End If
        Dim line As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & " " & message
        If source <> "" Then line = line & " " & source
        If details <> "" Then line = line & " " & details
        If ex IsNot Nothing Then line = line & Environment.NewLine & ex.ToString()
        SyncLock LogLock
            Directory.CreateDirectory(folder)
            File.AppendAllText(Path.Combine(folder, "Log" & DateTime.Today.ToString("yyyyMMdd", CultureInfo.InvariantCulture) & ".txt"), line & Environment.NewLine)
        End SyncLock
    End Sub

    Public Function ConvertToDate(ByVal text As String, ByRef result As Date, ByVal format As String) As Boolean
        Return Date.TryParseExact(text, format, CultureInfo.InvariantCulture, DateTimeStyles.None, result)
    End Function

    ''' <summary>The browser's address: the first forwarded-for address, else the remote address.</summary>
    Public Function GetClientIPAddress() As String
        Dim request As HttpRequest = HttpContext.Current.Request
        Dim forwarded As String = request.ServerVariables("HTTP_X_FORWARDED_FOR")
        If Not String.IsNullOrEmpty(forwarded) Then
            Return forwarded.Split(","c)(0).Trim()
        End If
        Return request.ServerVariables("REMOTE_ADDR")
    End Function

    Public Function GetConfiguration(ByVal key As String) As String
        Return ConfigurationManager.AppSettings(key)
    End Function

    ''' <summary>
    ''' Decrypts a verification code: Base64 of a 16-byte IV followed by AES-CBC cipher text, under
    ''' the SHA-256 of the "DecryptKey" + keyName setting. A code that does not decrypt gives "".
    ''' </summary>
    Public Function GetDecriptData(ByVal code As String, ByVal keyName As String) As String
        Try
            Dim data() As Byte = Convert.FromBase64String(code)
            Using aes As Aes = Aes.Create(), sha As SHA256 = SHA256.Create()
                aes.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(ConfigurationManager.AppSettings("DecryptKey" & keyName)))
                aes.IV = data.Take(16).ToArray()
                Using decryptor As ICryptoTransform = aes.CreateDecryptor()
                    Return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(data, 16, data.Length - 16))
                End Using
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Class
