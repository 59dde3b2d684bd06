' Stand-in for the remote submit service's client (namespace EarthSoft.enterprise.earthsoft.com),
' which can't be had: each call is an HTTP POST of form fields to Url/method, answered by the
' submit server in stubs/SubmitServer.
Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Text

Namespace EarthSoft.enterprise.earthsoft.com

    Public Class edpSubmit
        Public Property Url As String

        ''' <summary>The server's answer; an error answer is thrown with the server's text.</summary>
        Private Function Post(method As String, fields As NameValueCollection) As String
            Using client As New WebClient With {.Proxy = Nothing}
                Try
                    Return Encoding.UTF8.GetString(client.UploadValues(Url & "/" & method, fields))
                Catch ex As WebException When ex.Response IsNot Nothing
                    Using reader As New StreamReader(ex.Response.GetResponseStream())
                        Throw New WebException(reader.ReadToEnd(), ex)
                    End Using
                End Try
            End Using
        End Function

        ''' <summary>A token, empty when the server refuses the user.</summary>
        Public Function authenticateUser(user As String, password As String) As String
            Return Post("authenticateUser", New NameValueCollection From {{"user", user}, {"password", password}})
        End Function

        Public Sub sendBytes(token As String, offset As Integer, count As Integer, bytes As Byte())
            Post("sendBytes", New NameValueCollection From {{"token", token}, {"bytes", Convert.ToBase64String(bytes, offset, count)}})
        End Sub

        Public Sub sendBytesFinal(token As String, fileName As String, checksum As String)
            Post("sendBytesFinal", New NameValueCollection From {{"token", token}, {"fileName", fileName}, {"checksum", checksum}})
        End Sub
    End Class

End Namespace
