' Stand-in for the StedySoft Sense SDK's drawing and dialog helpers and the device's
' Microsoft.Drawing.IImage, on plain WinForms: the message box is the framework's, and an image is
' a Bitmap read from its file.
Namespace StedySoft.SenseSDK.DrawingCE

    Public Class Resolution
        ''' <summary>True when the screen is at least 480 pixels wide.</summary>
        Public Shared ReadOnly Property ScreenIsVGA() As Boolean
            Get
                Return Screen.PrimaryScreen.Bounds.Width >= 480
            End Get
        End Property
    End Class

    Public Enum SenseMessageBoxButtons
        OK = 0
        YesNo = 3
    End Enum

    Public Class SenseAPIs

        Public Class SenseMessageBox
            ''' <summary>A modal dialog with those buttons; returns the one pressed.</summary>
            Public Shared Function Show(ByVal text As String, ByVal caption As String, ByVal buttons As SenseMessageBoxButtons) As DialogResult
                Return MessageBox.Show(text, caption, If(buttons = SenseMessageBoxButtons.YesNo, MessageBoxButtons.YesNo, MessageBoxButtons.OK))
            End Function
        End Class

        Public Class SenseImage
            ''' <summary>The image in that file, or Nothing when the file can't be read.</summary>
            Public Shared Function LoadIImageFromFile(ByVal path As String) As Microsoft.Drawing.IImage
                Try
                    Return New FileImage(New Bitmap(New MemoryStream(File.ReadAllBytes(path))))
                Catch ex As Exception
                    Return Nothing
                End Try
            End Function
        End Class

        Private Class FileImage
            Implements Microsoft.Drawing.IImage

            Public ReadOnly Image As Bitmap

            Public Sub New(ByVal image As Bitmap)
                Me.Image = image
            End Sub
        End Class

    End Class

End Namespace

Namespace Microsoft.Drawing
    ''' <summary>An image loaded by SenseImage.</summary>
    Public Interface IImage
    End Interface
End Namespace
