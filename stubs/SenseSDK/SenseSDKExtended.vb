' Stand-in for the SenseSDKExtended controls: the header with its primary and secondary text, and
' a list row with a primary text, on plain WinForms.
Imports StedySoft.SenseSDK

Namespace SenseSDKExtended.SenseHeaderControlEx

    ''' <summary>A header showing a primary text above a smaller secondary text.</summary>
    Public Class HTCContactsStyle2
        Inherits Control

        Public Property PrimaryText As String = ""
        Public Property SecondaryText As String = ""
        Public Property SecondaryTextForeColor As Color = Color.Gray
        Public Property PrimaryTextAlignment As StringAlignment
        Public Property PrimaryTextFontSize As Single = 10
        Public Property SecondaryTextFontSize As Single = 8
        Public Property PrimaryTextFontStyle As FontStyle

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            Dim half As Integer = Height \ 2
            Using primaryFont As New Font(Font.FontFamily, PrimaryTextFontSize, PrimaryTextFontStyle),
                  secondaryFont As New Font(Font.FontFamily, SecondaryTextFontSize),
                  primaryBrush As New SolidBrush(ForeColor),
                  secondaryBrush As New SolidBrush(SecondaryTextForeColor),
                  format As New StringFormat With {.Alignment = PrimaryTextAlignment, .LineAlignment = StringAlignment.Far}
                e.Graphics.DrawString(PrimaryText, primaryFont, primaryBrush, New Rectangle(4, 0, Width - 8, half), format)
                e.Graphics.DrawString(SecondaryText, secondaryFont, secondaryBrush, New Rectangle(4, half, Width - 8, Height - half))
            End Using
            MyBase.OnPaint(e)
        End Sub
    End Class

End Namespace

Namespace SenseSDKExtended.SensePanelItemEx

    ''' <summary>A list row with a primary text.</summary>
    Public Class HTCContactsStyle4
        Inherits SenseListItem

        Public Sub New(ByVal name As String)
            MyBase.New(name)
        End Sub

        Public Property PrimaryText As String
    End Class

End Namespace
