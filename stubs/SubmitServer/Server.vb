' Replacement of the submission server the edpSubmit client talks to: a small HTTP service on
' 127.0.0.1. Sign-in is a plain stand-in: a user named in the users file gets a session id,
' whatever the password. Chunks are collected per id; the final call checks the MD5 checksum of
' the collected bytes and stores them under the given file name in the store folder.
' Start: SubmitServer.exe [PORT [STORE [USERS]]] (defaults 8765, ./submitted, users.txt beside it).
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Linq
Imports System.Collections.Generic

''' <summary>
''' Start runs Serve on a background thread that answers requests one at a time until Stop closes
''' the listener and GetContext throws. Handle holds the lock on _sessions through every call. Any
''' exception it raises, such as an unknown session id or a checksum mismatch, goes back as status
''' 400 with the message as the body.
''' </summary>
Public Class SubmitServer
    Private ReadOnly _listener As New HttpListener
    Private ReadOnly _users As HashSet(Of String)
    Private ReadOnly _store As String
    Private ReadOnly _sessions As New Dictionary(Of String, MemoryStream)

    Public Sub New(ByVal port As Integer, ByVal store As String, ByVal usersFile As String)
        _users = New HashSet(Of String)(File.ReadAllLines(usersFile).Where(Function(l) l.Length > 0 AndAlso Not l.StartsWith("#")))
        _store = Directory.CreateDirectory(store).FullName
        _listener.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", port))
    End Sub

    Public Sub Start()
        _listener.Start()
        Dim worker As New Thread(AddressOf Serve) With {.IsBackground = True}
        worker.Start()
    End Sub

    Public Sub [Stop]()
        _listener.Close()
    End Sub

    Private Sub Serve()
        While _listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = _listener.GetContext
            Catch ex As Exception
                Return
            End Try
            Dim status As Integer = 200
            Dim answer As String
            Try
                answer = Handle(context.Request)
            Catch ex As Exception
                status = 400
                answer = ex.Message
            End Try
            Dim bytes() As Byte = Encoding.UTF8.GetBytes(answer)
            context.Response.StatusCode = status
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        End While
    End Sub

    Private Function Handle(ByVal request As HttpListenerRequest) As String
        Dim query As Specialized.NameValueCollection = request.QueryString
        SyncLock _sessions
            Select Case request.Url.AbsolutePath.Trim("/"c)
                Case "authenticateUser"
                    If Not _users.Contains(query("user")) Then Return String.Empty
                    Dim id As String = Guid.NewGuid.ToString("N")
                    _sessions.Add(id, New MemoryStream)
                    Return id
                Case "sendBytes"
                    request.InputStream.CopyTo(Session(query("id")))
                    Return String.Empty
                Case "sendBytesFinal"
                    Dim data() As Byte = Session(query("id")).ToArray
                    _sessions.Remove(query("id"))
                    Dim checksum As String
                    Using md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create
                        checksum = BitConverter.ToString(md5.ComputeHash(data)).Replace("-", "").ToLower
                    End Using
                    If checksum <> query("checksum") Then Throw New InvalidDataException("The checksum does not match the bytes received.")
                    File.WriteAllBytes(Path.Combine(_store, Path.GetFileName(query("filename"))), data)
                    Return String.Empty
                Case Else
                    Throw New ArgumentException("Unknown call " & request.Url.AbsolutePath)
            End Select
        End SyncLock
    End Function

    Private Function Session(ByVal id As String) As MemoryStream
        If id Is Nothing OrElse Not _sessions.ContainsKey(id) Then Throw New ArgumentException("Unknown session.")
        Return _sessions(id)
    End Function

    Public Shared Sub Main(ByVal args() As String)
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Dim server As New SubmitServer(If(args.Length > 0, CInt(args(0)), 8765), If(args.Length > 1, args(1), "submitted"), If(args.Length > 2, args(2), Path.Combine(folder, "users.txt")))
        server.Start()
        Console.WriteLine("Submission server on 127.0.0.1; Ctrl+C stops it.")
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Class
