Namespace RapidRead

    ''' <summary>
    ''' The screen that the reply screen's context menu opens for a post's pictures and links.
    ''' </summary>
    Public Class frmPicLink
        Inherits Form
    End Class

End Namespace
