Namespace FBEntities.Domain.Posting

    ''' <summary>
    ''' The user whom ForumHelpers.SerializeLoginUser writes as XML.
    ''' </summary>
    Public Class LoginUser
    End Class

End Namespace
