' A Windows CE reply form with a header and a scrolling list, which holds a divider, a multiline
' text box and a hidden checkbox. Load builds these controls and hooks the input panel's
' EnabledChanged event. That handler shrinks the text box and scrolls the list while the panel is
' up, and scrolls back when it hides; scrollOffset carries the amount between the two calls.
' SetPostData must run before MenuItem1_Click, which puts the stored values and the typed text
' into an XML request body and posts it. Closing empties the list, and Closed then disposes the
' controls and the form.
Imports Microsoft.WindowsCE.Forms
Imports StedySoft.SenseSDK
Imports StedySoft.SenseSDK.DrawingCE
Imports SenseSDKExtended
Imports SenseSDKExtended.SenseHeaderControlEx
Imports SenseSDKExtended.SensePanelItemEx
Imports System.Runtime.InteropServices
Imports System.Text

Namespace RapidRead
Public Class frmMyPost

#Region " Cursor "

    ''' <summary>
    ''' Native mouse_event from coredll; the constants below are its dwFlags bits, and a press is a
    ''' DOWN flag followed by the matching UP flag.
    ''' </summary>
    Declare Sub mouse_event Lib "coredll" Alias "mouse_event" (ByVal dwFlags As Long, ByVal dx As Long, ByVal dy As Long, ByVal cButtons As Long, ByVal dwExtraInfo As Long)
    Public Const MOUSEEVENTF_LEFTDOWN As Integer = &H2 ' left button down
    Public Const MOUSEEVENTF_LEFTUP As Integer = &H4 ' left button up
    Public Const MOUSEEVENTF_RIGHTDOWN As Integer = &H8 ' right button down
    Public Const MOUSEEVENTF_RIGHTUP As Integer = &H10 ' right button up

#End Region

#Region "Resize TextBoxes when SIP gets shown"

    Private lastText As String = String.Empty

    ''' <summary>
    ''' The integer literal 1 is implicitly converted, so this holds its string form.
    ''' </summary>
    Private currentPage As String = 1

    ''' <summary>
    ''' Prefix of the key that MenuItem1_Click uses to look up an item in senseList.
    ''' </summary>
    Private itemName As String = ""

    ''' <summary>
    ''' Set by other code in the assembly to pick the branch in MenuItem1_Click; 0 takes the first
    ''' branch and any other value the second.
    ''' </summary>
    Friend PostMode As Integer = 0

#End Region

#Region " Smooth Scrolling "

    Private totalGestureTime As Integer = 0

    '  Required declarations
    ' <summary>
    '  Implementation of the SHRGINFO structure.
    ' </summary>
    <StructLayout(LayoutKind.Sequential)> Protected Class SHRGINFO
        Public cbSize As UInteger
        Public hwndClient As IntPtr
        Public x, y As Integer
        Public dwFlags As UInteger
    End Class


    ' <summary>
    '  Import signature for the SHRecognizeGesture function
    ' </summary>
    <DllImport("aygshell")> _
    Private Shared Function SHRecognizeGesture(ByVal shrg As SHRGINFO) As UInteger
    End Function


    ' <summary>
    '  Import signature for the GetCapture function
    ' </summary>
    <DllImport("coredll")> _
    Private Shared Function GetCapture() As IntPtr
    End Function


    '  Context message constant
    ' <summary>
    '  The value output by SHRecognizeGesture when "Hold" gesture is
    '  recognized
    ' </summary>
    Protected Const GN_CONTEXTMENU As UInteger = 1000


    ' <summary>
    '  The value output by SHRecognizeGesture when we don't want the
    '  gesture to continue through to more default processing
    ' </summary>
    Protected Const SHRG_RETURNCMD As UInteger = 1

#End Region

    ''' <summary>
    ''' These list items are created with the form, so their names are set before Load adds them to
    ''' the list.
    ''' </summary>
    Dim checkboxItem As New SensePanelCheckboxItem(NativeHelpers.DecodeBase64("YwBoAGsASQBuAGMAbAB1AGQAZQBRAHUAbwB0AGUA"))
    Dim textboxItem As New SensePanelTextboxItem(NativeHelpers.DecodeBase64("dAB4AHQAUgBlAHAAbAB5AA=="))
    Dim dividerItem As New SensePanelDividerItem(NativeHelpers.DecodeBase64("SABlAGEAZABlAHIA"), NativeHelpers.DecodeBase64(""))

    ''' <summary>
    ''' Friend so other forms in the assembly can reach the header.
    ''' </summary>
    Friend senseHeader As New HTCContactsStyle2
    Private senseList As New SenseListControl

    Private statusText As String = ""

    ''' <summary>
    ''' Both values are filled only by SetPostData and are spliced as raw text into the XML body
    ''' built in MenuItem1_Click.
    ''' </summary>
    Private firstValue As String
    Private secondValue As String

    ''' <summary>
    ''' Pixels the list was scrolled up while the input panel was shown; the hide branch scrolls
    ''' back by this amount and then resets it to 0.
    ''' </summary>
    Dim scrollOffset As Integer = 0

    Private Sub frmMyPost_Closed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Closed
        ' Disposal of the list is wrapped on its own, so a failure there does not stop the header
        ' and the form from being disposed.
        Try
            senseList.Dispose()
        Catch ex As Exception
        End Try
        senseHeader.Dispose()
        Me.Dispose()
    End Sub

    Private Sub frmMyPost_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Runs before Closed, so the items are removed from the list before it is disposed.
        senseList.Clear()
    End Sub

    Private Sub frmMyPost_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' Every step sits in one Try with an empty Catch, so an exception silently skips the
        ' remaining setup, including adding the controls to the form.
        Try
            senseHeader.Dock = DockStyle.Top
            senseHeader.Location = New Point(0, 0)
            senseHeader.Name = NativeHelpers.DecodeBase64("")
            ' Header height is 75 on a VGA screen and 37 otherwise.
            senseHeader.Size = New Size(0, If(ForumClient.ForumHelpers.IsVgaScreen(), 75, 37))
            senseHeader.PrimaryText = NativeHelpers.DecodeBase64("")
            senseHeader.SecondaryText = NativeHelpers.DecodeBase64("cgBlAGcAaQBzAHQAZQByAGUAZAAgAHQAbwAgAFQAZQBEAGUAVgA=")
            senseHeader.SecondaryTextForeColor = Color.FromArgb(75, 75, 75)
            senseHeader.PrimaryTextAlignment = StringAlignment.Near
            senseHeader.PrimaryTextFontSize = 10
            senseHeader.SecondaryTextFontSize = 8
            senseHeader.PrimaryTextFontStyle = FontStyle.Regular

            senseList.Dock = DockStyle.Fill
            senseList.IsSecondaryScrollType = False
            senseList.Location = New Point(0, 200)
            senseList.MinimumMovement = 15
            senseList.Name = NativeHelpers.DecodeBase64("")
            senseList.ShowScrollIndicator = False
            senseList.TabIndex = 1
            senseList.ThreadSleep = 116
            senseList.TopIndex = 0
            senseList.Velocity = 0.9F
            senseList.Springback = 0
            ' This second assignment wins, so the scroll indicator ends up shown.
            senseList.ShowScrollIndicator = True
            AddHandler senseList.MouseDown, AddressOf senseList_MouseDown
            AddHandler senseList.DoubleClick, AddressOf senseList_DoubleClick

            textboxItem.LabelWidth = 25
            textboxItem.Height = 250
            textboxItem.LabelText = NativeHelpers.DecodeBase64("")
            textboxItem.Multiline = True
            textboxItem.ShowSeparator = False
            textboxItem.Text = ""
            textboxItem.WordWrap = True
            textboxItem.Visible = True
            textboxItem.ScrollBars = ScrollBars.Both

            checkboxItem.ButtonAnimation = True
            checkboxItem.ProcessEntireButton = True
            checkboxItem.SecondaryText = NativeHelpers.DecodeBase64("")
            checkboxItem.Status = ItemStatus.On
            ' Height works out to 37 + 4 = 41 on VGA and 19 + 2 = 21 otherwise.
            checkboxItem.Height = IIf(Resolution.ScreenIsVGA, 37, 19) + IIf(Resolution.ScreenIsVGA, 4, 2)
            checkboxItem.Visible = False
            AddHandler checkboxItem.OnStatusChanged, AddressOf checkboxItem_StatusChanged

            ' The order of AddItem sets the display order: divider, text box, then checkbox.
            senseList.AddItem(dividerItem)
            senseList.AddItem(textboxItem)
            senseList.AddItem(checkboxItem)

            StedySoft.SenseSDK.SIP.Enable(senseList.Handle)
            AddHandler sip.EnabledChanged, AddressOf sip_EnabledChanged

            Me.Controls.Add(senseHeader)
            Me.Controls.Add(senseList)
            ' Brings the fill-docked list to the front of the z-order after both controls are
            ' added.
            senseList.BringToFront()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub senseList_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
    End Sub

    Private Sub senseList_DoubleClick(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    Private Sub DoWork(ByVal state As Object)
    End Sub

    ''' <summary>
    ''' Only x and y are stored; MenuItem1_Click reads them, so this call must come first.
    ''' </summary>
    Friend Sub SetPostData(ByVal x As String, ByVal y As String, ByVal extra As String)
        firstValue = x
        secondValue = y
    End Sub

    Private Sub sip_EnabledChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim focusedItem As SenseListControl.ISenseListItem
        Dim itemBounds As Rectangle
        Dim availableHeight As Integer
        Try
            ' Shown branch: the text box is reset to 250 and then shrunk to fit above the panel.
            ' Example: working area 588, header 75 and panel 300 give 588 - 375 = 213, so the
            ' height becomes 213; with a 180-pixel panel, 333 keeps it at 250.
            If sip.Enabled Then
                focusedItem = senseList.FocusedItem
                textboxItem.Height = 250
                senseList.BeginUpdate()
                availableHeight = Screen.PrimaryScreen.WorkingArea.Height - (senseHeader.Height + (sip.Bounds.Bottom - sip.Bounds.Top))
                If availableHeight < 250 Then
                    textboxItem.Height = availableHeight
                End If
                senseList.EndUpdate()
                ' Lets the resize be laid out before the focused item's rectangle is read.
                Application.DoEvents()
                itemBounds = focusedItem.ClientRectangle
                ' Moves the item rectangle from list coordinates to form coordinates by adding the
                ' list's top.
                itemBounds.Offset(0, senseList.Bounds.Top)
                If TypeOf focusedItem Is SensePanelTextboxItem Then
                    If itemBounds.Bottom > sip.VisibleDesktop.Height Then
                        ' Example: item bottom 500 and visible desktop height 400 give an offset
                        ' of 100, so the list scrolls by -100 now and by +100 when the panel
                        ' hides. If no item has focus, the resulting exception is swallowed and
                        ' nothing scrolls.
                        scrollOffset = Math.Abs(sip.VisibleDesktop.Height - itemBounds.Bottom)
                        senseList.ScrollList(scrollOffset * -1)
                        senseList.Invalidate()
                    End If
                    Exit Sub
                End If
            Else
                If Not scrollOffset.Equals(0) Then
                    senseList.ScrollList(scrollOffset)
                    senseList.Invalidate()
                End If
                scrollOffset = 0
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub checkboxItem_StatusChanged()
    End Sub

    Private Sub MenuItem3_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuItem3.Click
        Try
            ' If the focused item is not an HTCContactsStyle4, the cast throws and the empty Catch
            ' skips opening frmPicLink.
            Dim item As HTCContactsStyle4 = CType(senseList.FocusedItem, HTCContactsStyle4)
            Dim link As String = item.PrimaryText
            Dim frm As New frmPicLink
            frm.Show()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuItem1.Click
        Application.DoEvents()
        ' Hides the input panel before the confirmation box; answering No leaves the form open
        ' with its text intact.
        sip.Enabled = False
        If SenseAPIs.SenseMessageBox.Show(NativeHelpers.DecodeBase64(""), NativeHelpers.DecodeBase64("UwBlAG4AZAAgAFAAbwBzAHQAPwA="), SenseMessageBoxButtons.YesNo) = DialogResult.No Then
            Exit Sub
        End If
        Cursor.Current = Cursors.WaitCursor
        Dim result As Object
        ' Looks the item up by itemName plus a decoded suffix. There is no Try in this method, so
        ' a failed cast propagates to the caller.
        Dim item As HTCContactsStyle4 = CType(senseList(itemName & NativeHelpers.DecodeBase64("IAA=")), HTCContactsStyle4)
        If PostMode = 0 Then
            Dim url As String = ForumClient.ForumHelpers.LastPageUrl
            ' The body joins decoded XML fragments with firstValue, secondValue, an empty string
            ' in Base64, and the text box content plus a decoded separator and ReplySignature,
            ' UTF-8 encoded and then Base64 encoded. The result is expected to be an XmlDocument.
            result = ForumClient.ForumHelpers.PostXmlRequest(url, NativeHelpers.DecodeBase64("PAA/AHgAbQBsACAAdgBlAHIAcwBpAG8AbgA9ACIAMQAuADAAIgA/AD4APABtAGUAdABoAG8AZABDAGEAbABsAD4APABtAGUAdABoAG8AZABOAGEAbQBlAD4AcgBlAHAAbAB5AF8AcABvAHMAdAA8AC8AbQBlAHQAaABvAGQATgBhAG0AZQA+ADwAcABhAHIAYQBtAHMAPgA8AHAAYQByAGEAbQA+ADwAdgBhAGwAdQBlAD4APABzAHQAcgBpAG4AZwA+AA==") & firstValue & NativeHelpers.DecodeBase64("") & secondValue & NativeHelpers.DecodeBase64("PAAvAHMAdAByAGkAbgBnAD4APAAvAHYAYQBsAHUAZQA+ADwALwBwAGEAcgBhAG0APgA8AHAAYQByAGEAbQA+ADwAdgBhAGwAdQBlAD4APABiAGEAcwBlADYANAA+AA==") & Convert.ToBase64String(Encoding.UTF8.GetBytes("")) & NativeHelpers.DecodeBase64("PAAvAGIAYQBzAGUANgA0AD4APAAvAHYAYQBsAHUAZQA+ADwALwBwAGEAcgBhAG0APgA8AHAAYQByAGEAbQA+ADwAdgBhAGwAdQBlAD4APABiAGEAcwBlADYANAA+AA==") & Convert.ToBase64String(Encoding.UTF8.GetBytes(textboxItem.Text & NativeHelpers.DecodeBase64("DQAKAA==") & ForumClient.ForumHelpers.ReplySignature)) & NativeHelpers.DecodeBase64("PAAvAGIAYQBzAGUANgA0AD4APAAvAHYAYQBsAHUAZQA+ADwALwBwAGEAcgBhAG0APgA8AC8AcABhAHIAYQBtAHMAPgA8AC8AbQBlAHQAaABvAGQAQwBhAGwAbAA+AA=="), Encoding.Default)
        Else
            Dim url As String = ForumClient.ForumHelpers.LastPageUrl
            ' Builds the body from the same pieces as the PostMode 0 branch.
            result = ForumClient.ForumHelpers.PostXmlRequest(url, NativeHelpers.DecodeBase64("PAA/AHgAbQBsACAAdgBlAHIAcwBpAG8AbgA9ACIAMQAuADAAIgA/AD4APABtAGUAdABoAG8AZABDAGEAbABsAD4APABtAGUAdABoAG8AZABOAGEAbQBlAD4AcgBlAHAAbAB5AF8AcABvAHMAdAA8AC8AbQBlAHQAaABvAGQATgBhAG0AZQA+ADwAcABhAHIAYQBtAHMAPgA8AHAAYQByAGEAbQA+ADwAdgBhAGwAdQBlAD4APABzAHQAcgBpAG4AZwA+AA==") & firstValue & NativeHelpers.DecodeBase64("") & secondValue & NativeHelpers.DecodeBase64("PAAvAHMAdAByAGkAbgBnAD4APAAvAHYAYQBsAHUAZQA+ADwALwBwAGEAcgBhAG0APgA8AHAAYQByAGEAbQA+ADwAdgBhAGwAdQBlAD4APABiAGEAcwBlADYANAA+AA==") & Convert.ToBase64String(Encoding.UTF8.GetBytes("")) & NativeHelpers.DecodeBase64("PAAvAGIAYQBzAGUANgA0AD4APAAvAHYAYQBsAHUAZQA+ADwALwBwAGEAcgBhAG0APgA8AHAAYQByAGEAbQA+ADwAdgBhAGwAdQBlAD4APABiAGEAcwBlADYANAA+AA==") & Convert.ToBase64String(Encoding.UTF8.GetBytes(textboxItem.Text & NativeHelpers.DecodeBase64("DQAKAA==") & ForumClient.ForumHelpers.ReplySignature)) & NativeHelpers.DecodeBase64("PAAvAGIAYQBzAGUANgA0AD4APAAvAHYAYQBsAHUAZQA+ADwALwBwAGEAcgBhAG0APgA8AC8AcABhAHIAYQBtAHMAPgA8AC8AbQBlAHQAaABvAGQAQwBhAGwAbAA+AA=="), Encoding.Default)
        End If
        Cursor.Current = Cursors.Default
        ' InStr is 1-based, so any match of the decoded marker anywhere in the response text
        ' counts as success and closes the form. Otherwise a message box is shown and the reply
        ' stays editable.
        If InStr(CType(result, System.Xml.XmlDocument).InnerText, NativeHelpers.DecodeBase64("MQA=")) > 0 Then
            Close()
        Else
            SenseAPIs.SenseMessageBox.Show(NativeHelpers.DecodeBase64("VABoAGUAcgBlACAAdwBhAHMAIABhACAAcAByAG8AYgBsAGUAbQAgAHcAaQB0AGgAIAB5AG8AdQByACAAcABvAHMAdAAhAA=="), NativeHelpers.DecodeBase64("UgBhAHAAaQBkAFIAZQBhAGQAIAAtACAATgBvAHQAIABzAGUAbgB0ACEA"), SenseMessageBoxButtons.OK)
        End If
    End Sub

    Private Sub MenuItem4_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuItem4.Click
        ' Closes without posting; the Closing and Closed handlers still clear the list and dispose
        ' the controls.
        Close()
    End Sub

End Class
End Namespace
