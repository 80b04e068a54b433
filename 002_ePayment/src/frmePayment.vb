''' <summary>
''' Reads fifteen tilde-separated account values from the command line, opens a tax payment page in
''' the embedded browser and fills that page's form from those values. Load parses the arguments and
''' calls AutoClick only when the count is exactly right. AutoClick makes two navigations in turn.
''' Before each next step it waits for blnComplete, which the DocumentCompleted handler sets. It
''' then hands the loaded DOM to FillDetails through pIEdoc. FillDetails matches every form element
''' by type and name. GetSelectedIndex is a separate lookup of option text in one select element.
''' </summary>
Public Class frmePayment

    ''' <summary>
    ''' WithEvents lets the Handles clause on pIE1_DocumentCompleted take effect once AutoClick
    ''' assigns the designer's browser to this field.
    ''' </summary>
    Private WithEvents pIE1 As WebBrowser
    ''' <summary>
    ''' Set by AutoClick after the second load, and read late-bound by FillDetails and
    ''' GetSelectedIndex, so neither works before AutoClick has run.
    ''' </summary>
    Dim pIEdoc As mshtml.HTMLDocument
    Dim PageLoaded As Boolean
    ''' <summary>
    ''' The DocumentCompleted handler raises this flag and AutoClick clears it; both wait loops spin
    ''' on it.
    ''' </summary>
    Dim blnComplete As Boolean


    ''' <summary>
    ''' Command returns the raw argument string, which is split on '~'. UBound 14 means exactly
    ''' fifteen parts; for example, "a~b" gives UBound 1 and the form is left blank with no message.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim tncode() As String

        If Microsoft.VisualBasic.Command <> "" Then
            tncode = Microsoft.VisualBasic.Command.Split("~"c)

            If UBound(tncode) = 14 Then
                ' The position of each part fixes its meaning, so a value that itself contains '~'
                ' shifts every later field and changes the count.
                strAcDedType = tncode(0)
                strAcTds = tncode(1)
                strAcAssYear = tncode(2)
                strAcTANNo = tncode(3)
                strAcFullName = tncode(4)
                strAcFLATNO = tncode(5)
                strAcBUILDING = tncode(6)
                strAcROAD = tncode(7)
                strAcAREA = tncode(8)
                strAcCITY = tncode(9)
                strAcSTATE = tncode(10)
                strAcPIN = tncode(11)
                strAcBank = tncode(12)
                strAcEmail = tncode(13)
                strAcMobile = tncode(14)

                ' Called only after all fifteen shared values are set, because FillDetails reads
                ' them.
                AutoClick()

            End If
        End If

    End Sub

Private Sub AutoClick()
        ' Add refererece to the Microsoft HTML type library:
        ' Project | Add Reference | COM | Microsoft HTML Object
        Try
            ' Assigning the designer control to the WithEvents field is what connects the
            ' DocumentCompleted handler to it.
            pIE1 = WebBrowser1
            pIE1.Name = "pIE1"
            ' Each flag is cleared before its navigation, so a load that completes during the
            ' DoEvents after it still ends the wait.
            blnComplete = False
            ' When the EPaymentPortal app setting is missing, AppSettings returns Nothing and If()
            ' falls back to the built-in base; the page path is appended in both cases.
            pIE1.Navigate(New Uri(If(System.Configuration.ConfigurationManager.AppSettings("EPaymentPortal"), "https://onlineservices.tin.egov-nsdl.com") & "/etaxnew/tdsnontds.jsp"))
            pIE1.Height = Me.Height
            pIE1.Width = Me.Width
            pIE1.Location = New System.Drawing.Point(0, 0)
            pIE1.BringToFront()
            pIE1.Visible = True
            ' The browser loads and raises DocumentCompleted on this UI thread, so the loop must
            ' pump messages or the flag would never be set and the form would hang.
            System.Windows.Forms.Application.DoEvents()
            While Not blnComplete
                System.Windows.Forms.Application.DoEvents()
            End While
            blnComplete = False
            ' Runs a function of the loaded page through a javascript: URL; the loop below waits
            ' for the next DocumentCompleted after it.
            pIE1.Navigate("javascript:sendRequest(281);")
            System.Windows.Forms.Application.DoEvents()
            While Not blnComplete
                System.Windows.Forms.Application.DoEvents()
            End While
            ' DomDocument exposes the MSHTML document so its forms collection can be walked
            ' late-bound.
            pIEdoc = pIE1.Document.DomDocument
            FillDetails()
        Catch ex As Exception
            MessageBox.Show(Microsoft.VisualBasic.Err.Description, "ePayment", MessageBoxButtons.OK, MessageBoxIcon.Hand)
        End Try
    End Sub

''' <summary>
''' Every local is Object, so each member access is resolved at run time; a missing member throws
''' and ends the whole walk in the Catch below.
''' </summary>
Public Sub FillDetails()
        Dim frms As Object
        Dim flds As Object
        Dim i As Object
        Dim j As Object
        Dim strVal As Object
        Dim strName As Object
        Dim Options As Object
        Dim intIndx As Object
        Try
            For i = 0 To pIEdoc.forms.length - 1
                For j = 0 To pIEdoc.forms.item(i).Length - 1
                    ' MSHTML reports tagName in upper case; Or evaluates both sides, so both reads
                    ' always happen.
                    If pIEdoc.forms.item(i)(j).tagname = "INPUT" Or pIEdoc.forms.item(i)(j).tagname = "SELECT" Then
                        If pIEdoc.forms.item(i)(j).Type = "text" Or pIEdoc.forms.item(i)(j).Type = "radio" Or pIEdoc.forms.item(i)(j).Type = "email" Or pIEdoc.forms.item(i)(j).Type = "number" Or _
                           pIEdoc.forms.item(i)(j).Type = "select-one" Then
                            If pIEdoc.forms.item(i)(j).Type = "radio" Then
                                If pIEdoc.forms.item(i)(j).Name = "MajorHead" And pIEdoc.forms.item(i)(j).Value = strAcDedType Then
                                    ' Click both checks the radio and fires the page's click
                                    ' handling for it.
                                    pIEdoc.forms.item(i)(j).Click()
                                ElseIf pIEdoc.forms.item(i)(j).Name = "MinorHead" And pIEdoc.forms.item(i)(j).Value = "200" Then  'Company-200
                                    pIEdoc.forms.item(i)(j).Click()
                                End If
                            ElseIf pIEdoc.forms.item(i)(j).Type = "text" Then
                                ' Text inputs are matched by exact name; any other name is left
                                ' untouched.
                                Select Case pIEdoc.forms.item(i)(j).Name
                                    Case "TAN"
                                        pIEdoc.forms.item(i)(j).Value = strAcTANNo
                                    Case "Name"
                                        pIEdoc.forms.item(i)(j).Value = strAcFullName
                                    Case "Add_Line1"
                                        pIEdoc.forms.item(i)(j).Value = strAcFLATNO
                                    Case "Add_Line2"
                                        pIEdoc.forms.item(i)(j).Value = strAcBUILDING
                                    Case "Add_Line3"
                                        pIEdoc.forms.item(i)(j).Value = strAcROAD
                                    Case "Add_Line4"
                                        pIEdoc.forms.item(i)(j).Value = strAcAREA
                                    Case "Add_Line5"
                                        pIEdoc.forms.item(i)(j).Value = strAcCITY
                                End Select
                            ElseIf pIEdoc.forms.item(i)(j).Type = "email" Then
                                Select Case pIEdoc.forms.item(i)(j).Name
                                    Case "Add_EMAIL"
                                        pIEdoc.forms.item(i)(j).Value = strAcEmail
                                End Select
                            ElseIf pIEdoc.forms.item(i)(j).Type = "number" Then
                                Select Case pIEdoc.forms.item(i)(j).Name
                                    Case "Add_PIN"
                                        pIEdoc.forms.item(i)(j).Value = strAcPIN
                                    Case "Add_MOBILE"
                                        pIEdoc.forms.item(i)(j).Value = strAcMobile
                                End Select
                            ElseIf pIEdoc.forms.item(i)(j).Type = "select-one" Then
                                Select Case pIEdoc.forms.item(i)(j).Name
                                    Case "Add_State"
                                        ' No Exit For, so the last matching option wins and no
                                        ' match keeps the page's current choice; strAcSTATE
                                        ' "delhi" matches an option text of " Delhi ".
                                        For intIndx = 0 To pIEdoc.forms.item(i)(j).Options.Length - 1
                                            With pIEdoc.forms.item(i)(j).Options(intIndx)
                                                If UCase(Trim(.Text)) = UCase(strAcSTATE) Then
                                                    pIEdoc.forms.item(i)(j).selectedIndex = intIndx
                                                End If
                                            End With
                                        Next
                                    Case "NaturePayment"
                                        For intIndx = 0 To pIEdoc.forms.item(i)(j).Options.Length - 1
                                            With pIEdoc.forms.item(i)(j).Options(intIndx)
                                                ' Only the first three characters of each option
                                                ' text are compared; an option text of "ABC rest"
                                                ' matches strAcTds "abc".
                                                If UCase(Trim(Strings.Left(.Text, 3))) = UCase(strAcTds) Then
                                                    pIEdoc.forms.item(i)(j).selectedIndex = intIndx
                                                End If
                                            End With
                                        Next
                                    Case "AssessYear"
                                        For intIndx = 0 To pIEdoc.forms.item(i)(j).Options.Length - 1
                                            With pIEdoc.forms.item(i)(j).Options(intIndx)
                                                ' Only the option text is upper-cased, so
                                                ' strAcAssYear must match the trimmed text in its
                                                ' upper-case form.
                                                If UCase(Trim(.Text)) = strAcAssYear Then
                                                    pIEdoc.forms.item(i)(j).selectedIndex = intIndx
                                                End If
                                            End With
                                        Next
                                End Select
                            End If
                        ElseIf pIEdoc.forms.item(i)(j).Name = "Add_State" Then
                        ElseIf pIEdoc.forms.item(i)(j).Name = "NaturePayment" Then
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
            ' A failure on any element leaves that element and all later ones unfilled.
            MessageBox.Show(Microsoft.VisualBasic.Err.Description, "ePayment", MessageBoxButtons.OK, MessageBoxIcon.Hand)
        End Try
    End Sub

    ''' <summary>
    ''' Scans the options of element intFld in form intFrm and returns the index of the first whose
    ''' trimmed text equals strVal, ignoring case; with no match the Short result stays 0.
    ''' </summary>
    Function GetSelectedIndex(ByRef Obj As Object, ByVal intFrm As Short, ByVal intFld As Short, ByRef strVal As Object) As Short
        'Purpose:To enable the user to select existing value from combo box
        Dim i As Object
        Dim Options As Object
        Try
            For i = 0 To pIEdoc.forms.item(intFrm)(intFld).Options.Length - 1
                With pIEdoc.forms.item(intFrm)(intFld).Options(i)
                    If UCase(Trim(.Text)) = UCase(strVal) Then
                        GetSelectedIndex = CShort(i)
                        Exit For
                    End If
                End With
            Next
        Catch ex As Exception
            MessageBox.Show(Microsoft.VisualBasic.Err.Description, "ePayment", MessageBoxButtons.OK, MessageBoxIcon.Hand)
        End Try
    End Function

''' <summary>
''' Each completed load ends the current wait in AutoClick; script errors are suppressed from the
''' first load onward.
''' </summary>
Private Sub pIE1_DocumentCompleted() Handles pIE1.DocumentCompleted
        blnComplete = True
        pIE1.ScriptErrorsSuppressed = True
End Sub


End Class
