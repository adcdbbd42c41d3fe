Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports RapidRead
Imports Xunit

''' <summary>
''' Tests for the reply screen, which is opened as Sub Main opens it, with the shared static forum
''' address pointed at a loopback port. Each test fills the reply box, clicks a menu item, and uses
''' MessageBoxAnswerer to press buttons in the modal boxes that follow. It then checks what a local
''' fake forum received: ForumServer keeps each reply it gets, while AnsweringForum returns a fixed
''' boolean and counts requests. The answerer has to exist before the click, because the click
''' returns only after every modal box has closed.
''' </summary>
Public Class ReplyScreenTests

    ''' <summary>
    ''' Searches depth-first: each child is tested before its own children are searched, so the
    ''' first match in that order wins, and Nothing comes back when no control matches.
    ''' </summary>
    Private Shared Function Find(Of T As Control)(ByVal parent As Control) As T
        For Each child As Control In parent.Controls
            If TypeOf child Is T Then Return CType(child, T)
            Dim found As T = Find(Of T)(child)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Port 0 lets the system choose a free loopback port, which is read back and released so a
    ''' listener can bind it afterwards.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    ''' <summary>Opens the reply screen for thread 42 of the forum on that port, as Sub Main does.</summary>
    Private Shared Function OpenScreen(ByVal port As Integer) As frmMyPost
        ' The forum address is shared static state, so it is set before the form is built, as Sub
        ' Main does, and each test points it at its own port.
        ForumClient.ForumHelpers.LastPageUrl = "127.0.0.1:" & port & "/forum"
        Dim screen As New frmMyPost
        screen.SetPostData("42", "", "")
        screen.Show()
        ' Lets the messages queued by Show run before the test inspects the screen.
        Application.DoEvents()
        Return screen
    End Function

    ''' <summary>
    ''' Presses in each message box that opens the button of the next of these texts, and closes
    ''' any box past them; Captions holds the caption of each box met.
    ''' </summary>
    Private Class MessageBoxAnswerer
        Implements IDisposable

        Public ReadOnly Captions As New List(Of String)
        ''' <summary>
        ''' A WinForms timer ticks on the UI thread, so it keeps firing inside the message loop of a
        ''' modal box that blocks PerformClick.
        ''' </summary>
        Private ReadOnly timer As New System.Windows.Forms.Timer With {.Interval = 50}

        Public Sub New(ByVal ParamArray answers() As String)
            AddHandler timer.Tick,
                Sub()
                    ' The form list is copied first because clicking or closing a box changes
                    ' OpenForms; the Return below handles at most one modal box per tick.
                    For Each box As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                        If Not box.Modal Then Continue For
                        Captions.Add(box.Text)
                        ' With answers "Yes" and "OK", the first box brings Count to 1 and gets
                        ' Yes, the second brings it to 2 and gets OK, and a third brings it to 3,
                        ' which is above 2, so it is closed.
                        If Captions.Count > answers.Length Then
                            box.Close()
                        Else
                            box.Controls.OfType(Of Button)().First(Function(b) b.Text = answers(Captions.Count - 1)).PerformClick()
                        End If
                        Return
                    Next
                End Sub
            timer.Start()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            timer.Dispose()
        End Sub
    End Class

    ''' <summary>A forum that answers every request with that boolean and counts the requests.</summary>
    Private Class AnsweringForum
        ''' <summary>
        ''' Field initializers run before the constructor body, so Port is already set when New
        ''' registers the prefix.
        ''' </summary>
        Public ReadOnly Port As Integer = FreePort()
        Public Requests As Integer
        Private ReadOnly listener As New HttpListener

        Public Sub New(ByVal answer As String)
            listener.Prefixes.Add("http://127.0.0.1:" & Port & "/")
            listener.Start()
            Dim serving As New Thread(
                Sub()
                    Do
                        Dim context As HttpListenerContext = listener.GetContext()
                        ' The count is raised on the serving thread and read on the test thread.
                        Interlocked.Increment(Requests)
                        ' The request body is never read, so every method call gets the same
                        ' boolean.
                        Dim body As Byte() = Encoding.ASCII.GetBytes("<?xml version=""1.0""?><methodResponse><params><param><value><boolean>" & answer & "</boolean></value></param></params></methodResponse>")
                        context.Response.OutputStream.Write(body, 0, body.Length)
                        context.Response.Close()
                    Loop
                End Sub) With {.IsBackground = True}
            serving.Start()
        End Sub
    End Class

    <Fact>
    Public Sub TheScreenOpensWithItsHeaderAndReplyBoxAndMenuItem4ClosesIt()
        Dim screen As frmMyPost = OpenScreen(FreePort())

        Assert.Same(screen, screen.senseHeader.Parent)
        Assert.NotEqual("", screen.senseHeader.SecondaryText)
        Dim replyBox As TextBox = Find(Of TextBox)(screen)
        Assert.NotNull(replyBox)
        Assert.True(replyBox.Visible)
        Assert.True(replyBox.Multiline)

        screen.MenuItem4.PerformClick()
        Application.DoEvents()
        Assert.True(screen.IsDisposed)
    End Sub

    <Fact>
    Public Sub AReplySentWithYesReachesTheForumAndClosesTheScreen()
        Dim port As Integer = FreePort()
        Dim listener As HttpListener = ForumServer.Start(port)
        Dim serving As New Thread(Sub() ForumServer.Serve(listener)) With {.IsBackground = True}
        serving.Start()
        Try
            Dim screen As frmMyPost = OpenScreen(port)
            Find(Of TextBox)(screen).Text = "My reply"
            Using boxes As New MessageBoxAnswerer("Yes")
                screen.MenuItem1.PerformClick()
                Application.DoEvents()
                Assert.Equal(1, boxes.Captions.Count)
            End Using
            Dim reply As String() = ForumServer.Replies.Last()
            Assert.Equal("42", reply(0))
            ' Index 0 is the thread and index 2 the text, as ForumServer.Keep stores them;
            ' StartsWith allows more text after the reply's line break.
            Assert.StartsWith("My reply" & vbCrLf, reply(2))
            Assert.True(screen.IsDisposed)
        Finally
            listener.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ARefusedReplyShowsTheFailureMessageAndKeepsTheScreen()
        Dim forum As New AnsweringForum("0")
        Dim screen As frmMyPost = OpenScreen(forum.Port)
        Find(Of TextBox)(screen).Text = "My reply"
        Using boxes As New MessageBoxAnswerer("Yes", "OK")
            screen.MenuItem1.PerformClick()
            Application.DoEvents()
            ' The confirmation, answered Yes, is followed by a second box with a different
            ' caption, answered OK.
            Assert.Equal(2, boxes.Captions.Count)
            Assert.NotEqual(boxes.Captions(0), boxes.Captions(1))
        End Using
        Assert.Equal(1, forum.Requests)
        Assert.False(screen.IsDisposed)
        screen.Close()
    End Sub

    <Fact>
    Public Sub APostAnsweredByTheForumPutsTheCursorBack()
        Dim forum As New AnsweringForum("1")
        ' Calls the forum directly, without going through the screen.
        Dim answer As Object = ForumClient.ForumHelpers.PostXmlRequest("127.0.0.1:" & forum.Port & "/forum", "<methodCall><methodName>get_config</methodName></methodCall>", Encoding.Default)

        Assert.IsType(Of Xml.XmlDocument)(answer)
        Assert.Same(Cursors.Default, Cursor.Current)
    End Sub

    <Fact>
    Public Sub AnsweringNoSendsNothing()
        Dim forum As New AnsweringForum("1")
        Dim screen As frmMyPost = OpenScreen(forum.Port)
        Find(Of TextBox)(screen).Text = "My reply"
        Using boxes As New MessageBoxAnswerer("No")
            screen.MenuItem1.PerformClick()
            Application.DoEvents()
            Assert.Equal(1, boxes.Captions.Count)
        End Using
        ' No request reaches the forum, so answering No stops before anything is posted.
        Assert.Equal(0, forum.Requests)
        Assert.False(screen.IsDisposed)
        screen.Close()
    End Sub

End Class
