Imports System.Windows.Forms
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports MSHTML
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Handles two kinds of work for the TAN account screens: database access and automation of the TIN
''' portal. Database work goes through two connection fields chosen by a type string, "ACCESS" or
''' "SQL". OpenConn builds those connections and FillDataGrid records the type in strDBType. Portal
''' work drives an embedded WebBrowser through the login page, the statement and KYC forms and the
''' logoff link, and waits on the DocComplete flag after each navigation or click.
''' </summary>
Public Class ClsTAN
    Public ConnTan As SqlConnection
    ''' <summary>
    ''' Built but not opened by OpenConn. Data adapters open and close it themselves, and the
    ''' command methods open it only around each statement. DsConn uses it for every type string
    ''' other than "SQL".
    ''' </summary>
    Public ConAccess As OleDbConnection
    ''' <summary>
    ''' The SQL Server counterpart, built by OpenConn only when the type is exactly "SQL".
    ''' </summary>
    Public conSQL As SqlConnection
    ''' <summary>
    ''' Set from the first "~" field by FillDataGrid. procCmbInfoFill, procSubmit and procSubmit16A
    ''' compare it with "ACCESS", ignoring case, to pick a connection, so FillDataGrid has to run
    ''' before them.
    ''' </summary>
    Public strDBType As String
    ''' <summary>
    ''' The seventh "~" field of the string passed to FillDataGrid; procSendDet copies it into the
    ''' financial-year box.
    ''' </summary>
    Public strFinYr As String
    ''' <summary>
    ''' WebBrowser is an ActiveX control, so this instance has to be created on a
    ''' single-threaded-apartment thread. The Handles clause on Tmp ties this field's
    ''' DocumentCompleted event to the shared flag. procTANValidation replaces the instance on each
    ''' call.
    ''' </summary>
    Dim WithEvents pIE1 As New WebBrowser
    ''' <summary>
    ''' Form and element indexes into pIEdoc.forms, used by procTANValidation's nested loops;
    ''' procSubmit declares its own.
    ''' </summary>
    Dim pfrm, pFld As Integer
    Dim pIEdoc As MSHTML.HTMLDocument
    ''' <summary>
    ''' Result of procTANValidation; it becomes True only when a logoff link appears after the login
    ''' post.
    ''' </summary>
    Dim blnLogin As Boolean
    Dim strHtmlVal As String
    ''' <summary>
    ''' Set True by Tmp when a page finishes loading. The wait loops spin until it is True and then
    ''' reset it to False, so the next navigation or click is waited for in turn. If the flag is
    ''' left True, the next wait ends at once and the code reads the old page.
    ''' </summary>
    Dim DocComplete As Boolean
    ' Base address of the TIN portal, from the .config of the program that uses this library.
    Private Shared Function TinPortal() As String
        ' A missing key makes AppSettings return Nothing, so If() falls back to the built-in base
        ' address. Every portal URL in this class, including the one in the connection check, is
        ' this value plus a path under /TIN.
        Return If(System.Configuration.ConfigurationManager.AppSettings("TinPortal"), "https://onlineservices.tin.nsdl.com")
    End Function
    Public Sub procEncrypt(ByVal strPath As String, ByVal strVal As String)

    End Sub
    ''' <summary>
    ''' Turns each character's ANSI code into one byte, hashes the bytes with SHA-512 and returns
    ''' the first 32 of the 64 hash bytes. CreateIV hashes the same way and takes the next 16 bytes,
    ''' so a key and an IV made from one password come from separate parts of the same hash.
    ''' </summary>
    Private Function CreateKey(ByVal strPassword As String) As Byte()
        Dim chIn() As Char = strPassword.ToCharArray()
        Dim bteIn(chIn.GetUpperBound(0)) As Byte
        Dim i As Integer

        For i = 0 To chIn.GetUpperBound(0)
            ' Asc returns the ANSI code, and CByte throws OverflowException for any code outside 0
            ' to 255, so characters outside the single-byte code page make this fail.
            bteIn(i) = CByte(Asc(chIn(i)))
        Next
        Dim HashValue() As Byte
        Dim objHash As SHA512Managed = New SHA512Managed

        HashValue = objHash.ComputeHash(bteIn)
        Dim bteKey(31) As Byte

        ' Indexes 0 to 31 inclusive give a 256-bit key; hash bytes from index 32 onward are left
        ' for CreateIV.
        For i = 0 To 31 Step 1
            bteKey(i) = HashValue(i)
        Next
        Return bteKey
    End Function
    ''' <summary>
    ''' Uses the same character-to-byte conversion and SHA-512 hash as CreateKey, but returns a
    ''' 16-byte IV.
    ''' </summary>
    Private Function CreateIV(ByVal strPassword As String) As Byte()
        Dim chIn() As Char = strPassword.ToCharArray()
        Dim bteIn(chIn.GetUpperBound(0)) As Byte
        Dim i As Integer
        For i = 0 To chIn.GetUpperBound(0)
            bteIn(i) = CByte(Asc(chIn(i)))
        Next
        Dim HashValue() As Byte
        Dim objHash As SHA512Managed = New _
        SHA512Managed

        HashValue = objHash.ComputeHash(bteIn)
        Dim iv(15) As Byte

        ' Copies hash bytes 32 to 47 into iv(0) to iv(15): i = 32 writes iv(0) and i = 47 writes
        ' iv(15). Bytes 48 to 63 go unused.
        For i = 32 To 47 Step 1
            iv(i - 32) = HashValue(i)
        Next
        Return iv
    End Function
    '************************Error Hadler*************************
    'Section : Procedure to Handle the Error.
    '**************************************************************
    Sub ErrHandler(ByVal strErr As Exception)
        ' Only shows the message. It neither rethrows nor logs, so each caller carries on after it
        ' returns, with whatever partial result it had.
        MsgBox(strErr.Message)
    End Sub

    ''' <summary>
    ''' Asks the portal whether a TAN is registered, then looks for a &lt;TAN&gt;.txt file in the
    ''' program folder. Returns True only when the reply has exactly three "^"-separated parts, the
    ''' third part is "true" and that file exists. Any other reply shape leaves the result at its
    ''' default False with no message. An exception outside the inner Try is swallowed with the same
    ''' False result.
    ''' </summary>
    Public Function ProcTANEntryVarification(ByVal strTAN As String, ByVal strUserName As String, ByVal strPwd As String) As Boolean
        Try

            Dim strLs As String
            Dim aTan As Object
            Dim client As New WebClient()
            Dim postReqs As String
            Dim postUrl As String = TinPortal() & "/TIN/checkTan.do?"
            ' The TAN is sent as a form-encoded body. The whole reply is decoded as ASCII and
            ' split below.
            postReqs = ("TAN=" + strTAN)
            strLs = ""
            Try
                client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                Dim byteData As Byte() = System.Text.Encoding.ASCII.GetBytes(postReqs)
                Dim postArray As Byte() = client.UploadData(postUrl, "POST", byteData)
                strLs = System.Text.Encoding.ASCII.GetString(postArray)
                client.Dispose()
            Catch ex As Exception
                ' On a network failure strLs stays empty. Split then returns one empty element,
                ' UBound is 0, and the method returns False after the error message.
                client.Dispose()
                ErrHandler(ex)
            End Try

            ' A reply such as "x^y^true" splits into three parts, so UBound is 2 and aTan(2) is
            ' "true". A reply with two or four parts skips both branches.
            aTan = Split(strLs, "^")
            If UBound(aTan) = 2 Then
                If aTan(2) = "true" Then
                    ' Only the file's presence is checked, not its contents; without the file the
                    ' caller gets False even for a registered TAN.
                    If File.Exists(Application.StartupPath & "\" & strTAN & ".txt") = False Then
                        ' The prompt appears only when the user name or password is blank, but
                        ' False is returned either way when the file is absent.
                        If strUserName = "" Or strPwd = "" Then
                            MsgBox("Enter TAN Registration Number,User Name and password.", MsgBoxStyle.Information)
                        End If
                        ProcTANEntryVarification = False
                    Else
                        ProcTANEntryVarification = True
                    End If
                Else
                    ' Reached when the portal's third field is anything other than the exact
                    ' lower-case "true".
                    MsgBox("TAN is not registered on TIN website. click here <hyper Link > to register now.", MsgBoxStyle.Information)
                    ProcTANEntryVarification = False
                End If
            End If
            strLs = Nothing

        Catch ex As Exception
        End Try
    End Function

    '************************Execute Multi Connection*************************
    'Section : Execute Query and Fill DataSet.
    '**************************************************************
    Function DsConn(ByVal strDataBaseType As String, ByVal strQuery As String) As DataSet
        ' Fills a new DataSet with whatever strQuery returns. "SQL" in any case selects conSQL and
        ' every other value selects ConAccess. Fill opens a closed connection and closes it again,
        ' but OpenConn must already have built that connection.
        Dim Ds As New DataSet
        If UCase(strDataBaseType) = "SQL" Then
            Dim da As New SqlDataAdapter(strQuery, conSQL)
            da.Fill(Ds)
            da.Dispose()
        Else
            Dim da As New OleDbDataAdapter(strQuery, ConAccess)
            da.Fill(Ds)
            da.Dispose()
        End If
        Return Ds
    End Function
    '************************Open Connection*************************
    'Section : To Open the Connection
    '**************************************************************
    Public Sub OpenConn(ByVal strDataBaseType As String, ByVal StrDbName As String, ByVal StrSvrName As String, ByVal StrAuthentication As String, ByVal StrSQLUserId As String, ByVal StrSQLPwd As String)
        ' Builds the connection for the given type without opening it. The comparisons are
        ' case-sensitive, so any type other than exactly "ACCESS" or "SQL" leaves both connection
        ' fields as they were. For Access, the database file is looked up in the program folder
        ' and StrSQLPwd serves as the database password.
        If strDataBaseType = "ACCESS" Then
            ConAccess = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;data source=" & Application.StartupPath & "\" & StrDbName & ";" & ";Persist Security Info=False;Jet OLEDB:Database Password=" & StrSQLPwd)
        End If

        If strDataBaseType = "SQL" Then
            ' With "Windows" the string includes integrated security=SSPI, under which SqlClient
            ' ignores the user id and password also placed in it. Any other value logs in with
            ' those SQL Server credentials.
            If StrAuthentication = "Windows" Then
                conSQL = New SqlConnection("user id=" & StrSQLUserId & ";Password=" & StrSQLPwd & ";integrated security=SSPI;initial catalog=" & StrDbName & ";data source=" & StrSvrName & ";")
            Else
                conSQL = New SqlConnection("user id=" & StrSQLUserId & ";Password=" & StrSQLPwd & ";initial catalog=" & StrDbName & ";data source=" & StrSvrName & ";")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Expects seven "~"-separated fields: type, database, server, authentication, user, password
    ''' and financial year. For example, "ACCESS~tds.mdb~~~~pw~FY" opens tds.mdb from the program
    ''' folder with password pw and stores FY in strFinYr. With fewer than seven fields, aConn(6)
    ''' throws IndexOutOfRangeException after the query has already run.
    ''' </summary>
    Public Function FillDataGrid(ByVal strField As String, ByVal strOpenConn As String) As DataSet
        Dim ds As New DataSet
        Dim aConn As Object
        aConn = Split(strOpenConn, "~")
        OpenConn(aConn(0), aConn(1), aConn(2), aConn(3), aConn(4), aConn(5))
        ds = DsConn(aConn(0), strField)
        ' This is the place in this class that sets strDBType, which later selects the connection
        ' in procCmbInfoFill and the submit methods.
        strDBType = aConn(0)
        strFinYr = aConn(6)
        Return ds
    End Function
    ''' <summary>
    ''' Searches the default instance of frmNSDLTANAccount for a control whose Name matches target
    ''' exactly, with case counting.
    ''' </summary>
    Private Function FindControl(ByVal target As String) As Control
        Return FindControl(My.Forms.frmNSDLTANAccount, target)
    End Function

    ''' <summary>
    ''' Checks root, then its direct children, then calls itself on each grandchild, which repeats
    ''' the same checks one level lower. The result is a depth-first search of the whole tree in
    ''' which nearer levels are tested first at each step. Returns Nothing when no control has that
    ''' name.
    ''' </summary>
    Private Shared Function FindControl(ByVal root As Control, ByVal target As String) As Control
        Dim i, j As Integer
        If root.Name.Equals(target) Then Return root
        For i = 0 To root.Controls.Count - 1 Step 1
            If root.Controls(i).Name.Equals(target) Then Return root.Controls(i)
        Next

        Dim ctrlFind As Control = Nothing

        For i = 0 To root.Controls.Count - 1 Step 1
            For j = 0 To root.Controls(i).Controls.Count - 1 Step 1
                ctrlFind = FindControl(root.Controls(i).Controls(j), target)
                If Not (ctrlFind Is Nothing) Then Return ctrlFind
            Next
        Next

        Return Nothing
    End Function
    'Fill Cmb details Procedure
    Public Sub procCmbInfoFill(ByVal ctrlName As ComboBox, ByVal strQuarter As String, ByVal ctrlBsrCode As TextBox, ByVal ctrlChallAmt As TextBox, ByVal ctrlDtDeposit As TextBox, ByVal ctrlPan1 As TextBox, ByVal ctrlDedAmt1 As TextBox, ByVal ctrlPan2 As TextBox, ByVal ctrlDedAmt2 As TextBox, ByVal ctrlPan3 As TextBox, ByVal ctrlDedAmt3 As TextBox)
        ' Loads the challan whose serial number is the combo's current text and writes its details
        ' into the nine boxes. The boxes are cleared first, so a challan with no matching rows
        ' leaves them all empty.
        Dim ds As New DataSet
        Dim ctr As Long = 0
        ' Relies on strDBType from FillDataGrid; any value other than ACCESS, in any case, reads
        ' from SQL Server.
        If UCase(strDBType) = "ACCESS" Then
            Dim da As New OleDbDataAdapter("select distinct challan.Challan as ChallanSrNo,(tran.period) as challan,BSRCode,challan.chlndt as DateofDeposit,challan.amtpaid as ChallanAmt,payee.pan1,tran.tdsamt " & _
                                                " From challan,tran,payee " & _
                                                " where challan.Challan =@Challan and challan.period=tran.period and tran.glcd = payee.glcd and challan.period is not null and challan.amtpaid >=3 and " & _
                                                " (challan.Quarter =@Quarter or @QuarterAll ='Y')", ConAccess)
            ' OleDb binds parameters by position, not by name, so these three AddWithValue calls
            ' must stay in the order their placeholders appear in the query text.
            da.SelectCommand.Parameters.AddWithValue("@Challan", ctrlName.Text)
            da.SelectCommand.Parameters.AddWithValue("@Quarter", strQuarter)
            ' Both quarter placeholders receive the same value. Passing "Y" therefore matches
            ' every quarter through the @QuarterAll test, while any other value must equal
            ' challan.Quarter.
            da.SelectCommand.Parameters.AddWithValue("@QuarterAll", strQuarter)
            da.Fill(ds)
        Else

            Dim da As New SqlDataAdapter("select distinct challan.Challan as ChallanSrNo,(tran.period) as challan,BSRCode,challan.chlndt as DateofDeposit,challan.amtpaid as ChallanAmt,payee.pan1,tran.tdsamt " & _
                                                " From challan,tran,payee " & _
                                                " where challan.Challan =@Challan and challan.period=tran.period and tran.glcd = payee.glcd and challan.period is not null and challan.amtpaid >= 3 and " & _
                                                " (challan.Quarter =@Quarter or @QuarterAll ='Y')", conSQL)
            da.SelectCommand.Parameters.AddWithValue("@Challan", ctrlName.Text)
            da.SelectCommand.Parameters.AddWithValue("@Quarter", strQuarter)
            da.SelectCommand.Parameters.AddWithValue("@QuarterAll", strQuarter)

            da.Fill(ds)
        End If

        'Clear Details
        procClear(ctrlBsrCode, ctrlChallAmt, ctrlDtDeposit, ctrlPan1, ctrlDedAmt1, ctrlPan2, ctrlDedAmt2, ctrlPan3, ctrlDedAmt3)

        ' The query can return several rows for one challan, but the BSR code, challan amount and
        ' deposit date are taken from the first row only.
        If ds.Tables(0).Rows.Count > 0 Then
            ctrlBsrCode.Text = ds.Tables(0).Rows(0).Item("BsrCode")
            ctrlChallAmt.Text = ds.Tables(0).Rows(0).Item("ChallanAmt")
            ctrlDtDeposit.Text = ds.Tables(0).Rows(0).Item("DateofDeposit")

            ' Rows 0, 1 and 2 fill PAN and amount slots 1, 2 and 3. A fourth or later row matches
            ' no branch and is dropped. With only two rows, slot 3 stays blank from the earlier
            ' clear.
            For ctr = 0 To ds.Tables(0).Rows.Count - 1
                If ctr = 0 Then
                    ctrlPan1.Text = ds.Tables(0).Rows(ctr).Item("pan1")
                    ctrlDedAmt1.Text = ds.Tables(0).Rows(ctr).Item("tdsamt")
                End If
                If ctr = 1 Then
                    ctrlPan2.Text = ds.Tables(0).Rows(ctr).Item("pan1")
                    ctrlDedAmt2.Text = ds.Tables(0).Rows(ctr).Item("tdsamt")
                End If
                If ctr = 2 Then
                    ctrlPan3.Text = ds.Tables(0).Rows(ctr).Item("pan1")
                    ctrlDedAmt3.Text = ds.Tables(0).Rows(ctr).Item("tdsamt")
                End If

            Next

        End If
    End Sub
    'Procedure to get Challan Serial No
    Public Sub proCmbChallanSrno(ByVal ctlName As ComboBox, ByVal strSQL As String)
        ' Replaces the combo's items with the first column of every row that strSQL returns, in
        ' row order.
        ctlName.Items.Clear()
        Dim ds As New DataSet
        ' The type is fixed to "ACCESS" here, so ConAccess is used whatever strDBType holds.
        ds = DsConn("ACCESS", strSQL)
        Dim ctr As Long
        For ctr = 0 To ds.Tables(0).Rows.Count - 1
            ctlName.Items.Add(ds.Tables(0).Rows(ctr).Item(0).ToString)
        Next
    End Sub
    ''' <summary>
    ''' Copies the selected grid row into the boxes: column 0 goes to the quarter, column 1 to the
    ''' form number and column 2 to the PRN. The financial year comes from strFinYr. The grid needs
    ''' a current row, or the index lookup throws.
    ''' </summary>
    Public Sub procSendDet(ByVal gridView As DataGridView, ByVal txtPRN As TextBox, ByVal txtFormNo As TextBox, ByVal txtQuarter As TextBox, ByVal txtFinYr As TextBox)
        txtPRN.Text = ""
        txtFormNo.Text = ""
        txtQuarter.Text = ""
        txtFinYr.Text = ""

        txtFinYr.Text = strFinYr
        txtQuarter.Text = gridView.Item(0, gridView.CurrentRow.Index).Value
        txtFormNo.Text = gridView.Item(1, gridView.CurrentRow.Index).Value
        txtPRN.Text = gridView.Item(2, gridView.CurrentRow.Index).Value

    End Sub

    ''' <summary>
    ''' Blanks the nine challan detail boxes; procCmbInfoFill calls it before refilling them.
    ''' </summary>
    Public Sub procClear(ByVal ctrlBsrCode As TextBox, ByVal ctrlChallAmt As TextBox, ByVal ctrlDtDeposit As TextBox, ByVal ctrlPan1 As TextBox, ByVal ctrlDedAmt1 As TextBox, ByVal ctrlPan2 As TextBox, ByVal ctrlDedAmt2 As TextBox, ByVal ctrlPan3 As TextBox, ByVal ctrlDedAmt3 As TextBox)
        ctrlBsrCode.Text = ""
        ctrlChallAmt.Text = ""
        ctrlDtDeposit.Text = ""
        ctrlPan1.Text = ""
        ctrlDedAmt1.Text = ""
        ctrlPan2.Text = ""
        ctrlDedAmt2.Text = ""
        ctrlPan3.Text = ""
        ctrlDedAmt3.Text = ""

    End Sub

    ''' <summary>
    ''' Enables or disables each direct child of the named tab page, showing disabled children in
    ''' dark grey and enabled ones in black. Only direct children are touched. A name missing from
    ''' TabPages makes the indexer return Nothing, and the loop then throws.
    ''' </summary>
    Public Sub procTabLock(ByVal tblCtrl As TabControl, ByVal strTlbName As String, ByVal blnEnable As Boolean)
        Dim ctr As Integer = 0
        For ctr = 0 To tblCtrl.TabPages(strTlbName).Controls.Count - 1
            tblCtrl.TabPages(strTlbName).Controls.Item(ctr).Enabled = blnEnable
            If Not blnEnable Then
                tblCtrl.TabPages(strTlbName).Controls.Item(ctr).ForeColor = Drawing.Color.DarkGray
            Else
                tblCtrl.TabPages(strTlbName).Controls.Item(ctr).ForeColor = Drawing.Color.Black

            End If
        Next

    End Sub

    ''' <summary>
    ''' Makes sure the RequestDetail table exists, using the first six "~" fields of strConn as
    ''' FillDataGrid does. A fresh database gets the table created. When the table already exists,
    ''' the error is recognised from its text and a RequestNo1 column is added; procSubmit writes
    ''' its reference into that column.
    ''' </summary>
    Public Sub procCreateTable(ByVal strConn As String)
        Try
            Dim aConn As Object
            aConn = Split(strConn, "~")
            OpenConn(aConn(0), aConn(1), aConn(2), aConn(3), aConn(4), aConn(5))
            ' The type is compared case-sensitively here, so "SQL" and every value other than
            ' exactly "ACCESS" take the SQL Server branch.
            If aConn(0) = "ACCESS" Then
                Dim strSQL As String = "Create Table RequestDetail(RequestType Text(1),FormNo Text(10),Quarter Text(2),RequestNo number,RequestDt Datetime)"
                Dim objcmd As New OleDbCommand(strSQL, ConAccess)
                ConAccess.Open()
                objcmd.ExecuteNonQuery()
                ConAccess.Close()
            Else
                Dim strSQL As String = "Create Table RequestDetail(RequestType Varchar(1),FormNo Varchar(10),Quarter Varchar(2),RequestNo numeric,RequestDt Datetime)"

                Dim objcmd As New SqlCommand(strSQL, conSQL)
                conSQL.Open()
                objcmd.ExecuteNonQuery()
                conSQL.Close()
            End If
        Catch ex As Exception
            ' The Jet "already exists" case is detected only from the wording of the error
            ' message; the SQL Server wording is checked in the next branch. Any other error is
            ' shown through ErrHandler.
            If ex.Message.Contains("Table 'RequestDetail' already exists") Then
                Try
                    'Open this command when FVU upgradation is to be done.
                    Dim strSQL As String = "Alter Table RequestDetail Add RequestNo1 Text(25)"

                    Dim objcmd As New OleDbCommand(strSQL, ConAccess)
                    ' The failed CREATE leaves the connection open, because Open ran before
                    ' ExecuteNonQuery threw. It is closed first because Open on an open connection
                    ' throws.
                    If ConAccess.State = ConnectionState.Open Then ConAccess.Close()
                    ConAccess.Open()
                    objcmd.ExecuteNonQuery()
                    ConAccess.Close()
                Catch exp As Exception

                End Try
            ElseIf ex.Message.Contains("There is already an object named 'RequestDetail'") Then
                Try
                    ' Errors from this ALTER, such as the column already existing on a later run,
                    ' are swallowed, so repeated calls end quietly.
                    Dim objcmd As New SqlCommand("Alter Table RequestDetail Add RequestNo1 Varchar(25)", conSQL)
                    If conSQL.State = ConnectionState.Open Then conSQL.Close()
                    conSQL.Open()
                    objcmd.ExecuteNonQuery()
                    conSQL.Close()
                Catch exp As Exception

                End Try
            Else
                ' Any other creation error, including a bad connection string, is shown to the
                ' user and the method returns normally.
                ErrHandler(ex)
            End If
            ' Closes whatever the error path left open; the success path closes its connection
            ' itself.
            If ConAccess IsNot Nothing AndAlso ConAccess.State = ConnectionState.Open Then ConAccess.Close()
            If conSQL IsNot Nothing AndAlso conSQL.State = ConnectionState.Open Then conSQL.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Returns the RRRNo stored in etdstotals for the given quarter and form number, reading only
    ''' the first matching row. Returns an empty string when no row matches or an error occurs, and
    ''' also shows the error in that case.
    ''' </summary>
    Public Function GetPRN(ByVal strConn As String, ByVal formno As String, ByVal qrt As String) As String
        GetPRN = ""
        Try

            Dim aConn As Object
            aConn = Split(strConn, "~")
            ' Each call rebuilds the connection fields from strConn, replacing the ones that
            ' earlier methods set.
            OpenConn(aConn(0), aConn(1), aConn(2), aConn(3), aConn(4), aConn(5))
            If aConn(0) = "ACCESS" Then

                Dim strSQL As String = "select RRRNo from etdstotals where Quarter=@Quarter and FormNo=@FormNo"
                Dim objcmd As New OleDbCommand(strSQL, ConAccess)
                objcmd.Parameters.AddWithValue("@Quarter", qrt)
                objcmd.Parameters.AddWithValue("@FormNo", formno)
                ConAccess.Open()
                Dim dr As OleDbDataReader
                dr = objcmd.ExecuteReader
                If dr.Read() Then GetPRN = dr(0).ToString
                ConAccess.Close()
            Else
                Dim strSQL As String = "select RRRNo from etdstotals where Quarter=@Quarter and FormNo=@FormNo"

                Dim objcmd As New SqlCommand(strSQL, conSQL)
                objcmd.Parameters.AddWithValue("@Quarter", qrt)
                objcmd.Parameters.AddWithValue("@FormNo", formno)
                conSQL.Open()
                Dim dr As SqlDataReader
                dr = objcmd.ExecuteReader
                If dr.Read() Then GetPRN = dr(0).ToString
                conSQL.Close()
            End If
        Catch ex As Exception
            ErrHandler(ex)
        End Try
    End Function

    ''' <summary>
    ''' strConn is compared with "ACCESS" as a database type. "ACCESS" in any case reads through
    ''' ConAccess and any other value through conSQL, and OpenConn must already have built whichever
    ''' is used.
    ''' </summary>
    Public Function procSetTanNo(ByVal strConn As String) As String
        procSetTanNo = ""
        Try
            Dim ds As New DataSet
            Dim ctr As Long = 0
            If UCase(strConn) = "ACCESS" Then

                Dim da As New OleDbDataAdapter("select Tan from Parameter", ConAccess)
                da.Fill(ds)
            Else

                Dim da As New SqlDataAdapter("select Tan from Parameter", conSQL)
                da.Fill(ds)
            End If
            ' Takes the Tan from the first Parameter row. An empty table throws here, and the
            ' empty Catch returns "".
            procSetTanNo = ds.Tables(0).Rows(0).Item(0).ToString

            ds.Dispose()
        Catch ex As Exception

        End Try

    End Function
    ''' <summary>
    ''' Reverses the text and lowers each character code by 30, which undoes Encrypt. For example,
    ''' "`_" read back to front is "_`"; codes 95 and 96 become 65 and 66, giving "AB".
    ''' </summary>
    Public Function Decrypt(ByVal Text As String) As String
        Decrypt = ""
        Dim i As Double = 0
        For i = Len(Text) To 1 Step -1
            Decrypt = Decrypt & Chr(Asc(Mid(Text, i, 1)) - 30)
        Next i
    End Function
    ''' <summary>
    ''' Reverses the text and raises each character code by 30. For example, "AB" read back to front
    ''' is "BA"; codes 66 and 65 become 96 and 95, giving "`_", which Decrypt turns back into "AB".
    ''' </summary>
    Public Function Encrypt(ByVal text As String) As String
        Encrypt = ""
        Dim i As Double = 0
        For i = Len(text) To 1 Step -1
            Encrypt = Encrypt & Chr(Asc(Mid(text, i, 1)) + 30)
        Next i
    End Function
    Public Sub procTANFile(ByVal strTanNo As String)
        If File.Exists(Application.StartupPath & "\" & strTanNo & ".txt ") Then

        End If
    End Sub
    ''' <summary>
    ''' Only sets the shared flag that the wait loops poll. It is wired both by the Handles clause
    ''' on the field browser and by AddHandler on each newly created browser.
    ''' </summary>
    Public Sub Tmp(ByVal sender As Object, ByVal e As WebBrowserDocumentCompletedEventArgs) Handles pIE1.DocumentCompleted
        DocComplete = True
    End Sub
    ''' <summary>
    ''' Logs into the portal with the values in the three boxes to test them, then logs out again
    ''' straight away. Returns True only when the page after the login post contains a
    ''' "/Log-Off.do?ID=" link. Otherwise it shows the portal's error text when recognised and
    ''' returns False. The wait cursor and the wait label are reset before each return.
    ''' </summary>
    Public Function procTANValidation(ByVal txtTanNo As TextBox, ByVal txtUserName As TextBox, ByVal txtPwd As TextBox, ByVal lblPlsWait As Label, ByVal frmName As Form) As Boolean
        frmName.Cursor = Cursors.WaitCursor
        blnLogin = False
        Try
            ' Each call starts with a new browser, and AddHandler connects it to Tmp.
            pIE1 = New WebBrowser
            AddHandler pIE1.DocumentCompleted, AddressOf Tmp
            pIE1.Navigate(TinPortal() & "/TIN/JSP/security/TanLogin.jsp", False)
            ' DoEvents pumps the UI message queue so the browser, on this same thread, can load
            ' the page and raise DocumentCompleted; without it the loop would never end. There is
            ' no time limit, so a page that never completes keeps the loop spinning.
            Do Until DocComplete = True
                Application.DoEvents()
            Loop
            Try
                ' Reading DomDocument throws when no document was loaded; that case is reported as
                ' a retry message.
                pIEdoc = pIE1.Document.DomDocument
            Catch ex As Exception
                MsgBox("Please try after some time.", MsgBoxStyle.Critical)
                frmName.Cursor = Cursors.Default
                lblPlsWait.Visible = False
                pIE1.Dispose()
                pIEdoc = Nothing
                pIE1 = Nothing
                Return blnLogin
            End Try
            DocComplete = False
            lblPlsWait.Visible = True

            ' The Exit For below leaves only the inner loop. The outer loop goes on over the
            ' remaining forms, and those skip every branch because only "logonForm" is acted on.
            For pfrm = 0 To pIEdoc.forms.length - 1
                For pFld = 0 To pIEdoc.forms.item(pfrm).length - 1

                    If pIEdoc.forms.item(pfrm).Name = "logonForm" Then
                        ' Fields are handled in form order: the user id, TAN and password are set
                        ' as they are met, and clicking submit posts the form at once. The inputs
                        ' are therefore sent filled only if they come before the submit button in
                        ' the form.
                        If pIEdoc.forms.item(pfrm)(pFld).Type = "text" Then
                            If pIEdoc.forms.item(pfrm)(pFld).Name = "userid" Then
                                pIEdoc.forms.item(pfrm)(pFld).value = txtUserName.Text
                            ElseIf pIEdoc.forms.item(pfrm)(pFld).Name = "tan" Then
                                pIEdoc.forms.item(pfrm)(pFld).value = txtTanNo.Text
                            End If
                        ElseIf pIEdoc.forms.item(pfrm)(pFld).Type = "password" Then
                            pIEdoc.forms.item(pfrm)(pFld).value = txtPwd.Text
                        ElseIf pIEdoc.forms.item(pfrm)(pFld).Type = "submit" Then
                            pIEdoc.forms.item(pfrm)(pFld).Click()

                            ' Waits for the page that follows the login post; pIEdoc is then
                            ' replaced so the checks below read that page and not the login form.
                            Do Until DocComplete = True
                                Application.DoEvents()
                                'Continue Page
                            Loop
                            pIEdoc = pIE1.Document.DomDocument
                            strHtmlVal = ""
                            Application.DoEvents()
                            ' The logoff link is the success test. ctr is the position just past
                            ' the 15-character "/Log-Off.do?ID=", or 0 when the page has no such
                            ' link.
                            Dim ctr As Integer = IIf(InStr(1, pIEdoc.documentElement.outerHTML, "/Log-Off.do?ID=") > 0, InStr(1, pIEdoc.documentElement.outerHTML, "/Log-Off.do?ID=") + 15, 0)
                            If ctr = 0 Then
                                ' Failures are recognised only by exact English phrases in the
                                ' page markup. If the portal changes its wording, no message
                                ' appears and the method still returns False.
                                If InStr(1, pIEdoc.documentElement.outerHTML, "Invalid User ID Or Password") > 0 Then
                                    MsgBox("Invalid User ID Or Password.", MsgBoxStyle.Critical)
                                    txtUserName.Text = ""
                                    txtPwd.Text = ""
                                    txtTanNo.Text = ""
                                ElseIf InStr(1, pIEdoc.documentElement.outerHTML, "You have Already Logged Into the System") > 0 Then
                                    MsgBox("You have Already Logged Into the System.", MsgBoxStyle.Critical)
                                ElseIf InStr(1, pIEdoc.documentElement.outerHTML, "You have Already Logged Into the System") > 0 Then
                                    MsgBox("Your Session Has Expired.Please Login Again.", MsgBoxStyle.Critical)
                                ElseIf InStr(1, pIEdoc.documentElement.outerHTML, "Your Session Has Expired.Please Login Again.") > 0 Then
                                    MsgBox("Your Session Has Expired.Please Login Again.", MsgBoxStyle.Critical)
                                End If
                            Else
                                MsgBox("Login Successful.", MsgBoxStyle.Information)
                                blnLogin = True

                                ' If the marker starts at position 100, ctr is 115, the first
                                ' character of the ID. If the next "','" starts at 121, Mid(html,
                                ' 115, 6) returns the six characters in between.
                                ctr = InStr(1, pIEdoc.documentElement.outerHTML, "/Log-Off.do?ID=") + 15
                                Dim lngLogOffEnd As Long = InStr(ctr, pIEdoc.documentElement.outerHTML, "','")
                                Dim strLogOffCode As String = Mid(pIEdoc.documentElement.outerHTML, ctr, lngLogOffEnd - ctr)
                                ' Only a numeric ID is used to log off. Otherwise the portal
                                ' session is left as it is and the method still returns True.
                                If IsNumeric(strLogOffCode) Then
                                    pIE1.Navigate(TinPortal() & "/TIN/Log-Off.do?ID=" & strLogOffCode)
                                    Application.DoEvents()
                                    ' The logoff page is not waited for through DocComplete.
                                    ' Instead the thread blocks for two seconds without pumping
                                    ' messages, then the method continues.
                                    Threading.Thread.Sleep(2000)
                                End If

                                DocComplete = False
                                Exit For
                            End If
                        End If
                    End If
                Next
            Next
            strHtmlVal = ""
            strHtmlVal = pIEdoc.documentElement.outerHTML
            Threading.Thread.Sleep(1000)


            lblPlsWait.Visible = False
            frmName.Cursor = Cursors.Default
            ' Closes the DOM document and disposes the browser. Clearing the fields means the next
            ' call starts with a new browser.
            pIEdoc.close()
            pIE1.Dispose()
            pIEdoc = Nothing
            pIE1 = Nothing

            Return blnLogin
        Catch ex As Exception
            MsgBox("Please try after some time.", MsgBoxStyle.Critical)
            lblPlsWait.Visible = False
            frmName.Cursor = Cursors.Default
            pIE1.Dispose()
            pIEdoc = Nothing
            pIE1 = Nothing
            Return blnLogin
        End Try
    End Function
    ''' <summary>
    ''' Logs in, opens the menu page named by strStartMenu, fills the statement-validation form and
    ''' then the KYC form with the challan and PAN details, and reads the reference number the
    ''' portal prints. It stores that reference in RequestDetail with intType as RequestType, then
    ''' logs off. Returns True only when the reference begins with a positive number. The database
    ''' side must already be set up through FillDataGrid.
    ''' </summary>
    Public Function procSubmit(ByVal txtTanNo As TextBox, ByVal txtUserName As TextBox, ByVal txtPwd As TextBox, ByVal lblPlsWait As Label, ByVal frmName As Form, ByVal txtPRN As TextBox, ByVal txtFormNo As TextBox, ByVal txtQuarter As TextBox, ByVal txtBsrCode As TextBox, ByVal cmbChallnSrno As String, ByVal txtDateofDeposit As TextBox, ByVal txtChallamt As TextBox, ByVal txtPan1 As TextBox, ByVal txtPan2 As TextBox, ByVal txtPan3 As TextBox, ByVal txtDedAmt1 As TextBox, ByVal txtDedAmt2 As TextBox, ByVal txtDedAmt3 As TextBox, ByVal strStartMenu As String, ByVal strEndMenu As String, ByVal strYear As String, ByVal intType As Integer) As Boolean
        frmName.Cursor = Cursors.WaitCursor
        ' These locals shadow the class fields of the same names, so this method's browser and
        ' page are separate from procTANValidation's; only DocComplete and Tmp are shared.
        Dim pIE1 As New WebBrowser
        Dim pIEdoc As MSHTML.HTMLDocument
        Dim blnLogin As Boolean
        Dim strHtmlVal As String
        Try
            pIE1 = New WebBrowser
            AddHandler pIE1.DocumentCompleted, AddressOf Tmp
            pIE1.Navigate(TinPortal() & "/TIN/JSP/security/TanLogin.jsp", False)

            Do Until DocComplete = True
                Application.DoEvents()
            Loop
            ' The flag is reset right after the wait, so the login click below is waited for
            ' separately.
            DocComplete = False
            Try
                pIEdoc = pIE1.Document.DomDocument
                Application.DoEvents()
                Threading.Thread.Sleep(1000)

            Catch ex As Exception
                MsgBox("Please try after some time.", MsgBoxStyle.Critical)
                frmName.Cursor = Cursors.Default
                lblPlsWait.Visible = False
                pIE1.Dispose()
                pIEdoc = Nothing
                pIE1 = Nothing
                Return blnLogin

            End Try

            Dim pfrm, pFld As Integer
            Dim blnFlag As Boolean = False
            ' The same login-form walk as procTANValidation. Here, though, everything after the
            ' submit click runs inside the branch for the submit button.
            For pfrm = 0 To pIEdoc.forms.length - 1
                For pFld = 0 To pIEdoc.forms.item(pfrm).length - 1
                    If pIEdoc.forms.item(pfrm).Name = "logonForm" Then
                        If pIEdoc.forms.item(pfrm)(pFld).Type = "text" Then
                            If pIEdoc.forms.item(pfrm)(pFld).Name = "userid" Then
                                pIEdoc.forms.item(pfrm)(pFld).value = txtUserName.Text
                            ElseIf pIEdoc.forms.item(pfrm)(pFld).Name = "tan" Then
                                pIEdoc.forms.item(pfrm)(pFld).value = txtTanNo.Text
                            End If
                        ElseIf pIEdoc.forms.item(pfrm)(pFld).Type = "password" Then
                            pIEdoc.forms.item(pfrm)(pFld).value = txtPwd.Text
                        ElseIf pIEdoc.forms.item(pfrm)(pFld).Type = "submit" Then
                            pIEdoc.forms.item(pfrm)(pFld).Click()
                            Do Until DocComplete = True
                                Application.DoEvents()
                                'Continue Page
                            Loop
                            DocComplete = False
                            pIEdoc = pIE1.Document.DomDocument

                            strHtmlVal = ""
                            Dim strString As String = ""
                            ' ctr points just past strStartMenu followed by the 20-character
                            ' "','/CommonKYC.do?ID=". With strStartMenu "M" and a match at
                            ' position 50, ctr = 50 + 1 + 20 = 71. If the text is absent, InStr
                            ' gives 0 and ctr is just the two lengths added, which points near the
                            ' top of the page.
                            Dim ctr As Integer = InStr(1, pIEdoc.documentElement.outerHTML, strStartMenu & "','/CommonKYC.do?ID=") + (Len(strStartMenu) + Len("','/CommonKYC.do?ID="))
                            ' lngEnd is where strEndMenu next appears. The text between ctr and
                            ' lngEnd becomes the menu ID, and strEndMenu is appended back when the
                            ' URL is built.
                            Dim lngEnd As Long = InStr(ctr, pIEdoc.documentElement.outerHTML, strEndMenu)
                            ' The error checks come after ctr is computed but before any text is
                            ' cut out, so a failed login never navigates further.
                            If InStr(1, pIEdoc.documentElement.outerHTML, "Invalid User ID Or Password") > 0 Then
                                MsgBox("Invalid User ID Or Password.", MsgBoxStyle.Critical)
                                txtUserName.Text = ""
                                txtPwd.Text = ""
                                txtTanNo.Text = ""
                                ' Exit Try jumps past End Try to the closing lines, which show the
                                ' generic retry message as well, dispose the browser and return
                                ' False.
                                Exit Try
                            ElseIf InStr(1, pIEdoc.documentElement.outerHTML, "You have Already Logged Into the System") > 0 Then
                                MsgBox("You have Already Logged Into the System.", MsgBoxStyle.Critical)
                                Exit Try
                            ElseIf InStr(1, pIEdoc.documentElement.outerHTML, "Your Session Has Expired.Please Login Again.") > 0 Then
                                MsgBox("Your Session Has Expired.Please Login Again.", MsgBoxStyle.Critical)
                                Exit Try

                            End If


                            'Select Quarterly Statement For Submission Menu
                            '============================================================================================

                            strString = Mid(pIEdoc.documentElement.outerHTML, ctr, lngEnd - ctr)
                            'End Quarterly Statement for submission menu
                            '==============================
                            pIE1.Navigate(TinPortal() & "/TIN/CommonKYC.do?ID=" & strString & strEndMenu, False)
                            ' Waits for the statement page; the flag is reset afterwards so the
                            ' form submit below is waited for separately.
                            Do Until DocComplete = True
                                Application.DoEvents()
                                'Continue Page
                            Loop
                            DocComplete = False
                            pIEdoc = Nothing
                            pIEdoc = pIE1.Document.DomDocument
                            ' Finds the form by name. If it is missing, pfrm keeps its current
                            ' value, and the Name test inside the loop prevents filling a
                            ' different form.
                            pfrm = FormIndex(pIEdoc, "commonKYCValidateStatement", pfrm)
                            ' Hidden inputs are skipped. The text input stmtRRRNo receives the
                            ' PRN. The three drop-downs receive the form number, quarter and
                            ' financial year; setting a drop-down's value selects the option with
                            ' that value.
                            For pFldStmt As Object = 0 To pIEdoc.forms.item(pfrm).length - 1
                                If pIEdoc.forms.item(pfrm).Name = "commonKYCValidateStatement" Then
                                    If pIEdoc.forms.item(pfrm)(pFldStmt).Type <> "hidden" Then
                                        If pIEdoc.forms.item(pfrm)(pFldStmt).Type = "text" Then
                                            Dim strCtrlName As String = pIEdoc.forms.item(pfrm)(pFldStmt).Name
                                            If strCtrlName = "stmtRRRNo" Then
                                                pIEdoc.forms.item(pfrm)(pFldStmt).value = txtPRN.Text
                                            End If
                                        Else
                                            If pIEdoc.forms.item(pfrm)(pFldStmt).Type = "select-one" Then
                                                Dim strCtrlName As String = pIEdoc.forms.item(pfrm)(pFldStmt).Name
                                                If strCtrlName = "stmtFormNo" Then
                                                    pIEdoc.forms.item(pfrm)(pFldStmt).value = txtFormNo.Text
                                                ElseIf strCtrlName = "stmtPeriod" Then
                                                    pIEdoc.forms.item(pfrm)(pFldStmt).value = txtQuarter.Text
                                                ElseIf strCtrlName = "stmtFinyr" Then
                                                    ' Keeps the first four characters and characters 8
                                                    ' to 9: "abcd-efgh" gives "abcdgh". A shorter
                                                    ' strYear yields fewer characters, because Mid stops
                                                    ' at the end of the string.
                                                    pIEdoc.forms.item(pfrm)(pFldStmt).value = Mid(strYear, 1, 4) & Mid(strYear, 8, 2)
                                                End If
                                            Else
                                                If pIEdoc.forms.item(pfrm)(pFldStmt).Type = "submit" Then
                                                    ' The click posts the form as soon as the loop
                                                    ' reaches the button, so only fields placed before
                                                    ' it are sent filled.
                                                    pIEdoc.forms.item(pfrm)(pFldStmt).Click()
                                                    Do Until DocComplete = True
                                                        Application.DoEvents()
                                                        'Continue Page
                                                    Loop
                                                    DocComplete = False
                                                End If

                                            End If
                                        End If
                                    End If

                                End If
                            Next
                            ' Re-reads the document, because the statement submit loaded a new
                            ' page that holds commonKYCForm.
                            pIEdoc = pIE1.Document.DomDocument
                            pfrm = FormIndex(pIEdoc, "commonKYCForm", pfrm)
                            ' Follows the same pattern as the statement form. Each named text
                            ' input gets its matching box, the challan serial number arrives as a
                            ' plain string, and the submit button posts the form when the loop
                            ' reaches it.
                            For pFldKyc As Object = 0 To pIEdoc.forms.item(pfrm).length - 1
                                If pIEdoc.forms.item(pfrm).Name = "commonKYCForm" Then
                                    If pIEdoc.forms.item(pfrm)(pFldKyc).Type <> "hidden" Then
                                        If pIEdoc.forms.item(pfrm)(pFldKyc).Type = "text" Then
                                            Dim strCtrlName As String = pIEdoc.forms.item(pfrm)(pFldKyc).Name
                                            If strCtrlName = "bsrCode" Then
                                                pIEdoc.forms.item(pfrm)(pFldKyc).value = txtBsrCode.Text
                                            ElseIf strCtrlName = "chalnSlNo" Then
                                                pIEdoc.forms.item(pfrm)(pFldKyc).value = cmbChallnSrno
                                            ElseIf strCtrlName = "chalnDate" Then
                                                pIEdoc.forms.item(pfrm)(pFldKyc).value = txtDateofDeposit.Text
                                            ElseIf strCtrlName = "chalnAmt" Then
                                                pIEdoc.forms.item(pfrm)(pFldKyc).value = txtChallamt.Text
                                            ElseIf strCtrlName = "kycPan1" Then
                                                pIEdoc.forms.item(pfrm)(pFldKyc).value = txtPan1.Text
                                            ElseIf strCtrlName = "kycPan2" Then
                                                pIEdoc.forms.item(pfrm)(pFldKyc).value = txtPan2.Text
                                            ElseIf strCtrlName = "kycPan3" Then
                                                pIEdoc.forms.item(pfrm)(pFldKyc).value = txtPan3.Text
                                            ElseIf strCtrlName = "kycAmt1" Then
                                                pIEdoc.forms.item(pfrm)(pFldKyc).value = txtDedAmt1.Text
                                            ElseIf strCtrlName = "kycAmt2" Then
                                                pIEdoc.forms.item(pfrm)(pFldKyc).value = txtDedAmt2.Text
                                            ElseIf strCtrlName = "kycAmt3" Then
                                                pIEdoc.forms.item(pfrm)(pFldKyc).value = txtDedAmt3.Text
                                            End If
                                        Else
                                            If pIEdoc.forms.item(pfrm)(pFldKyc).Type = "submit" Then
                                                pIEdoc.forms.item(pfrm)(pFldKyc).Click()
                                                Do Until DocComplete = True
                                                    Application.DoEvents()
                                                    'Continue Page
                                                Loop
                                                DocComplete = False
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                            ' Blocks the thread for two seconds before reading the result page.
                            Threading.Thread.Sleep(2000)
                            pIEdoc = pIE1.Document.DomDocument
                            strHtmlVal = pIEdoc.documentElement.outerHTML


                            ' The reference follows the 57-character phrase " file has been
                            ' generated successfully vide reference no. ", so ctr is the phrase's
                            ' start plus 57. When the phrase is missing, InStr gives 0 and ctr is
                            ' exactly 57.
                            ctr = InStr(1, pIEdoc.documentElement.outerHTML, " file has been generated successfully vide reference no. ") + 57
                            ' The end marker is searched for in an upper-cased copy, so ".<br>"
                            ' matches whatever case the page uses.
                            lngEnd = InStr(ctr, UCase(pIEdoc.documentElement.outerHTML), UCase(".<br>"))
                            strString = Mid(pIEdoc.documentElement.outerHTML, ctr, lngEnd - ctr)
                            ' ctr equal to 57 means the first success phrase was not on the page.
                            ' The code then submits commonKYCRequestForm and reads the reference
                            ' from the page that follows.
                            If ctr = 0 Or ctr = 57 Then
                                pfrm = FormIndex(pIEdoc, "commonKYCRequestForm", pfrm)
                                For pFldReq As Object = 0 To pIEdoc.forms.item(pfrm).length - 1
                                    If pIEdoc.forms.item(pfrm).Name = "commonKYCRequestForm" Then
                                        If pIEdoc.forms.item(pfrm)(pFldReq).Type <> "hidden" Then
                                            If pIEdoc.forms.item(pfrm)(pFldReq).Type = "submit" Then
                                                pIEdoc.forms.item(pfrm)(pFldReq).Click()
                                                Do Until DocComplete = True
                                                    Application.DoEvents()
                                                    'Continue Page
                                                Loop
                                                DocComplete = False
                                            End If
                                        End If
                                    End If
                                Next
                                pIEdoc = pIE1.Document.DomDocument
                                ' This phrase lacks " file", so it is 52 characters long and ctr
                                ' is its start plus 52. The reference here runs to the next ".".
                                ctr = InStr(1, pIEdoc.documentElement.outerHTML, " has been generated successfully vide reference no. ") + 52
                                lngEnd = InStr(ctr, pIEdoc.documentElement.outerHTML, ".")
                                strString = Mid(pIEdoc.documentElement.outerHTML, ctr, lngEnd - ctr)
                            End If

                            ' The portal error checks repeat on the final page. Any match leaves
                            ' through Exit Try before a row is stored.
                            If InStr(1, pIEdoc.documentElement.outerHTML, "Invalid User ID Or Password") > 0 Then
                                MsgBox("Invalid User ID Or Password.", MsgBoxStyle.Critical)
                                txtUserName.Text = ""
                                txtPwd.Text = ""
                                txtTanNo.Text = ""
                                Exit Try
                            End If
                            If InStr(1, pIEdoc.documentElement.outerHTML, "You have Already Logged Into the System") > 0 Then
                                MsgBox("You have Already Logged Into the System.", MsgBoxStyle.Critical)
                                Exit Try
                            End If
                            If InStr(1, pIEdoc.documentElement.outerHTML, "Your Session Has Expired.Please Login Again.") > 0 Then
                                MsgBox("Your Session Has Expired.Please Login Again.", MsgBoxStyle.Critical)
                                Exit Try
                            End If
                            ' intType is joined into the SQL text as a literal, while the other
                            ' values are passed as parameters. For OleDb, the parameters below
                            ' must stay in the order FormNo, Quarter, RequestNo1, RequestDt to
                            ' match the VALUES list.
                            Dim strInsert As String = "insert into RequestDetail(RequestType,FormNo,Quarter,RequestNo1,RequestDt) " & _
                                     "Values(" & intType & ",@FormNo,@Quarter,@RequestNo1,@RequestDt)"
                            ' Uses strDBType and whichever connection OpenConn last built in this
                            ' instance.
                            If UCase(strDBType) = "ACCESS" Then
                                Dim objCmd As New OleDbCommand(strInsert, ConAccess)
                                objCmd.Parameters.AddWithValue("@FormNo", txtFormNo.Text)
                                objCmd.Parameters.AddWithValue("@Quarter", txtQuarter.Text)
                                objCmd.Parameters.AddWithValue("@RequestNo1", strString)
                                objCmd.Parameters.AddWithValue("@RequestDt", Date.Now)
                                ConAccess.Open()
                                objCmd.ExecuteNonQuery()
                                ConAccess.Close()
                            Else
                                Dim objCmd As New SqlCommand(strInsert, conSQL)
                                objCmd.Parameters.AddWithValue("@FormNo", txtFormNo.Text)
                                objCmd.Parameters.AddWithValue("@Quarter", txtQuarter.Text)
                                objCmd.Parameters.AddWithValue("@RequestNo1", strString)
                                objCmd.Parameters.AddWithValue("@RequestDt", Date.Now)
                                conSQL.Open()
                                objCmd.ExecuteNonQuery()
                                conSQL.Close()
                            End If
                            ' Val reads leading digits and stops at the first other character:
                            ' "123A" gives 123 and True, while "ABC" or "" gives 0 and False. The
                            ' row has already been inserted either way.
                            blnLogin = Val(strString) > 0
                            ' The message shows the menu text followed by whatever text was cut
                            ' out as the reference.
                            MsgBox(strStartMenu & " " & strString, MsgBoxStyle.OkOnly)

                            ' Takes the logoff ID from strHtmlVal, the KYC result page saved
                            ' before any request-form step. It uses the same 15-character offset
                            ' and "','" end marker as procTANValidation.
                            ctr = InStr(1, strHtmlVal, "/Log-Off.do?ID=") + 15
                            lngEnd = InStr(ctr, strHtmlVal, "','")
                            strString = Mid(strHtmlVal, ctr, lngEnd - ctr)
                            If IsNumeric(strString) Then
                                pIE1.Navigate(TinPortal() & "/TIN/Log-Off.do?ID=" & strString)
                                Do Until DocComplete = True
                                    Application.DoEvents()
                                    'Continue Page
                                Loop
                                DocComplete = False

                                blnFlag = True
                                ' Setting blnFlag makes the outer loop stop as well, once a
                                ' numeric logoff ID has been used.
                                Exit For
                            End If
                        End If
                    End If
                Next
                If blnFlag = True Then Exit For
            Next
            strHtmlVal = ""
            strHtmlVal = pIEdoc.documentElement.outerHTML

            Threading.Thread.Sleep(1000)
            lblPlsWait.Visible = False
            frmName.Cursor = Cursors.Default
            pIEdoc.close()
            pIE1.Dispose()
            pIEdoc = Nothing
            pIE1 = Nothing

            Return blnLogin
        Catch ex As Exception
            ' Any exception above ends here with the generic message. If the database insert
            ' threw, blnLogin is still False, because it is set only after the insert.
            MsgBox("Please try after some time.", MsgBoxStyle.Critical)
            lblPlsWait.Visible = False
            frmName.Cursor = Cursors.Default
            pIE1.Dispose()
            pIEdoc = Nothing
            pIE1 = Nothing
            Return blnLogin
        End Try
        ' Reached only through Exit Try after a portal error message. The result is False at this
        ' point, because blnLogin is set only after the insert.
        MsgBox("Please try after some time.", MsgBoxStyle.Critical)
        lblPlsWait.Visible = False
        frmName.Cursor = Cursors.Default
        pIE1.Dispose()
        pIEdoc = Nothing
        pIE1 = Nothing
        Return blnLogin

    End Function
    ''' <summary>
    ''' Runs the same sequence as procSubmit with the same parameters: login, menu page, statement
    ''' form, KYC form, reference capture, RequestDetail insert and logoff. A change to the portal
    ''' flow in one method has to be repeated in the other.
    ''' </summary>
    Public Function procSubmit16A(ByVal txtTanNo As TextBox, ByVal txtUserName As TextBox, ByVal txtPwd As TextBox, ByVal lblPlsWait As Label, ByVal frmName As Form, ByVal txtPRN As TextBox, ByVal txtFormNo As TextBox, ByVal txtQuarter As TextBox, ByVal txtBsrCode As TextBox, ByVal cmbChallnSrno As String, ByVal txtDateofDeposit As TextBox, ByVal txtChallamt As TextBox, ByVal txtPan1 As TextBox, ByVal txtPan2 As TextBox, ByVal txtPan3 As TextBox, ByVal txtDedAmt1 As TextBox, ByVal txtDedAmt2 As TextBox, ByVal txtDedAmt3 As TextBox, ByVal strStartMenu As String, ByVal strEndMenu As String, ByVal strYear As String, ByVal intType As Integer) As Boolean
        frmName.Cursor = Cursors.WaitCursor
        Dim pIE1 As New WebBrowser
        Dim pIEdoc As MSHTML.HTMLDocument
        Dim blnLogin As Boolean
        Dim strHtmlVal As String
        Try
            pIE1 = New WebBrowser
            AddHandler pIE1.DocumentCompleted, AddressOf Tmp
            pIE1.Navigate(TinPortal() & "/TIN/JSP/security/TanLogin.jsp", False)

            Do Until DocComplete = True
                Application.DoEvents()
            Loop
            DocComplete = False
            Try
                pIEdoc = pIE1.Document.DomDocument
                Application.DoEvents()
                Threading.Thread.Sleep(1000)

            Catch ex As Exception
                MsgBox("Please try after some time.", MsgBoxStyle.Critical)
                frmName.Cursor = Cursors.Default
                lblPlsWait.Visible = False
                pIE1.Dispose()
                pIEdoc = Nothing
                pIE1 = Nothing
                Return blnLogin

            End Try

            Dim pfrm, pFld As Integer
            Dim blnFlag As Boolean = False
            For pfrm = 0 To pIEdoc.forms.length - 1
                For pFld = 0 To pIEdoc.forms.item(pfrm).length - 1
                    If pIEdoc.forms.item(pfrm).Name = "logonForm" Then
                        If pIEdoc.forms.item(pfrm)(pFld).Type = "text" Then
                            If pIEdoc.forms.item(pfrm)(pFld).Name = "userid" Then
                                pIEdoc.forms.item(pfrm)(pFld).value = txtUserName.Text
                            ElseIf pIEdoc.forms.item(pfrm)(pFld).Name = "tan" Then
                                pIEdoc.forms.item(pfrm)(pFld).value = txtTanNo.Text
                            End If
                        ElseIf pIEdoc.forms.item(pfrm)(pFld).Type = "password" Then
                            pIEdoc.forms.item(pfrm)(pFld).value = txtPwd.Text
                        ElseIf pIEdoc.forms.item(pfrm)(pFld).Type = "submit" Then
                            pIEdoc.forms.item(pfrm)(pFld).Click()
                            Do Until DocComplete = True
                                Application.DoEvents()
                                'Continue Page
                            Loop
                            DocComplete = False
                            pIEdoc = pIE1.Document.DomDocument

                            strHtmlVal = ""
                            Dim strString As String = ""
                            ' The menu ID lies between strStartMenu plus "','/CommonKYC.do?ID="
                            ' and the next strEndMenu, worked out as in procSubmit.
                            Dim ctr As Integer = InStr(1, pIEdoc.documentElement.outerHTML, strStartMenu & "','/CommonKYC.do?ID=") + (Len(strStartMenu) + Len("','/CommonKYC.do?ID="))
                            Dim lngEnd As Long = InStr(ctr, pIEdoc.documentElement.outerHTML, strEndMenu)
                            If InStr(1, pIEdoc.documentElement.outerHTML, "Invalid User ID Or Password") > 0 Then
                                MsgBox("Invalid User ID Or Password.", MsgBoxStyle.Critical)
                                txtUserName.Text = ""
                                txtPwd.Text = ""
                                txtTanNo.Text = ""
                                Exit Try
                            ElseIf InStr(1, pIEdoc.documentElement.outerHTML, "You have Already Logged Into the System") > 0 Then
                                MsgBox("You have Already Logged Into the System.", MsgBoxStyle.Critical)
                                Exit Try
                            ElseIf InStr(1, pIEdoc.documentElement.outerHTML, "Your Session Has Expired.Please Login Again.") > 0 Then
                                MsgBox("Your Session Has Expired.Please Login Again.", MsgBoxStyle.Critical)
                                Exit Try

                            End If


                            'Select Quarterly Statement For Submission Menu
                            '============================================================================================

                            strString = Mid(pIEdoc.documentElement.outerHTML, ctr, lngEnd - ctr)
                            'End Quarterly Statement for submission menu
                            '==============================
                            pIE1.Navigate(TinPortal() & "/TIN/CommonKYC.do?ID=" & strString & strEndMenu, False)
                            Do Until DocComplete = True
                                Application.DoEvents()
                                'Continue Page
                            Loop
                            DocComplete = False
                            pIEdoc = Nothing
                            pIEdoc = pIE1.Document.DomDocument
                            pfrm = FormIndex(pIEdoc, "commonKYCValidateStatement", pfrm)
                            For pFldStmt As Object = 0 To pIEdoc.forms.item(pfrm).length - 1
                                If pIEdoc.forms.item(pfrm).Name = "commonKYCValidateStatement" Then
                                    If pIEdoc.forms.item(pfrm)(pFldStmt).Type <> "hidden" Then
                                        If pIEdoc.forms.item(pfrm)(pFldStmt).Type = "text" Then
                                            Dim strCtrlName As String = pIEdoc.forms.item(pfrm)(pFldStmt).Name
                                            If strCtrlName = "stmtRRRNo" Then
                                                pIEdoc.forms.item(pfrm)(pFldStmt).value = txtPRN.Text
                                            End If
                                        Else
                                            If pIEdoc.forms.item(pfrm)(pFldStmt).Type = "select-one" Then
                                                Dim strCtrlName As String = pIEdoc.forms.item(pfrm)(pFldStmt).Name
                                                If strCtrlName = "stmtFormNo" Then
                                                    pIEdoc.forms.item(pfrm)(pFldStmt).value = txtFormNo.Text
                                                ElseIf strCtrlName = "stmtPeriod" Then
                                                    pIEdoc.forms.item(pfrm)(pFldStmt).value = txtQuarter.Text
                                                ElseIf strCtrlName = "stmtFinyr" Then
                                                    pIEdoc.forms.item(pfrm)(pFldStmt).value = Mid(strYear, 1, 4) & Mid(strYear, 8, 2)
                                                End If
                                            Else
                                                If pIEdoc.forms.item(pfrm)(pFldStmt).Type = "submit" Then
                                                    pIEdoc.forms.item(pfrm)(pFldStmt).Click()
                                                    Do Until DocComplete = True
                                                        Application.DoEvents()
                                                        'Continue Page
                                                    Loop
                                                    DocComplete = False
                                                End If

                                            End If
                                        End If
                                    End If

                                End If
                            Next

                            pIEdoc = pIE1.Document.DomDocument
                            pfrm = FormIndex(pIEdoc, "commonKYCForm", pfrm)
                            For pFldKyc As Object = 0 To pIEdoc.forms.item(pfrm).length - 1
                                If pIEdoc.forms.item(pfrm).Name = "commonKYCForm" Then
                                    If pIEdoc.forms.item(pfrm)(pFldKyc).Type <> "hidden" Then
                                        If pIEdoc.forms.item(pfrm)(pFldKyc).Type = "text" Then
                                            Dim strCtrlName As String = pIEdoc.forms.item(pfrm)(pFldKyc).Name
                                            If strCtrlName = "bsrCode" Then
                                                pIEdoc.forms.item(pfrm)(pFldKyc).value = txtBsrCode.Text
                                            ElseIf strCtrlName = "chalnSlNo" Then
                                                pIEdoc.forms.item(pfrm)(pFldKyc).value = cmbChallnSrno
                                            ElseIf strCtrlName = "chalnDate" Then
                                                pIEdoc.forms.item(pfrm)(pFldKyc).value = txtDateofDeposit.Text
                                            ElseIf strCtrlName = "chalnAmt" Then
                                                pIEdoc.forms.item(pfrm)(pFldKyc).value = txtChallamt.Text
                                            ElseIf strCtrlName = "kycPan1" Then
                                                pIEdoc.forms.item(pfrm)(pFldKyc).value = txtPan1.Text
                                            ElseIf strCtrlName = "kycPan2" Then
                                                pIEdoc.forms.item(pfrm)(pFldKyc).value = txtPan2.Text
                                            ElseIf strCtrlName = "kycPan3" Then
                                                pIEdoc.forms.item(pfrm)(pFldKyc).value = txtPan3.Text
                                            ElseIf strCtrlName = "kycAmt1" Then
                                                pIEdoc.forms.item(pfrm)(pFldKyc).value = txtDedAmt1.Text
                                            ElseIf strCtrlName = "kycAmt2" Then
                                                pIEdoc.forms.item(pfrm)(pFldKyc).value = txtDedAmt2.Text
                                            ElseIf strCtrlName = "kycAmt3" Then
                                                pIEdoc.forms.item(pfrm)(pFldKyc).value = txtDedAmt3.Text
                                            End If
                                        Else
                                            If pIEdoc.forms.item(pfrm)(pFldKyc).Type = "submit" Then
                                                pIEdoc.forms.item(pfrm)(pFldKyc).Click()
                                                Do Until DocComplete = True
                                                    Application.DoEvents()
                                                    'Continue Page
                                                Loop
                                                DocComplete = False
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                            Threading.Thread.Sleep(2000)
                            pIEdoc = pIE1.Document.DomDocument
                            strHtmlVal = pIEdoc.documentElement.outerHTML


                            ctr = InStr(1, pIEdoc.documentElement.outerHTML, " file has been generated successfully vide reference no. ") + 57
                            lngEnd = InStr(ctr, UCase(pIEdoc.documentElement.outerHTML), UCase(".<br>"))
                            strString = Mid(pIEdoc.documentElement.outerHTML, ctr, lngEnd - ctr)
                            ' As in procSubmit, ctr equal to 57 means the first success phrase was
                            ' missing, so the request form is submitted and the second phrase is
                            ' read instead.
                            If ctr = 0 Or ctr = 57 Then
                                pfrm = FormIndex(pIEdoc, "commonKYCRequestForm", pfrm)
                                For pFldReq As Object = 0 To pIEdoc.forms.item(pfrm).length - 1
                                    If pIEdoc.forms.item(pfrm).Name = "commonKYCRequestForm" Then
                                        If pIEdoc.forms.item(pfrm)(pFldReq).Type <> "hidden" Then
                                            If pIEdoc.forms.item(pfrm)(pFldReq).Type = "submit" Then
                                                pIEdoc.forms.item(pfrm)(pFldReq).Click()
                                                Do Until DocComplete = True
                                                    Application.DoEvents()
                                                    'Continue Page
                                                Loop
                                                DocComplete = False
                                            End If
                                        End If
                                    End If
                                Next
                                pIEdoc = pIE1.Document.DomDocument
                                ctr = InStr(1, pIEdoc.documentElement.outerHTML, " has been generated successfully vide reference no. ") + 52
                                lngEnd = InStr(ctr, pIEdoc.documentElement.outerHTML, ".")
                                strString = Mid(pIEdoc.documentElement.outerHTML, ctr, lngEnd - ctr)
                            End If

                            If InStr(1, pIEdoc.documentElement.outerHTML, "Invalid User ID Or Password") > 0 Then
                                MsgBox("Invalid User ID Or Password.", MsgBoxStyle.Critical)
                                txtUserName.Text = ""
                                txtPwd.Text = ""
                                txtTanNo.Text = ""
                                Exit Try
                            End If
                            If InStr(1, pIEdoc.documentElement.outerHTML, "You have Already Logged Into the System") > 0 Then
                                MsgBox("You have Already Logged Into the System.", MsgBoxStyle.Critical)
                                Exit Try
                            End If
                            If InStr(1, pIEdoc.documentElement.outerHTML, "Your Session Has Expired.Please Login Again.") > 0 Then
                                MsgBox("Your Session Has Expired.Please Login Again.", MsgBoxStyle.Critical)
                                Exit Try
                            End If
                            Dim strInsert As String = "insert into RequestDetail(RequestType,FormNo,Quarter,RequestNo1,RequestDt) " & _
                                     "Values(" & intType & ",@FormNo,@Quarter,@RequestNo1,@RequestDt)"
                            If UCase(strDBType) = "ACCESS" Then
                                Dim objCmd As New OleDbCommand(strInsert, ConAccess)
                                objCmd.Parameters.AddWithValue("@FormNo", txtFormNo.Text)
                                objCmd.Parameters.AddWithValue("@Quarter", txtQuarter.Text)
                                objCmd.Parameters.AddWithValue("@RequestNo1", strString)
                                objCmd.Parameters.AddWithValue("@RequestDt", Date.Now)
                                ConAccess.Open()
                                objCmd.ExecuteNonQuery()
                                ConAccess.Close()
                            Else
                                Dim objCmd As New SqlCommand(strInsert, conSQL)
                                objCmd.Parameters.AddWithValue("@FormNo", txtFormNo.Text)
                                objCmd.Parameters.AddWithValue("@Quarter", txtQuarter.Text)
                                objCmd.Parameters.AddWithValue("@RequestNo1", strString)
                                objCmd.Parameters.AddWithValue("@RequestDt", Date.Now)
                                conSQL.Open()
                                objCmd.ExecuteNonQuery()
                                conSQL.Close()
                            End If
                            ' The result is True only when the reference text starts with a
                            ' positive number; the row is stored regardless.
                            blnLogin = Val(strString) > 0
                            MsgBox(strStartMenu & " " & strString, MsgBoxStyle.OkOnly)

                            ctr = InStr(1, strHtmlVal, "/Log-Off.do?ID=") + 15
                            lngEnd = InStr(ctr, strHtmlVal, "','")
                            strString = Mid(strHtmlVal, ctr, lngEnd - ctr)
                            If IsNumeric(strString) Then
                                pIE1.Navigate(TinPortal() & "/TIN/Log-Off.do?ID=" & strString)
                                Do Until DocComplete = True
                                    Application.DoEvents()
                                    'Continue Page
                                Loop
                                DocComplete = False

                                blnFlag = True
                                Exit For
                            End If
                        End If
                    End If
                Next
                If blnFlag = True Then Exit For
            Next
            strHtmlVal = ""
            strHtmlVal = pIEdoc.documentElement.outerHTML

            Threading.Thread.Sleep(1000)
            lblPlsWait.Visible = False
            frmName.Cursor = Cursors.Default
            pIEdoc.close()
            pIE1.Dispose()
            pIEdoc = Nothing
            pIE1 = Nothing

            Return blnLogin
        Catch ex As Exception
            MsgBox("Please try after some time.", MsgBoxStyle.Critical)
            lblPlsWait.Visible = False
            frmName.Cursor = Cursors.Default
            pIE1.Dispose()
            pIEdoc = Nothing
            pIE1 = Nothing
            Return blnLogin
        End Try
        ' Reached only through Exit Try, so the caller gets False after both the specific and the
        ' generic messages.
        MsgBox("Please try after some time.", MsgBoxStyle.Critical)
        lblPlsWait.Visible = False
        frmName.Cursor = Cursors.Default
        pIE1.Dispose()
        pIEdoc = Nothing
        pIE1 = Nothing
        Return blnLogin

    End Function
    ' Index of the form named strName in the document; intDefault when it has no such form.
    Private Shared Function FormIndex(ByVal doc As Object, ByVal strName As String, ByVal intDefault As Integer) As Integer
        ' Names are compared exactly, and the first form with the name wins when several share it.
        For i As Integer = 0 To doc.forms.length - 1
            If doc.forms.item(i).Name = strName Then Return i
        Next
        ' The fallback lets callers keep their previous form index when the page has no form by
        ' that name.
        Return intDefault
    End Function
    ''' <summary>
    ''' Requests the portal's login page and returns True when any response arrives. Any exception
    ''' inside the Try, such as a timeout, a name-resolution failure or an HTTP error status that
    ''' GetResponse raises as WebException, leaves the default False.
    ''' </summary>
    Public Shared Function CheckInternetConnection() As Boolean
        Dim oRequest As Net.WebRequest
        Dim oResponse As Net.WebResponse

        ' To validate internet connection
        Dim oUri As New System.Uri(TinPortal() & "/TIN/JSP/security/TanLogin.jsp")

        ' The Uri and the request are created outside the Try, so a malformed TinPortal setting
        ' throws to the caller instead of returning False.
        oRequest = System.Net.WebRequest.Create(oUri)
        Try
            oRequest.Timeout = 20000 '20 Secs
            oResponse = oRequest.GetResponse
            ' Closing the response releases the connection; the body is never read.
            oResponse.Close()
            CheckInternetConnection = True
            oRequest = Nothing
        Catch ex As Exception
            oRequest = Nothing
        End Try
    End Function
End Class
