' Stand-in for the remote submit service, which can't be had: a small HTTP server on 127.0.0.1.
' Usage: SubmitServer.exe PORT USERS_FILE INBOX_FOLDER (USERS_FILE: one "user<TAB>password" a line)
' POST .../authenticateUser (user, password): a token, empty when refused;
' POST .../sendBytes (token, bytes in base64): the next piece of the token's file;
' POST .../sendBytesFinal (token, fileName, checksum): checks the pieces against the checksum and
' stores them in the inbox under that name; an error answer when the checksum differs.
Imports System.Net
Imports System.Text
Imports System.Web
Imports EarthSoft.Common.Utilities

Module Program
    Private ReadOnly pieces As New Dictionary(Of String, MemoryStream)

    Sub Main(args As String())
        Dim users As Dictionary(Of String, String) = File.ReadAllLines(args(1)).Select(Function(l) l.Split(ControlChars.Tab)).ToDictionary(Function(p) p(0), Function(p) p(1))
        Dim inbox As String = Directory.CreateDirectory(args(2)).FullName
        Dim listener As New HttpListener()
        listener.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", args(0)))
        listener.Start()
        Console.WriteLine("Listening on 127.0.0.1:{0}", args(0))
        While True
            Dim context As HttpListenerContext = listener.GetContext()
            Dim answer As String = String.Empty
            Try
                Dim fields As Specialized.NameValueCollection = HttpUtility.ParseQueryString(New StreamReader(context.Request.InputStream).ReadToEnd())
                Select Case context.Request.Url.Segments.Last()
                    Case "authenticateUser"
                        Dim password As String = Nothing
                        If users.TryGetValue(fields("user"), password) AndAlso password = fields("password") Then
                            answer = Guid.NewGuid().ToString("N")
                            pieces(answer) = New MemoryStream()
                        End If
                    Case "sendBytes"
                        Dim bytes As Byte() = Convert.FromBase64String(fields("bytes"))
                        pieces(fields("token")).Write(bytes, 0, bytes.Length)
                    Case "sendBytesFinal"
                        Dim data As MemoryStream = pieces(fields("token"))
                        If New Checksum(data).ToString <> fields("checksum") Then Throw New InvalidDataException("The checksum does not match the bytes received.")
                        File.WriteAllBytes(Path.Combine(inbox, Path.GetFileName(fields("fileName"))), data.ToArray())
                        pieces.Remove(fields("token"))
                        Console.WriteLine("Stored {0}", fields("fileName"))
                    Case Else
                        context.Response.StatusCode = 404
                End Select
            Catch ex As Exception
                context.Response.StatusCode = 500
                answer = ex.Message
            End Try
            Dim body As Byte() = Encoding.UTF8.GetBytes(answer)
            context.Response.OutputStream.Write(body, 0, body.Length)
            context.Response.Close()
        End While
    End Sub
End Module
