' Shared state and helpers for a forum client. Module fields resolve resource folders next to the
' running assembly and load toolbar images on first use, choosing a variant by screen resolution.
' PostXmlRequest posts an XML request to a forum and returns either a decoded text value or the
' parsed response document. It also records the URL in LastPageUrl, which CacheImageFromUrl later
' reads to decide how to name cached images, so requests should run before image caching.
' SaveForums writes the ForumList entries to an XML file, protecting passwords with the Windows
' data protection API for the current user.
Imports System
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Collections
Imports System.Xml
Imports SenseSDKExtended
Imports StedySoft.SenseSDK
Imports Microsoft.WindowsCE.Forms
Imports System.Windows.Forms
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization
Imports System.Xml.Linq
Imports System.Drawing
Imports FBEntities
Imports FBEntities.Domain.Posting
Imports RapidRead

Namespace ForumClient

    Module ForumHelpers

        ''' <summary>
        ''' Takes the folder part of the assembly path by cutting at the last directory separator,
        ''' then appends a decoded suffix; for example "\Program Files\App\App.exe" gives "\Program
        ''' Files\App" plus the suffix.
        ''' </summary>
        Friend ResourcesDirectory As String = System.Reflection.Assembly.GetExecutingAssembly().Location.Substring(0, System.Reflection.Assembly.GetExecutingAssembly().Location.LastIndexOf(IO.Path.DirectorySeparatorChar)) + NativeHelpers.DecodeBase64("XABSAGUAcwBvAHUAcgBjAGUAcwBcAA==")
        ''' <summary>
        ''' Computed from the same assembly folder as ResourcesDirectory, with its own decoded
        ''' suffix; CacheImageFromUrl reads and writes its files here.
        ''' </summary>
        Friend RootDirectory As String = System.Reflection.Assembly.GetExecutingAssembly().Location.Substring(0, System.Reflection.Assembly.GetExecutingAssembly().Location.LastIndexOf(IO.Path.DirectorySeparatorChar)) + NativeHelpers.DecodeBase64("")

        ''' <summary>
        ''' These image fields are initialized when the module is first touched, so every image file
        ''' is read from disk before any helper here runs; the VGA flag picks which decoded file
        ''' name is used.
        ''' </summary>
        Friend PrimaryImage As Microsoft.Drawing.IImage = StedySoft.SenseSDK.DrawingCE.SenseAPIs.SenseImage.LoadIImageFromFile(ResourcesDirectory + (If(StedySoft.SenseSDK.DrawingCE.Resolution.ScreenIsVGA, NativeHelpers.DecodeBase64(""), NativeHelpers.DecodeBase64(""))) + NativeHelpers.DecodeBase64(""))
        Friend SecondaryImage As Microsoft.Drawing.IImage = StedySoft.SenseSDK.DrawingCE.SenseAPIs.SenseImage.LoadIImageFromFile(ResourcesDirectory + (If(StedySoft.SenseSDK.DrawingCE.Resolution.ScreenIsVGA, NativeHelpers.DecodeBase64(""), NativeHelpers.DecodeBase64(""))) + NativeHelpers.DecodeBase64(""))
        Friend TertiaryImage As Microsoft.Drawing.IImage = StedySoft.SenseSDK.DrawingCE.SenseAPIs.SenseImage.LoadIImageFromFile(ResourcesDirectory + (If(StedySoft.SenseSDK.DrawingCE.Resolution.ScreenIsVGA, NativeHelpers.DecodeBase64("RQB4AGkAdABCAHUAdAB0AG8AbgAuAFYARwBBAA=="), NativeHelpers.DecodeBase64("RQB4AGkAdABCAHUAdAB0AG8AbgAuAFEAVgBHAEEA"))) + NativeHelpers.DecodeBase64(""))
        Friend QuaternaryImage As Microsoft.Drawing.IImage = StedySoft.SenseSDK.DrawingCE.SenseAPIs.SenseImage.LoadIImageFromFile(ResourcesDirectory + (If(StedySoft.SenseSDK.DrawingCE.Resolution.ScreenIsVGA, NativeHelpers.DecodeBase64("SABUAEMAQQByAHIAbwB3AFMAdAB5AGwAZQAxAC4AUgBpAGcAaAB0AC4ARwByAGEAeQAuAFYARwBBAA=="), NativeHelpers.DecodeBase64("SABUAEMAQQByAHIAbwB3AFMAdAB5AGwAZQAxAC4AUgBpAGcAaAB0AC4ARwByAGEAeQAuAFEAVgBHAEEA"))) + NativeHelpers.DecodeBase64(""))
        Friend QuinaryImage As Microsoft.Drawing.IImage = StedySoft.SenseSDK.DrawingCE.SenseAPIs.SenseImage.LoadIImageFromFile(ResourcesDirectory + (If(StedySoft.SenseSDK.DrawingCE.Resolution.ScreenIsVGA, NativeHelpers.DecodeBase64(""), NativeHelpers.DecodeBase64(""))) + NativeHelpers.DecodeBase64(""))
        Friend SenaryImage As Microsoft.Drawing.IImage = StedySoft.SenseSDK.DrawingCE.SenseAPIs.SenseImage.LoadIImageFromFile(ResourcesDirectory + (If(StedySoft.SenseSDK.DrawingCE.Resolution.ScreenIsVGA, NativeHelpers.DecodeBase64("QQB2AGEAdABhAHIAQgB1AHQAdABvAG4ALgBWAEcAQQA="), NativeHelpers.DecodeBase64(""))) + NativeHelpers.DecodeBase64(""))
        Friend SeptenaryImage As Microsoft.Drawing.IImage = StedySoft.SenseSDK.DrawingCE.SenseAPIs.SenseImage.LoadIImageFromFile(ResourcesDirectory + (If(StedySoft.SenseSDK.DrawingCE.Resolution.ScreenIsVGA, NativeHelpers.DecodeBase64("TQBlAHMAcwBhAGcAZQBCAHUAdAB0AG8AbgAuAFYARwBBAA=="), NativeHelpers.DecodeBase64("TQBlAHMAcwBhAGcAZQBCAHUAdAB0AG8AbgAuAFEAVgBHAEEA"))) + NativeHelpers.DecodeBase64(""))
        ''' <summary>
        ''' Set by PostXmlRequest, with any trailing separator removed, before the request is sent;
        ''' CacheImageFromUrl tests it to choose a file-naming rule.
        ''' </summary>
        Friend LastPageUrl As String = ""
        Friend ReplySignature As String = NativeHelpers.DecodeBase64("UgBhAHAAaQBkAFIAZQBhAGQA")
        Friend DefaultPageSize As Integer = 10

        Friend OctonaryImage As Microsoft.Drawing.IImage
        ''' <summary>
        ''' Untyped list; SaveForums casts every element to ForumInfo, so any other element type
        ''' makes the save loop throw and is reported in a message box.
        ''' </summary>
        Friend ForumList As New ArrayList

        ''' <summary>
        ''' Declared without a return type, so it returns Object: a decoded String when the marker
        ''' path matches, otherwise the XmlDocument, and Nothing after an error has been shown. The
        ''' wait cursor is restored in Finally on every path.
        ''' </summary>
        Friend Function PostXmlRequest(ByVal forumUrl As String, ByVal requestXml As String, ByVal requestEncoding As Encoding)
            Cursor.Current = Cursors.WaitCursor

            Try

                ' Removes only one final character that matches the decoded constant, so an ending
                ' made of that character doubled still keeps one copy.
                If Mid(forumUrl, forumUrl.Length, 1) = NativeHelpers.DecodeBase64("LwA=") Then forumUrl = Mid(forumUrl, 1, forumUrl.Length - 1)

                ' Recorded before the network call, so a request that later fails still updates
                ' LastPageUrl.
                LastPageUrl = forumUrl

                ' Parsing first rejects malformed request XML with an exception before any network
                ' traffic happens.
                Dim requestDocument As Xml.Linq.XDocument = Xml.Linq.XDocument.Parse(requestXml)

                ' The full address is a decoded prefix, the trimmed forum URL and a decoded
                ' suffix; an invalid result makes the Uri constructor throw, which the Catch below
                ' reports.
                Dim responseText As String = WebDownloader.PostXml(New Uri(NativeHelpers.DecodeBase64("aAB0AHQAcAA6AC8ALwA=") + forumUrl + NativeHelpers.DecodeBase64("")), requestDocument)

                Dim responseDocument As New XmlDocument()
                responseDocument.LoadXml(responseText)


                Dim node As XmlNode
                Dim nodes As XmlNodeList



                ' Only when the request text contains the decoded marker is the response searched
                ' for a struct value; otherwise the whole document is returned.
                If InStr(requestXml, NativeHelpers.DecodeBase64("")) > 0 Then
                    nodes = responseDocument.SelectNodes(NativeHelpers.DecodeBase64("LwBtAGUAdABoAG8AZABSAGUAcwBwAG8AbgBzAGUALwBwAGEAcgBhAG0AcwAvAHAAYQByAGEAbQAvAHYAYQBsAHUAZQAvAHMAdAByAHUAYwB0AA=="))
                    ' The Return inside the loop means only the first matching node is used. It
                    ' reads the third child, then that child's second child, and decodes it with
                    ' this module's UTF-8 DecodeBase64. Missing children throw an exception, which
                    ' is reported by the Catch.
                    For Each node In nodes
                        Return DecodeBase64(node.ChildNodes.Item(2).ChildNodes(1).InnerText)
                    Next
                End If
                Return responseDocument


            Catch ex As Exception
                MsgBox(Err.Description)
            Finally
                Cursor.Current = Cursors.Default
            End Try
        End Function

        ''' <summary>
        ''' Returns the inner text of the second child of the first node matching xpath. A missing
        ''' node or fewer than two children raises an exception, and that case returns an empty
        ''' string.
        ''' </summary>
        Friend Function GetNodeText(ByVal parentNode As XmlNode, ByVal xpath As String)
            Try
                Return (parentNode.SelectSingleNode(xpath).ChildNodes(1).InnerText)
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Writes one element per ForumList entry with six children: name, URL, user name,
        ''' password, posts per page and the save flag. The success message appears only after every
        ''' write, Flush and Close have finished.
        ''' </summary>
        Friend Sub SaveForums()
            Try
                ' The file goes beside the assembly, found from CodeBase cut at the last decoded
                ' separator. A Nothing encoding makes XmlTextWriter write UTF-8, and an existing
                ' file is overwritten.
                Dim writer As New XmlTextWriter(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase.Substring(0, System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase.LastIndexOf(NativeHelpers.DecodeBase64("XAA="))) + NativeHelpers.DecodeBase64(""), Nothing)
                writer.WriteStartDocument()
                writer.WriteStartElement(NativeHelpers.DecodeBase64(""))
                For Each forumItem As ForumInfo In ForumList
                    writer.WriteStartElement(NativeHelpers.DecodeBase64(""))
                    writer.WriteStartElement(NativeHelpers.DecodeBase64("TgBhAG0AZQA="))
                    writer.WriteString(forumItem.Name)
                    writer.WriteEndElement()
                    writer.WriteStartElement(NativeHelpers.DecodeBase64("VQByAGwA"))
                    writer.WriteString(forumItem.Url)
                    writer.WriteEndElement()
                    writer.WriteStartElement(NativeHelpers.DecodeBase64("VQBzAGUAcgBuAGEAbQBlAA=="))
                    ' A user name that is Nothing also compares equal to "" in Visual Basic, so
                    ' both are replaced with the decoded constant.
                    writer.WriteString(CStr(IIf(forumItem.UserName = "", NativeHelpers.DecodeBase64(""), forumItem.UserName)))
                    writer.WriteEndElement()
                    writer.WriteStartElement(NativeHelpers.DecodeBase64("UABhAHMAcwB3AG8AcgBkAA=="))
                    ' Non-empty passwords are encrypted with ProtectedData under the CurrentUser
                    ' scope and no extra entropy, then Base64 encoded. Reading one back needs
                    ' FromBase64String, then Unprotect run as the same Windows user, then UTF-8
                    ' decoding.
                    writer.WriteString(CStr(If(forumItem.PassWord = "", NativeHelpers.DecodeBase64(""), Convert.ToBase64String(ProtectedData.Protect(Encoding.UTF8.GetBytes(forumItem.PassWord), Nothing, DataProtectionScope.CurrentUser)))))
                    writer.WriteEndElement()
                    writer.WriteStartElement(NativeHelpers.DecodeBase64("UABvAHMAdABQAGUAcgBQAGEAZwBlAA=="))
                    writer.WriteString(CStr(forumItem.PostsPerPage))
                    writer.WriteEndElement()
                    writer.WriteStartElement(NativeHelpers.DecodeBase64("UwBhAHYAZQBYAE0ATAA="))
                    ' CStr on a Boolean writes "True" or "False".
                    writer.WriteString(CStr(forumItem.saveXML))
                    writer.WriteEndElement()
                    writer.WriteEndElement()
                Next
                writer.WriteEndElement()
                writer.WriteEndDocument()
                writer.Flush()
                writer.Close()
                MsgBox(NativeHelpers.DecodeBase64("UwBhAHYAZQAgAHcAYQBzACAAcwB1AGMAYwBlAHMAcwBmAHUAbAAhAA=="))
            Catch er As Exception
                MsgBox(Err.Description)
            End Try
        End Sub

        ''' <summary>
        ''' Returns a 1-based position like InStr, or 0 when not found. For example, "abcde" with
        ''' "cd" checks positions 1 to 4 and returns 3. A search text longer than the text gives an
        ''' upper bound below 1, so the loop is skipped and 0 is returned.
        ''' </summary>
        Friend Function FindSubstringIndex(ByVal text As String, ByVal searchText As String)
            For position As Integer = 1 To Len(text) - Len(searchText) + 1
                If Mid(text, position, Len(searchText)) = searchText Then
                    Return position
                End If
            Next
            Return 0
        End Function

        ''' <summary>
        ''' Treats the input as Base64 of UTF-8 bytes. Invalid Base64, or a Nothing argument,
        ''' returns an empty string instead of throwing.
        ''' </summary>
        Friend Function DecodeBase64(ByVal encodedText As String) As Object
            Try
                Dim data As Byte() = System.Convert.FromBase64String(encodedText)
                Dim decodedText As String = System.Text.Encoding.UTF8.GetString(data, 0, data.Length)
                Return decodedText
            Catch e As Exception
                Return ""
            End Try
        End Function

        Friend Function BytesToUtf8(ByVal data() As Byte) As String
            Dim encoder As New System.Text.UTF8Encoding()
            Return encoder.GetString(data, 0, data.Length)
        End Function


        Friend Function StringToUtf8Bytes(ByVal text As String) As Byte()
            Dim encoder As New UTF8Encoding
            Return encoder.GetBytes(text)
        End Function

        ''' <summary>
        ''' The serializer is built for LoginUser although the parameter is Object. Passing any
        ''' other type makes Serialize throw, which shows a message and returns Nothing.
        ''' </summary>
        Friend Function SerializeLoginUser(ByVal user As Object) As String
            Try
                Dim result As String = Nothing
                Dim serializer As New XmlSerializer(GetType(LoginUser))
                Dim writer As XmlTextWriter
                Dim stream As New System.IO.MemoryStream
                writer = New XmlTextWriter(stream, System.Text.Encoding.UTF8)
                serializer.Serialize(writer, user)
                stream = CType(writer.BaseStream, System.IO.MemoryStream)
                result = BytesToUtf8(stream.ToArray())
                Return result
            Catch ex As Exception
                MsgBox(Err.Description)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Hashes the UTF-16 little-endian bytes of the text, not UTF-8, so the same text hashed as
        ''' UTF-8 gives a different result. The 16-byte MD5 digest always Base64-encodes to 24
        ''' characters.
        ''' </summary>
        Friend Function ComputeMd5Hash(ByVal text As String) As String
            Dim encoder As New UnicodeEncoding()
            Dim inputBytes() As Byte = encoder.GetBytes(text)
            Dim hasher As New MD5CryptoServiceProvider()
            Dim hashBytes() As Byte = hasher.ComputeHash(inputBytes)
            Return (System.Convert.ToBase64String(hashBytes))
        End Function

        ''' <summary>
        ''' Returns Object. It gives the cached path if the file already exists, or the path just
        ''' written when SaveFiles is True. It gives False when SaveFiles is False or when the
        ''' download or decode fails, so callers must check the type.
        ''' </summary>
        Friend Function CacheImageResource(ByVal imageUrl As String, ByVal fileName As String, Optional ByVal SaveFiles As Boolean = False)
            Try
                If IO.File.Exists(ResourcesDirectory + fileName + NativeHelpers.DecodeBase64("")) Then Return ResourcesDirectory + fileName + NativeHelpers.DecodeBase64("")
                Dim request As System.Net.HttpWebRequest = CType(WebRequest.Create(imageUrl), HttpWebRequest)
                ' The Using block disposes the response, bitmap and picture box on exit, so only
                ' the saved file outlives the call.
                Using response As System.Net.HttpWebResponse = CType(request.GetResponse(), HttpWebResponse), image As System.Drawing.Image = New Bitmap(response.GetResponseStream()), pictureBox As New PictureBox
                    response.Close()
                    pictureBox.Image = image
                    If SaveFiles Then
                        ' Creates the resources folder on first save so Image.Save has a place to
                        ' write.
                        If Not IO.Directory.Exists(ResourcesDirectory) Then IO.Directory.CreateDirectory(ResourcesDirectory)
                        ' Always saved as PNG, whatever extension the file name carries.
                        pictureBox.Image.Save(ResourcesDirectory + fileName + NativeHelpers.DecodeBase64(""), System.Drawing.Imaging.ImageFormat.Png)
                        Return ResourcesDirectory + fileName + NativeHelpers.DecodeBase64("")
                    End If
                End Using
            Catch ex As Exception
                MsgBox(Err.Description)
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Works like CacheImageResource but stores files under RootDirectory. When LastPageUrl
        ''' contains the decoded marker, ignoring case, the file name is taken from the tail of
        ''' imageUrl instead of the fileName argument.
        ''' </summary>
        Friend Function CacheImageFromUrl(ByVal imageUrl As String, ByVal fileName As String, Optional ByVal SaveFiles As Boolean = False)
            Try
                If InStr(LCase(LastPageUrl), NativeHelpers.DecodeBase64("bQB5AHAAaABvAG4AZQA=")) > 0 Then
                    ' The backward scan starts five characters before the end. For a 40-character
                    ' URL it starts at position 35, so a separator in positions 36 to 40 is not
                    ' used.
                    For index As Integer = imageUrl.Length - 5 To 0 Step -1
                        If Mid(imageUrl, index, 1) = NativeHelpers.DecodeBase64("LwA=") Then
                            fileName = Mid(imageUrl, index + 1, imageUrl.Length)
                            fileName = Replace(fileName, NativeHelpers.DecodeBase64(""), "")
                            ' After the decoded text is removed, GetFileName keeps only the final
                            ' path segment, so any remaining separators cannot point outside
                            ' RootDirectory.
                            fileName = IO.Path.GetFileName(fileName)
                            Exit For
                        End If
                    Next
                End If
                ' A cache hit returns at once, without any network request.
                If IO.File.Exists(RootDirectory + fileName) Then Return RootDirectory + fileName
                Dim request As System.Net.HttpWebRequest = CType(WebRequest.Create(imageUrl), HttpWebRequest)
                Using response As System.Net.HttpWebResponse = CType(request.GetResponse(), HttpWebResponse), image As System.Drawing.Image = New Bitmap(response.GetResponseStream()), pictureBox As New PictureBox
                    response.Close()
                    pictureBox.Image = image
                    If SaveFiles Then
                        If Not IO.Directory.Exists(RootDirectory) Then IO.Directory.CreateDirectory(RootDirectory)
                        pictureBox.Image.Save(RootDirectory + fileName, System.Drawing.Imaging.ImageFormat.Png)
                        Return RootDirectory + fileName
                    End If
                End Using
            Catch ex As Exception
                MsgBox(Err.Description)
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Any failure from the screen query surfaces as a plain Exception that carries only the
        ''' original message.
        ''' </summary>
        Friend Function IsVgaScreen() As Boolean
            Try
                Return StedySoft.SenseSDK.DrawingCE.Resolution.ScreenIsVGA
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Returns Object. Text matched by the decoded regular expression is removed first. Then
        ''' two decoded characters are replaced with decoded escape strings, several decoded control
        ''' characters are deleted, and Visual Basic Trim removes leading and trailing spaces.
        ''' </summary>
        Friend Function StripHtmlTags(ByVal html As String)
            Dim pattern As String = NativeHelpers.DecodeBase64("PAAoAC4AfABcAG4AKQArAD8APgA=")
            Dim tagRegex As New Regex(pattern)
            Dim result As String = tagRegex.Replace(html, "")
            result = Replace(result, NativeHelpers.DecodeBase64("PAA="), NativeHelpers.DecodeBase64("JgBsAHQAOwA="))
            result = Replace(result, NativeHelpers.DecodeBase64("PgA="), NativeHelpers.DecodeBase64("JgBnAHQAOwA="))
            result = Trim(Replace(Replace(Replace(Replace(Replace(result, NativeHelpers.DecodeBase64("CwA="), ""), NativeHelpers.DecodeBase64("CgA="), ""), NativeHelpers.DecodeBase64("AAA="), ""), NativeHelpers.DecodeBase64("CQA="), ""), NativeHelpers.DecodeBase64("CQA="), ""))
            tagRegex = Nothing
            Return result
        End Function

    End Module
End Namespace
