Imports RapidRead
Imports Xunit

Public Class ReplyScreenTests

    Private Shared Function Find(Of T As Control)(ByVal parent As Control) As T
        For Each child As Control In parent.Controls
            If TypeOf child Is T Then Return CType(child, T)
            Dim found As T = Find(Of T)(child)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub TheScreenOpensWithItsHeaderAndReplyBoxAndMenuItem4ClosesIt()
        Dim screen As New frmMyPost
        screen.Show()
        Application.DoEvents()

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

End Class
