' Drives an embedded web browser through a tax payment portal: it opens the deposit page, clicks a
' named link, then fills the form that loads from shared account values. A button click borrows
' Form1's browser and starts tmrLoad. tmrLoad waits for the status text to read Done, clicks the
' link and hands over to TmrFillDetails. TmrFillDetails waits until DocumentCompleted has set
' PageLoaded and the status reads Done again, then runs FillDetails once. The two timers, pIE1,
' pIEdoc and PageLoaded are the shared state, and each stage relies on the one before it having
' set them.
Imports VB = Microsoft.VisualBasic
Public Class frmAutoClick
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Assigned in cmdAutoClick_Click; because it is WithEvents, that assignment is what connects
    ''' the browser's DocumentCompleted event to pIE1_DocumentCompleted.
    ''' </summary>
    Dim WithEvents pIE1 As WebBrowser
    ''' <summary>
    ''' The live DOM of the current page, refreshed by each timer just before use, so FillDetails
    ''' and GetSelectedIndex read the page that has just finished loading.
    ''' </summary>
    Dim pIEdoc As mshtml.HTMLDocument
    ''' <summary>
    ''' Set only by DocumentCompleted and cleared by tmrLoad just before its click; TmrFillDetails
    ''' does nothing until it is true.
    ''' </summary>
    Dim PageLoaded As Boolean

    Public Sub cmdAutoClick_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdAutoClick.Click
        On Error GoTo Err_cmdAutoClick_Click

        ' The browser belongs to Form1, so the size, position and visibility set below act within
        ' that form.
        pIE1 = Form1.WebBrowser1
        pIE1.Name = "pIE1"

        ' This Sets the  page to the challan deposit page
        pIE1.Navigate(New System.Uri(If(System.Configuration.ConfigurationManager.AppSettings("TinPortal"), "https://onlineservices.tin.nsdl.com") & "/etaxnew/tdsnontds.jsp"))

        ' Sized to Form1 and placed at its top-left corner so the page covers the form while the
        ' steps run.
        pIE1.Height = Form1.Height
        pIE1.Width = Form1.Width
        ' this timer would Invoke the Click link routine.
        tmrLoad.Enabled = True

        pIE1.Location = New System.Drawing.Point(0, 0)
        pIE1.BringToFront()
        pIE1.Visible = True

        Exit Sub
Err_cmdAutoClick_Click:
        ' A failure before tmrLoad is enabled leaves the whole sequence unstarted.
        MsgBox(Err.Description)
    End Sub


    ''' <summary>
    ''' Clicks the first link whose outer text, with leading and trailing spaces removed, equals
    ''' LinkText, then stops; if none matches it returns quietly and the caller carries on
    ''' regardless.
    ''' </summary>
    Public Sub ClickLink(ByRef doc As Object, ByRef LinkText As String)
        On Error GoTo Err_ClickLink

        For intCounter = 0 To doc.links.Length - 1
            Dim objLink As Object = doc.links(intCounter)
            ' Example: a link whose text is "  ABC  " matches LinkText "ABC".
            If (LTrim(RTrim(objLink.outerText)) = LinkText) Then
                ' This is used to call the click Function on collection
                ' object element .the click event should call a javascript
                ' function in the IE browser which loads or posts.
                doc.links(intCounter).Click()
                Exit Sub
            End If

        Next

        Exit Sub
Err_ClickLink:
        ' Errors are reported here and not passed up, so tmrLoad still switches to the fill timer
        ' after a failed click.
        MsgBox(Err.Description)
    End Sub

    Private Sub tmrLoad_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles tmrLoad.Tick
        On Error GoTo Err_tmrLoad_Timer

        ' Until the status starts with Done, each tick returns and the next tick tries again.
        If VB.Left(pIE1.StatusText, 4) = "Done" Then
            ' sets the pIEdoc document object with the current document object in the browser (IEControl)
            pIEdoc = pIE1.Document.DomDocument

            ' Cleared before the click, so the fill step waits for the page that the click loads,
            ' not the "Done" that the status still shows for this one.
            PageLoaded = False
            Call ClickLink(pIEdoc, "CHALLAN NO./ITNS 281")
            ' Stop this timer before starting the fill timer, so the link is clicked only once.
            tmrLoad.Enabled = False
            TmrFillDetails.Enabled = True
        End If

        Exit Sub
Err_tmrLoad_Timer:
        MsgBox(Err.Description)
        ' Stopped on error so the message box does not reappear on every tick.
        tmrLoad.Enabled = False
    End Sub

    ''' <summary>
    ''' Walks every element of every form on the page, skipping hidden inputs, and acts by element
    ''' name: text boxes get the shared account strings, radio buttons are clicked when both name
    ''' and value match, and any other element with a handled name is treated as a list whose option
    ''' is chosen by text. Elements with other names are left alone.
    ''' </summary>
    Public Sub FillDetails()
        On Error GoTo Err_FillDetails

        Dim intForm As Object
        Dim intField As Object
        Dim intX As Object
        For intForm = 0 To pIEdoc.forms.length - 1
            For intField = 0 To pIEdoc.forms.item(intForm).Length - 1
                If pIEdoc.forms.item(intForm).item(intField).Type <> "hidden" Then
                    If pIEdoc.forms.item(intForm).item(intField).Type = "text" Or pIEdoc.forms.item(intForm).item(intField).Type = "radio" Then
                        If pIEdoc.forms.item(intForm).item(intField).Type = "radio" Then
                            If pIEdoc.forms.item(intForm).item(intField).Name = "MajorHead" And pIEdoc.forms.item(intForm).item(intField).Value = strAcDedType Then
                                ' Tick the Deposit Type Radio Button i.e Company or Others
                                ' set the heading = "income tax" radio button
                                pIEdoc.forms.item(intForm).item(intField).Click()
                            Else
                                If pIEdoc.forms.item(intForm).item(intField).Name = "MinorHead" And pIEdoc.forms.item(intForm).item(intField).Value = "200" Then
                                    ' Tick the Proposed radio Button (tagline)
                                    ' choose the selected heading to be deposite
                                    pIEdoc.forms.item(intForm).item(intField).Click()
                                End If
                            End If
                        Else
                            If pIEdoc.forms.item(intForm).item(intField).Type = "text" Then
                                If pIEdoc.forms.item(intForm).item(intField).Name = "TAN" Then
                                    pIEdoc.forms.item(intForm).item(intField).Value = strAcTANNo
                                ElseIf pIEdoc.forms.item(intForm).item(intField).Name = "Name" Then
                                    pIEdoc.forms.item(intForm).item(intField).Value = strAcFullName
                                ElseIf pIEdoc.forms.item(intForm).item(intField).Name = "Add_Line1" Then
                                    pIEdoc.forms.item(intForm).item(intField).Value = strAcFLATNO
                                ElseIf pIEdoc.forms.item(intForm).item(intField).Name = "Add_Line2" Then
                                    pIEdoc.forms.item(intForm).item(intField).Value = strAcBUILDING
                                ElseIf pIEdoc.forms.item(intForm).item(intField).Name = "Add_Line3" Then
                                    pIEdoc.forms.item(intForm).item(intField).Value = strAcROAD
                                ElseIf pIEdoc.forms.item(intForm).item(intField).Name = "Add_Line4" Then
                                    pIEdoc.forms.item(intForm).item(intField).Value = strAcAREA
                                ElseIf pIEdoc.forms.item(intForm).item(intField).Name = "Add_Line5" Then
                                    pIEdoc.forms.item(intForm).item(intField).Value = strAcCITY
                                ElseIf pIEdoc.forms.item(intForm).item(intField).Name = "Add_PIN" Then
                                    pIEdoc.forms.item(intForm).item(intField).Value = strAcPIN
                                End If
                            End If
                        End If
                    Else
                        ' Reached for every element that is not hidden, text or radio, such as a
                        ' select list; only the three names below are changed.
                        If pIEdoc.forms.item(intForm).item(intField).Name = "Add_State" Then
                            For intX = 0 To pIEdoc.forms.item(intForm).item(intField).Options.Length - 1
                                ' Option text is trimmed and both sides are upper-cased, so the
                                ' match ignores case and surrounding spaces; each matching option
                                ' is selected in turn, so the last match is the one left selected.
                                If UCase(Trim(pIEdoc.forms.item(intForm).item(intField).Options(intX).Text)) = UCase(strAcSTATE) Then
                                    pIEdoc.forms.item(intForm).item(intField).selectedIndex = intX
                                End If
                            Next
                        Else
                            If pIEdoc.forms.item(intForm).item(intField).Name = "AssessYear" Then
                                For intX = 0 To pIEdoc.forms.item(intForm).item(intField).Options.Length - 1
                                    If UCase(Trim(pIEdoc.forms.item(intForm).item(intField).Options(intX).Text)) = UCase(strAcAssYear) Then
                                        pIEdoc.forms.item(intForm).item(intField).selectedIndex = intX
                                    End If
                                Next
                            Else
                                If pIEdoc.forms.item(intForm).item(intField).Name = "NaturePayment" Then
                                    For intX = 0 To pIEdoc.forms.item(intForm).item(intField).Options.Length - 1
                                        ' Only the first three characters of the option text are
                                        ' compared, trimmed after cutting. Example: option "ABC
                                        ' Something" gives "ABC", which matches strAcTds "abc".
                                        If UCase(Trim(VB.Left(pIEdoc.forms.item(intForm).item(intField).Options(intX).Text, 3))) = UCase(strAcTds) Then
                                            pIEdoc.forms.item(intForm).item(intField).selectedIndex = intX
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Next


        Exit Sub
Err_FillDetails:
        MsgBox(Err.Description)
        ' An error stops the fill timer, so the fill is not retried and the form may be left
        ' partly filled.
        TmrFillDetails.Enabled = False
    End Sub

    ''' <summary>
    ''' Returns the index of the first option of field intFld in form intFrm whose trimmed text
    ''' matches strVal ignoring case. With no match, or after an error, it returns 0, the Short
    ''' default. It reads pIEdoc, not Obj, so pIEdoc must already be set.
    ''' </summary>
    Public Function GetSelectedIndex(ByRef Obj As Object, ByVal intFrm As Short, ByVal intFld As Short, ByRef strVal As Object) As Short
        On Error GoTo Err_GetSelectedIndex

        For intX = 0 To pIEdoc.forms.item(intFrm).item(intFld).Options.Length - 1
            If UCase(Trim(pIEdoc.forms.item(intFrm).item(intFld).Options(intX).Text)) = UCase(strVal) Then
                GetSelectedIndex = intX
                Exit Function
            End If
        Next

        Exit Function

Err_GetSelectedIndex:
        MsgBox(Err.Description)
        TmrFillDetails.Enabled = False
    End Function

    Private Sub TmrFillDetails_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles TmrFillDetails.Tick
        On Error GoTo Err_TmrFillDetails_Timer

        ' PageLoaded is needed because, right after the click, the status can still read Done from
        ' the previous page; together the two checks wait for the new page to complete.
        If PageLoaded And VB.Left(pIE1.StatusText, 4) = "Done" Then
            ' sets the pIEdoc document object with the current document object in the browser (IEControl)
            pIEdoc = pIE1.Document.DomDocument

            Call FillDetails()
            ' Disabled after one successful pass so the fill runs only once.
            TmrFillDetails.Enabled = False
        End If

        Exit Sub
Err_TmrFillDetails_Timer:
        MsgBox(Err.Description)
        TmrFillDetails.Enabled = False
    End Sub


    Private Sub pIE1_DocumentCompleted(ByVal sender As Object, ByVal e As WebBrowserDocumentCompletedEventArgs) Handles pIE1.DocumentCompleted
        ' Set for any document completion the browser reports.
        PageLoaded = True
    End Sub

    Private Sub frmAutoClick_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
    End Sub
End Class
