' Stand-in for the forum's XML-RPC server, which can't be had here. It listens on 127.0.0.1 at the
' port given on its command line and takes the methodCall POSTed to any path. For reply_post it
' keeps the reply (the string parameter as the thread, the two base64 parameters as subject and
' text), prints it, and answers a boolean: 1 when the reply was kept, 0 when it could not be.
Public Module ForumServer

    ''' <summary>The replies kept: thread, subject and text of each.</summary>
    Public ReadOnly Replies As New List(Of String())

    Sub Main(ByVal args() As String)
        Dim listener As HttpListener = Start(CInt(args(0)))
        Console.WriteLine("Forum stand-in listening on " & listener.Prefixes(0))
        Serve(listener)
    End Sub

    Public Function Start(ByVal port As Integer) As HttpListener
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Return listener
    End Function

    ''' <summary>Answers each request until the listener is closed.</summary>
    Public Sub Serve(ByVal listener As HttpListener)
        Do
            Dim context As HttpListenerContext
            Try
                context = listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            Dim kept As Boolean = Keep(New StreamReader(context.Request.InputStream).ReadToEnd())
            Dim answer As Byte() = Encoding.ASCII.GetBytes("<?xml version=""1.0""?><methodResponse><params><param><value><boolean>" &
                If(kept, "1", "0") & "</boolean></value></param></params></methodResponse>")
            context.Response.ContentType = "text/xml"
            context.Response.OutputStream.Write(answer, 0, answer.Length)
            context.Response.Close()
        Loop
    End Sub

    ''' <summary>
    ''' Keeps the reply of a reply_post call; False for another method, a reply with no text or a
    ''' request it cannot read.
    ''' </summary>
    Public Function Keep(ByVal request As String) As Boolean
        Try
            Dim document As New XmlDocument
            document.LoadXml(request)
            If document.SelectSingleNode("/methodCall/methodName").InnerText <> "reply_post" Then Return False
            Dim values As XmlNodeList = document.SelectNodes("/methodCall/params/param/value")
            Dim thread As String = values(0).InnerText
            Dim subject As String = Encoding.UTF8.GetString(Convert.FromBase64String(values(1).InnerText))
            Dim text As String = Encoding.UTF8.GetString(Convert.FromBase64String(values(2).InnerText))
            If text = "" Then Return False
            SyncLock Replies
                Replies.Add({thread, subject, text})
            End SyncLock
            Console.WriteLine("Reply to thread " & thread & ", subject """ & subject & """:" & vbCrLf & text)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Module
