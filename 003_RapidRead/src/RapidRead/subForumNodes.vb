' Stores a forum id with its XML node list and, while being constructed, walks a fixed child path
' under the first node, turning each li element into a nested instance that is added to the shared
' list on Forums.ForumReader.
Imports System.Xml

Namespace RapidRead
Public Class subForumNodes
    Private forum_id As String
    Private xmlNodes As XmlNodeList
    Friend Sub New(ByVal forum_id As String, ByVal mxmlnode As XmlNodeList)
        Me.forum_id = forum_id
        Me.xmlNodes = mxmlnode

        Dim xnode As XmlNode
        ' The fixed indexes assume the first node has at least two children and that each deeper
        ' level has at least one.
        For Each xnode In mxmlnode.Item(0).ChildNodes(1).ChildNodes(0).ChildNodes(0).SelectNodes("li")
            Dim mforum_id = Forums.ForumReader.ReadAttribute(xnode, "")
            Try
                Dim mnode As New subForumNodes(mforum_id, xnode.SelectNodes(""))
                Forums.ForumReader.subFormlklist.Add(mnode)
            Catch
            End Try
        Next

    End Sub

    Friend Function getForum_id()
        Return Me.forum_id
    End Function

    Friend Function getXmlnode()
        Return Me.xmlNodes
    End Function
End Class
End Namespace
