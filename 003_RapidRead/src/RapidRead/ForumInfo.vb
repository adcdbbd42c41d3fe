' Holds one configured forum's name, address, credentials, page size and XML-saving flag as plain
' read/write properties. SaveForums reads each property when writing the forum list to disk. The
' XmlRoot attribute names the serialized root element Forum and does not allow a nil root.
Namespace RapidRead

    <System.Xml.Serialization.XmlRootAttribute(ElementName:="Forum", IsNullable:=False)> _
    Public Class ForumInfo

        ''' <summary>
        ''' Stores each argument as given, with no validation; PostsNumber becomes PostsPerPage.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal url As String, ByVal username As String, _
        ByVal password As String, ByVal PostsNumber As Integer, ByVal saveXML As Boolean)

            _name = name
            _url = url
            _username = username
            _password = password
            _postsPerPage = PostsNumber
            _saveXML = saveXML
        End Sub

        Private _name As String
        Public Property Name() As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                _name = value
            End Set
        End Property

        Private _url As String
        Public Property Url() As String
            Get
                Return _url
            End Get
            Set(ByVal value As String)
                _url = value
            End Set
        End Property

        Private _username As String
        Public Property UserName() As String
            Get
                Return _username
            End Get
            Set(ByVal value As String)
                _username = value
            End Set
        End Property

        ''' <summary>
        ''' The password is held in plain text here; it is encrypted only when SaveForums writes it
        ''' to the file.
        ''' </summary>
        Private _password As String
        Public Property PassWord() As String
            Get
                Return _password
            End Get
            Set(ByVal value As String)
                _password = value
            End Set
        End Property

        ''' <summary>
        ''' SaveForums writes this value with CStr, so any Integer, including zero or a negative
        ''' number, is saved unchanged.
        ''' </summary>
        Private _postsPerPage As Integer
        Public Property PostsPerPage() As Integer
            Get
                Return _postsPerPage
            End Get
            Set(ByVal value As Integer)
                _postsPerPage = value
            End Set
        End Property

        ''' <summary>
        ''' Defaults to False, but the constructor always overwrites it with its saveXML argument.
        ''' </summary>
        Private _saveXML As Boolean = False
        Public Property saveXML() As Boolean
            Get
                Return _saveXML
            End Get
            Set(ByVal value As Boolean)
                _saveXML = value
            End Set
        End Property

    End Class

End Namespace
