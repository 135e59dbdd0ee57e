' Persists the automatic-registration switch, user name and password as a small key=value text
' file under the user's local application data folder. Save writes all three keys, with the two
' strings Base64-encoded from UTF-8. LoadSettings reads them back line by line and keeps the
' built-in defaults for any key that is missing or fails to parse.
Imports System.IO

Public Class CredentialSettingsData
    Public Property AutoRegister As Boolean = False
    Public Property UserName As String = "icv_user"
    Public Property Password As String = "password"

    Public Shared ReadOnly Property ConfigPath As String
        Get
            ' Every read of this property creates the folder if it is absent, so Save can write
            ' without checking first.
            Dim dir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "iCV_BoardAssist")
            If Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
            Return Path.Combine(dir, "credentialConfig.dat")
        End Get
    End Property

    Public Shared Function LoadSettings() As CredentialSettingsData
        Dim data As New CredentialSettingsData()
        Try
            If Not File.Exists(ConfigPath) Then Return data

            For Each line In File.ReadAllLines(ConfigPath, Text.Encoding.UTF8)
                If String.IsNullOrWhiteSpace(line) Then Continue For
                ' Splitting at the first '=' keeps Base64 padding inside the value, e.g.
                ' "Password=xyz=" gives key Password and value "xyz=".
                Dim sep = line.IndexOf("="c)
                ' A line with no '=' (-1) or one that starts with '=' (0) has no key and is
                ' skipped.
                If sep <= 0 Then Continue For

                Dim key = line.Substring(0, sep).Trim()
                Dim value = line.Substring(sep + 1)

                Select Case key
                    Case "AutoRegister"
                        Dim v As Boolean
                        If Boolean.TryParse(value, v) Then data.AutoRegister = v
                    Case "UserName"
                        data.UserName = DecodeText(value, "icv_user")
                    Case "Password"
                        data.Password = DecodeText(value, "password")
                End Select
            Next
        Catch ex As Exception
        End Try

        ' If an exception stopped the loop, keys read before it stay applied. A blank user name is
        ' restored to the default, but an empty password is kept, since only Nothing is replaced.
        If String.IsNullOrWhiteSpace(data.UserName) Then data.UserName = "icv_user"
        If data.Password Is Nothing Then data.Password = "password"
        Return data
    End Function

    Public Sub Save()
        Dim lines As New List(Of String)()
        lines.Add("AutoRegister=" & AutoRegister.ToString())
        lines.Add("UserName=" & EncodeText(UserName))
        lines.Add("Password=" & EncodeText(Password))
        File.WriteAllLines(ConfigPath, lines, Text.Encoding.UTF8)
    End Sub

    Private Shared Function EncodeText(value As String) As String
        If value Is Nothing Then value = ""
        Return Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(value))
    End Function

    ''' <summary>
    ''' Text that is not valid Base64 returns the fallback instead of failing the whole load.
    ''' </summary>
    Private Shared Function DecodeText(value As String, fallback As String) As String
        Try
            Return Text.Encoding.UTF8.GetString(Convert.FromBase64String(value))
        Catch ex As Exception
            Return fallback
        End Try
    End Function
End Class
