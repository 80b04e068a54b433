Imports System.IO
Imports NSDLTANAccount

Public Class ClsTANPortalTests
    <Fact>
    Public Sub TanEntryVarificationNeedsARegisteredTanAndItsFile()
        StartPortal()
        AnswerDialogs()
        Dim tan As New ClsTAN
        ' ProcTANEntryVarification looks for a file named after the TAN, with a .txt extension, in
        ' the program's folder.
        Dim tanFile As String = Path.Combine(Application.StartupPath, Stands.Tan & ".txt")
        File.Delete(tanFile)
        ' A registered TAN with no such file and empty credentials gives False and the prompt for
        ' registration number, user name and password.
        Assert.False(tan.ProcTANEntryVarification(Stands.Tan, "", ""))
        ' A TAN the portal has no account for gives False and the not-registered message, even
        ' with valid credentials.
        Assert.False(tan.ProcTANEntryVarification("PNEX99999Z", UserId, Pwd))
        File.WriteAllText(tanFile, "")
        ' Once the file exists, the same TAN passes with empty user and password, and no further
        ' message is shown.
        Assert.True(tan.ProcTANEntryVarification(Stands.Tan, "", ""))
        File.Delete(tanFile)
        Assert.Equal({"Enter TAN Registration Number,User Name and password.",
                      "TAN is not registered on TIN website. click here <hyper Link > to register now."}, Shown)
    End Sub

    <Fact>
    Public Sub CheckInternetConnectionFollowsThePortal()
        StartPortal()
        Assert.True(ClsTAN.CheckInternetConnection())
        StopPortal()
        Try
            Assert.False(ClsTAN.CheckInternetConnection())
        Finally
            StartPortal()
        End Try
    End Sub
End Class
