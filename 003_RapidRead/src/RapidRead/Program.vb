Namespace RapidRead

    Module Program

        ''' <summary>
        ''' Opens the reply screen for a thread: App.exe forum-address thread-id
        ''' </summary>
        Sub Main(ByVal args() As String)
            ForumClient.ForumHelpers.LastPageUrl = args(0)
            Dim replyScreen As New frmMyPost
            replyScreen.SetPostData(args(1), "", "")
            Application.Run(replyScreen)
        End Sub

    End Module

End Namespace
