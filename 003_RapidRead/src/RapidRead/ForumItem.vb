' Holds a forum entry's type, name, URL, archive, style and XML flag, set together by the
' constructor. Each field is exposed through a Get/Set method pair typed as Object rather than
' through properties. Getters return the stored String or Boolean boxed as Object. Setters convert
' with CStr or CBool, so a value that cannot be converted throws InvalidCastException at the call.
Namespace RapidRead

    Public Class ForumItem

        Private _type As String = ""
        Private _name As String = ""
        Private _url As String = ""
        Private _archive As String = ""
        Private _Style As String = ""
        Private _xml As Boolean = False

        Public Sub New(ByVal [type] As String, ByVal name As String, ByVal url As String, ByVal archive As String, ByVal style As String, ByVal xml As Boolean)
            _type = [type]
            _name = name
            _url = url
            _archive = archive
            _Style = style
            _xml = xml
        End Sub

        Friend Function GetForumType() As Object
            Return _type
        End Function

        Friend Sub SetForumType(ByVal value As Object)
            _type = CStr(value)
        End Sub

        Friend Function GetName() As Object
            Return _name
        End Function

        Friend Sub SetName(ByVal value As Object)
            _name = CStr(value)
        End Sub

        Friend Function GetUrl() As Object
            Return _url
        End Function

        Friend Sub SetUrl(ByVal value As Object)
            _url = CStr(value)
        End Sub

        Friend Function GetArchive() As Object
            Return _archive
        End Function

        Friend Sub SetArchive(ByVal value As Object)
            _archive = CStr(value)
        End Sub

        Friend Function GetStyle() As Object
            Return _Style
        End Function

        Friend Sub SetStyle(ByVal value As Object)
            _Style = CStr(value)
        End Sub

        Friend Function GetXml() As Object
            Return _xml
        End Function

        ''' <summary>
        ''' CBool accepts Booleans, numbers (non-zero gives True) and the strings "True" or "False".
        ''' Any other string throws InvalidCastException.
        ''' </summary>
        Friend Sub SetXml(ByVal value As Object)
            _xml = CBool(value)
        End Sub

    End Class

End Namespace
