' Stand-in for the submission web-service client (EarthSoft.enterprise.earthsoft.com.edpSubmit).
' It talks plain HTTP to the submission server's replacement (stubs/SubmitServer) at Url.
Imports System.Net.Http

Namespace EarthSoft.enterprise.earthsoft.com

    Public Class edpSubmit
        Public Property Url As String

        Private Function Post(ByVal action As String, ByVal query As String, ByVal body As Byte()) As String
            Using client As New HttpClient
                Dim response As HttpResponseMessage = client.PostAsync(Url.TrimEnd("/"c) & "/" & action & "?" & query, New ByteArrayContent(If(body, New Byte() {}))).Result
                Dim text As String = response.Content.ReadAsStringAsync.Result
                If Not response.IsSuccessStatusCode Then Throw New Exception(text)
                Return text
            End Using
        End Function

        ''' <summary>
        ''' The id of a session for a known user; an empty string when the user is refused.
        ''' </summary>
        Public Function authenticateUser(ByVal user As String, ByVal password As String) As String
            Return Post("authenticateUser", "user=" & Uri.EscapeDataString(user) & "&password=" & Uri.EscapeDataString(password), Nothing)
        End Function

        Public Sub sendBytes(ByVal id As String, ByVal offset As Integer, ByVal count As Integer, ByVal bytes As Byte())
            Post("sendBytes", "id=" & Uri.EscapeDataString(id) & "&offset=" & offset & "&count=" & count, bytes)
        End Sub

        Public Sub sendBytesFinal(ByVal id As String, ByVal filename As String, ByVal checksum As String)
            Post("sendBytesFinal", "id=" & Uri.EscapeDataString(id) & "&filename=" & Uri.EscapeDataString(filename) & "&checksum=" & Uri.EscapeDataString(checksum), Nothing)
        End Sub
    End Class

End Namespace
