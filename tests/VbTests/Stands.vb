Imports System.Diagnostics
Imports System.IO
Imports System.Net.Sockets
Imports System.Reflection

''' <summary>
''' Test helpers: starts the stand-in servers of stubs/ on the ports that VbTests.dll.config points
''' the code at, and answers the message boxes that the code under test shows.
''' </summary>
Module Stands
    ''' <summary>
    ''' These ports must match the ones VbTests.dll.config points the code under test at.
    ''' </summary>
    Public Const PortalPort As Integer = 18089
    Public Const SqlPort As Integer = 11433
    Public Const Tan As String = "MUMA12345B", UserId As String = "tanuser", Pwd As String = "tanpwd"
    ''' <summary>
    ''' Goes four folders up from the test output folder to the root that holds stubs/.
    ''' </summary>
    Public ReadOnly Root As String = Path.GetFullPath(Path.Combine(Application.StartupPath, "..", "..", "..", ".."))
    ''' <summary>
    ''' Holds the text of every message box Closer has closed, in order. AnswerDialogs clears it.
    ''' </summary>
    Public ReadOnly Shown As New List(Of String)
    ''' <summary>
    ''' Closer is declared WithEvents so that Closer_Tick handles its ticks. A Windows Forms timer
    ''' ticks inside the message loop of its thread, so it also fires while a modal message box is
    ''' running its own loop.
    ''' </summary>
    Private WithEvents Closer As Timer
    ''' <summary>
    ''' portal and sqlServer are held so each server starts once and is shared across tests.
    ''' StopPortal resets portal to Nothing so StartPortal can start it again.
    ''' </summary>
    Private portal, sqlServer As Process

    Public Sub StartPortal()
        ' A second call while the portal runs does nothing, so tests can call StartPortal freely.
        If portal IsNot Nothing Then Return
        Dim accounts As String = Path.Combine(Application.StartupPath, "accounts.txt")
        ' The accounts file holds a single line of TAN, user and password separated by commas.
        File.WriteAllText(accounts, Tan & "," & UserId & "," & Pwd & vbLf)
        portal = Start("Portal", PortalPort, PortalPort & " " & accounts)
    End Sub

    Public Sub StopPortal()
        portal.Kill()
        portal.WaitForExit()
        portal = Nothing
    End Sub

    Public Sub StartSqlServer()
        If sqlServer IsNot Nothing Then Return
        Dim data As String = Path.Combine(Application.StartupPath, "sqldata")
        ' The data folder is deleted and recreated so a run begins with no databases left from an
        ' earlier one.
        If Directory.Exists(data) Then Directory.Delete(data, True)
        Directory.CreateDirectory(data)
        sqlServer = Start("SqlServer", SqlPort, SqlPort & " " & data & " sa Sql#Pwd1")
    End Sub

    Private Function Start(name As String, port As Integer, args As String) As Process
        ' Expects the stub's Debug build at stubs/<name>/bin/Debug/<name>.exe under Root.
        Dim exe As String = Path.Combine(Root, "stubs", name, "bin", "Debug", name & ".exe")
        ' The stub runs under mono. Its output is redirected, and BeginOutputReadLine drains it
        ' asynchronously so the child cannot stall on a full pipe.
        Dim p As Process = Process.Start(New ProcessStartInfo("mono", exe & " " & args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        p.BeginOutputReadLine()
        ' Kills the server when the test AppDomain unloads, so it does not outlive the run.
        AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() If Not p.HasExited Then p.Kill()
        ' Polls up to 100 times, 200 ms apart (about 20 seconds), until the port accepts a TCP
        ' connection; the first success returns the process.
        For i As Integer = 1 To 100
            Try
                Using c As New TcpClient("127.0.0.1", port)
                    Return p
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(200)
            End Try
        Next
        ' Reached only when all 100 attempts were refused.
        Throw New Exception(name & " did not start")
    End Function

    ''' <summary>Makes an empty Access database beside the program and runs the statements in it.</summary>
    Public Sub MakeAccessDb(name As String, ParamArray statements As String())
        Dim file As String = Path.Combine(Application.StartupPath, name)
        IO.File.WriteAllBytes(file, New Byte() {})
        Dim con As New Stubs.Jet.JetConnection("data source=" & file)
        con.Open()
        For Each statement As String In statements
            Call New Stubs.Jet.JetCommand(statement, con).ExecuteNonQuery()
        Next
        con.Close()
    End Sub

    Public Function Box(text As String) As TextBox
        ' Wraps a value in a fresh TextBox, since ClsTAN's methods take their inputs as boxes.
        Return New TextBox With {.Text = text}
    End Function

    ''' <summary>Makes a database on the SQL Server stand-in and runs the statements in it.</summary>
    Public Sub MakeSqlDb(name As String, ParamArray statements As String())
        StartSqlServer()
        Dim login As String = "user id=sa;Password=Sql#Pwd1;data source=127.0.0.1," & SqlPort & ";initial catalog="
        Using master As New SqlClient.SqlConnection(login & "master")
            master.Open()
            ' The database is created through master before it is connected to by name. The name
            ' is pasted into the SQL, so it must be a plain identifier.
            Call New SqlClient.SqlCommand("create database " & name, master).ExecuteNonQuery()
        End Using
        Using con As New SqlClient.SqlConnection(login & name)
            con.Open()
            For Each statement As String In statements
                Call New SqlClient.SqlCommand(statement, con).ExecuteNonQuery()
            Next
        End Using
    End Sub

    ''' <summary>The tables that ClsTAN's challan queries read: challan 1 has three deductees.</summary>
    Public ReadOnly ChallanTables As String() = {
        "create table challan(Challan Text(10), period Text(10), BSRCode Text(7), chlndt Datetime, amtpaid number, Quarter Text(2))",
        "create table tran(period Text(10), glcd Text(10), tdsamt number)",
        "create table payee(glcd Text(10), pan1 Text(10))",
        "insert into challan values('1', 'P1', '0510308', #04/07/2024#, 3000, 'Q1')",
        "insert into challan values('2', 'P2', '0510309', #07/07/2024#, 2, 'Q2')",
        "insert into challan values('3', 'P3', '0510310', #10/07/2024#, 500, 'Q3')",
        "insert into tran values('P1', 'G1', 1000)", "insert into tran values('P1', 'G2', 1500)",
        "insert into tran values('P1', 'G3', 500)", "insert into tran values('P2', 'G1', 2)",
        "insert into tran values('P3', 'G2', 500)",
        "insert into payee values('G1', 'AAAPA1234A')", "insert into payee values('G2', 'BBBPB2345B')",
        "insert into payee values('G3', 'CCCPC3456C')"}

    ''' <summary>From now on, closes each message box shown on this thread and keeps its text.</summary>
    Public Sub AnswerDialogs()
        ' Clearing Shown lets each test see only its own messages. The old timer is disposed so
        ' only one Closer ticks.
        Shown.Clear()
        If Closer IsNot Nothing Then Closer.Dispose()
        ' Every 50 ms the timer looks for open message boxes.
        Closer = New Timer With {.Interval = 50, .Enabled = True}
    End Sub

    Private Sub Closer_Tick(sender As Object, e As EventArgs) Handles Closer.Tick
        ' ToList takes a copy, because closing a form changes Application.OpenForms while it is
        ' being walked.
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            ' Recognises a message box by the type name MessageBoxForm and reads its private
            ' msgbox_text field. Both are internals of the WinForms implementation the tests run
            ' on.
            If f.GetType().Name = "MessageBoxForm" Then
                Shown.Add(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
                f.Close()
            End If
        Next
    End Sub

    ''' <summary>Pumps messages until the condition holds, for at most the given seconds.</summary>
    Public Function WaitFor(condition As Func(Of Boolean), seconds As Integer) As Boolean
        Dim until As Date = Date.Now.AddSeconds(seconds)
        ' And, unlike AndAlso, evaluates both the condition and the clock on every pass. DoEvents
        ' lets timers, the browser and Shown events run while waiting.
        While Not condition() And Date.Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        ' The condition is checked once more after the deadline, so a success that arrives in the
        ' last pass still counts.
        Return condition()
    End Function
End Module
