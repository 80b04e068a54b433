Imports System.Net
Imports System.Text.RegularExpressions
Imports NSDLTANAccount

Public Class ClsTANLoginTests
    Private ReadOnly validator As New ClsTAN

    ''' <summary>
    ''' Only the user box is taken from the caller, so a test can see whether a failed login clears
    ''' it. The TAN and password boxes, label and form are made fresh on each call.
    ''' </summary>
    Private Function Validate(user As TextBox, password As String) As Boolean
        Return validator.procTANValidation(Box(Stands.Tan), user, Box(password), New Label, New Form)
    End Function

    <Fact>
    Public Sub TanValidationReportsEachLoginOutcome()
        StartPortal()
        AnswerDialogs()
        ' The right credentials return True and show "Login Successful.".
        Assert.True(Validate(Box(UserId), Pwd))
        Dim user As TextBox = Box(UserId)
        ' A wrong password returns False and also empties the user ID box.
        Assert.False(Validate(user, "wrong"))
        Assert.Equal("", user.Text)
        Dim login As String = "http://127.0.0.1:" & PortalPort & "/onlineservices.tin.nsdl.com/TIN/"
        Dim menu As String = New WebClient().UploadString(login & "Login.do", "userid=" & UserId & "&tan=" & Stands.Tan & "&password=" & Pwd)
        Try
            ' While that session is open, validation with correct credentials fails with the
            ' already-logged-in message.
            Assert.False(Validate(Box(UserId), Pwd))
        Finally
            ' Logging off runs in Finally so the session ends even if the assert fails; otherwise
            ' later logins for the same account would also be refused.
            Call New WebClient().DownloadString(login & "Log-Off.do?ID=" & Regex.Match(menu, "Log-Off\.do\?ID=(\d+)").Groups(1).Value)
        End Try
        ' Shown keeps the three messages in the order the three validations ran.
        Assert.Equal({"Login Successful.", "Invalid User ID Or Password.", "You have Already Logged Into the System."}, Shown)
    End Sub

    <Fact>
    Public Sub SubmitAndSubmit16ARecordTheirReferenceNumbers()
        StartPortal()
        AnswerDialogs()
        MakeAccessDb("request.mdb")
        Dim tan As New ClsTAN
        ' Two calls are needed: the first makes RequestDetail, and the second adds the RequestNo1
        ' column that the submits fill.
        tan.procCreateTable("ACCESS~request.mdb~~~~~2024-2025")
        tan.procCreateTable("ACCESS~request.mdb~~~~~2024-2025")
        ' procSubmit and procSubmit16A take no connection string, so the instance is loaded with
        ' FillDataGrid first.
        tan.FillDataGrid("select * from RequestDetail", "ACCESS~request.mdb~~~~~2024-2025")
        ' This is a consolidated-file request for one deductee. Its final argument, 1, is what the
        ' row check below finds in RequestType.
        tan.procSubmit(Box(Stands.Tan), Box(UserId), Box(Pwd), New Label, New Form, Box("123456789012345"), Box("26Q"), Box("Q1"), Box("0510308"), "00011",
                       Box("07/04/2024"), Box("3000"), Box("AAAPA1234A"), Box(""), Box(""), Box("1000"), Box(""), Box(""), "Request for Conso File", "&menu=conso", "2024-2025", 1)
        ' This is a Form 16A request with two deductees and a RequestType of 2.
        tan.procSubmit16A(Box(Stands.Tan), Box(UserId), Box(Pwd), New Label, New Form, Box("223456789012345"), Box("24Q"), Box("Q4"), Box("0510309"), "00012",
                          Box("07/01/2025"), Box("5000"), Box("BBBPB2345B"), Box("CCCPC3456C"), Box(""), Box("2000"), Box("3000"), Box(""), "Request for Form 16A", "&menu=form16a", "2024-2025", 2)
        ' Each successful submit shows "Request for ... n" with the portal's reference number. The
        ' regex takes n and yields "" for any other message.
        Dim numbers As String() = Shown.Select(Function(m) Regex.Match(m, "^Request for (Conso File|Form 16A) (\d+)$").Groups(2).Value).ToArray()
        Assert.Equal(2, numbers.Count(Function(n) n <> ""))
        ' Ordering by RequestType puts the consolidated-file row (1) before the 16A row (2).
        ' Because they are compared with numbers(0) and numbers(1), the two reference messages
        ' must be the first ones shown.
        Dim rows As DataRowCollection = tan.FillDataGrid("select RequestType, FormNo, Quarter, RequestNo1 from RequestDetail order by RequestType", "ACCESS~request.mdb~~~~~2024-2025").Tables(0).Rows
        Assert.Equal({"1", "26Q", "Q1", numbers(0)}, rows(0).ItemArray.Select(Function(v) v.ToString()))
        Assert.Equal({"2", "24Q", "Q4", numbers(1)}, rows(1).ItemArray.Select(Function(v) v.ToString()))
    End Sub
End Class
