''' <summary>
''' Holds shared helpers that need no instance state. DecodeBase64 turns Base64 text into bytes and
''' reads them as UTF-16 little-endian characters. Malformed Base64 input makes Convert throw a
''' FormatException. The other helpers return zero or Nothing, or do nothing.
''' </summary>
Friend Class NativeHelpers

    Private Shared Darkness As Boolean = False
    Private Shared Quality As Boolean = False
    Private Shared Bubbles As Boolean = False
    Private Shared HardwareAccel As Boolean


    Friend Shared Sub ApplyFlag(ByVal OnOrOff As Boolean)
    End Sub

    Friend Shared Function DecodeBase64(ByVal Base64 As String) As String

        Dim bytes As Byte() = System.Convert.FromBase64String(Base64)
        Dim toReturn As String = System.Text.Encoding.Unicode.GetString(bytes, 0, bytes.Length)
        Return toReturn
    End Function

    Friend Shared Function GetZero() As Integer
        Return 0
    End Function

    Friend Shared Sub DoNothing()


    End Sub

    Friend Shared Function GetNull() As Object
        Return Nothing
    End Function

End Class
