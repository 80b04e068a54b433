Imports System.Reflection

Public Class EPaymentTests
    ''' <summary>
    ''' There are fifteen tilde-separated values, in the order SetModule1 assigns them to Module1's
    ''' fields: deduction type, TDS section, assessment year, TAN, name, five address lines, PIN,
    ''' bank, email and mobile.
    ''' </summary>
    Private Shared ReadOnly Fields As String() = "0020~94C~2025-26~MUMA12345B~ACME LTD~12 TOWER~MG ROAD~FORT~MUMBAI~MUMBAI CITY~MAHARASHTRA~400001~SBI~tds@acme.in~9876543210".Split("~"c)

    ''' <summary>
    ''' frmePayment fills the challan from these Module1 fields, so they are set before any form is
    ''' made.
    ''' </summary>
    Private Shared Sub SetModule1()
        ePayment.Module1.strAcDedType = Fields(0) : ePayment.Module1.strAcTds = Fields(1) : ePayment.Module1.strAcAssYear = Fields(2)
        ePayment.Module1.strAcTANNo = Fields(3) : ePayment.Module1.strAcFullName = Fields(4) : ePayment.Module1.strAcFLATNO = Fields(5)
        ePayment.Module1.strAcBUILDING = Fields(6) : ePayment.Module1.strAcROAD = Fields(7) : ePayment.Module1.strAcAREA = Fields(8)
        ePayment.Module1.strAcCITY = Fields(9) : ePayment.Module1.strAcSTATE = Fields(10) : ePayment.Module1.strAcPIN = Fields(11)
        ePayment.Module1.strAcBank = Fields(12) : ePayment.Module1.strAcEmail = Fields(13) : ePayment.Module1.strAcMobile = Fields(14)
    End Sub

    ''' <summary>The challan form's field values by name; a radio group gives its checked value.</summary>
    Private Shared Function Filled(doc As Object) As Dictionary(Of String, String)
        Dim values As New Dictionary(Of String, String)
        ' Only the page's first form is read, and every field is reached late-bound through the
        ' DOM object.
        Dim form As Object = doc.forms.item(0)
        For i As Integer = 0 To form.length - 1
            Dim field As Object = form.item(i)
            ' A select gives its option text, not its value. That is why the state is expected as
            ' "Maharashtra" although Module1 holds it in capitals.
            If field.type = "select-one" Then
                values(field.name) = field.options(field.selectedIndex).text
            ElseIf field.type <> "radio" OrElse field.checked Then
                values(field.name) = field.value
            End If
        Next
        Return values
    End Function

    Private Shared Sub AssertChallan(values As Dictionary(Of String, String), ParamArray extra As String())
        ' These name/value pairs are what both fill paths must produce. Email and mobile are
        ' passed in as extras only where a test checks them.
        Dim expected As String() = {"MajorHead", "0020", "MinorHead", "200", "TAN", "MUMA12345B", "Name", "ACME LTD", "Add_Line1", "12 TOWER",
            "Add_Line2", "MG ROAD", "Add_Line3", "FORT", "Add_Line4", "MUMBAI", "Add_Line5", "MUMBAI CITY", "Add_PIN", "400001", "Add_State", "Maharashtra",
            "AssessYear", "2025-26"}
        expected = expected.Concat(extra).ToArray()
        ' Each pair is compared as "name=value" so a failure shows which field differs. A name
        ' missing from the page throws KeyNotFoundException instead.
        For i As Integer = 0 To expected.Length - 1 Step 2
            Assert.Equal(expected(i) & "=" & expected(i + 1), expected(i) & "=" & values(expected(i)))
        Next
        ' Only the start of NaturePayment is checked: it must begin with the section code 94C.
        Assert.StartsWith("94C", values("NaturePayment"))
    End Sub

    <Fact>
    Public Sub AutoClickFillsTheChallanFromTheFifteenFields()
        StartPortal()
        AnswerDialogs()
        SetModule1()
        Dim form As New ePayment.frmePayment
        ' AutoClick is private, so it is found and invoked by reflection. Called directly on a new
        ' frmePayment, it fills the challan including email and mobile.
        GetType(ePayment.frmePayment).GetMethod("AutoClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, Nothing)
        AssertChallan(Filled(form.WebBrowser1.Document.DomDocument), "Add_EMAIL", "tds@acme.in", "Add_MOBILE", "9876543210")
        ' Filling must not raise any message box.
        Assert.Empty(Shown)
        form.Dispose()
    End Sub

    <Fact>
    Public Sub AutoClickButtonOverForm1ClicksTheLinkAndFillsTheChallan()
        StartPortal()
        AnswerDialogs()
        SetModule1()
        ' Form1 and frmAutoClick are taken from My.Forms, the default instances. Form1_Shown shows
        ' that same frmAutoClick over Form1.
        Dim main As e_Payment.Form1 = e_Payment.My.MyProject.Forms.Form1
        main.Show()
        Dim tool As e_Payment.frmAutoClick = e_Payment.My.MyProject.Forms.frmAutoClick
        ' Showing Form1 only queues its Shown event, so messages are pumped for up to 10 seconds
        ' until the tool window appears.
        Assert.True(WaitFor(Function() tool.Visible, 10))
        ' The click starts the flow, and filling finishes later off TmrFillDetails. The wait ends
        ' once that timer is off and the TAN field holds a value, or after 30 seconds.
        tool.cmdAutoClick.PerformClick()
        Dim doc As Object = main.WebBrowser1.Document.DomDocument
        Assert.True(WaitFor(Function() Not tool.TmrFillDetails.Enabled AndAlso doc.forms.length > 0 AndAlso doc.forms.item(0).item("TAN").value <> "", 30))
        AssertChallan(Filled(doc))
        Assert.Empty(Shown)
        main.Close()
    End Sub
End Class
