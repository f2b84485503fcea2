' Runs a tray-resident form that periodically copies company-group and item rows from the local
' SQL Server database to two remote JSON endpoints over HTTPS. On load it checks for a single
' instance, server settings, database and internet access, then starts TimerAPI, whose ticks
' launch BackgroundWorker1. The worker calls CreateCompany and then CreateItems. Each one
' snapshots its source rows into a scratch table, pages through it by ascending key, and posts
' each page through PostRequest. Results travel through shared fields (mStatusCode, mStrResponse,
' mLastCode), so the two uploads must run one after the other, never at the same time.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Web
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Public Class frmExportData
    ''' <summary>
    ''' Treats the network as reachable only if a stream to a fixed public web address opens; any
    ''' exception, such as DNS failure, timeout or HTTP error, yields False.
    ''' </summary>
    Public Function CheckForInternetConnection() As Boolean
        Try
            Using client = New WebClient()
                Using stream = client.OpenRead("http://www.google.com")
                    Return True
                End Using
            End Using
        Catch
            Return False
        End Try
    End Function

    Dim mTradename As String
    Dim mInterval As Integer
    Dim mStrsql As String
    Dim dr As SqlClient.SqlDataReader
    Dim mJsonStr, mStrResponse As String
    ''' <summary>
    ''' Holds the last HTTP status from PostRequest or methodRequest, 0 while a request is starting,
    ''' or 5 when the request failed without any HTTP response; CheckStatusErr reads it.
    ''' </summary>
    Dim mStatusCode As Integer
    Dim mResError As Boolean
    Dim mError As Boolean
    Dim mFullUpload As Boolean = False
    Dim murl, murldt As String
    Dim mdt As New DataTable
    Dim mUrlCompanyCreate, mUrlItemCreate, mUrlItemStock As String
    Dim mLastUpdatedDate As String
    Dim mBranchcode As String
    Dim mAllCode As String = ""
    ''' <summary>
    ''' Keyset paging cursor holding the highest key sent in the previous page; the next page
    ''' selects only keys greater than it.
    ''' </summary>
    Dim mLastCode As Long = 0

    ''' <summary>
    ''' Sends ReqString as a UTF-8 JSON POST body and returns the trimmed response text, also kept
    ''' in mStrResponse. The outcome goes to mStatusCode: the real status on success or on an HTTP
    ''' error response, or 5 for failures with no response. Error bodies are returned like normal
    ''' bodies, so callers must check CheckStatusErr.
    ''' </summary>
    Public Function PostRequest(ByVal ReqURL As String, ByVal ReqString As String) As String
        mStatusCode = 0
        Try
            Dim request = DirectCast(WebRequest.Create(ReqURL), HttpWebRequest)
            request.Timeout = 500000
            request.ContentType = "application/json"
            request.Method = "POST"
            ' The certificate callback and TLS 1.2 are process-wide ServicePointManager settings,
            ' so setting them here also affects every other request in the process.
            System.Net.ServicePointManager.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(AddressOf ValidateRemoteCertificate)
            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Dim buffer = System.Text.Encoding.UTF8.GetBytes(ReqString)
            Using stream = request.GetRequestStream()
                stream.Write(buffer, 0, buffer.Length)
                stream.Close()
            End Using

            Using response = DirectCast(request.GetResponse(), HttpWebResponse)
                mStatusCode = response.StatusCode
                Dim reader = New StreamReader(response.GetResponseStream())
                mStrResponse = reader.ReadToEnd().Trim()
                reader.Close()
            End Using
        Catch ex As WebException When ex.Response IsNot Nothing
            ' The server answered with an error status, so its body is still read and returned for
            ' logging instead of being lost.
            mStatusCode = DirectCast(ex.Response, HttpWebResponse).StatusCode
            mResError = True
            Dim reader = New StreamReader(ex.Response.GetResponseStream())
            Try
                mStrResponse = reader.ReadToEnd()
            Catch ex1 As Exception
            Finally
                reader.Close()
            End Try
        Catch ex As Exception
            mStrResponse = ex.Message
            ' 5 is below every HTTP status, so CheckStatusErr reports no error for a
            ' connection-level failure; the exception text becomes the response.
            mStatusCode = 5
        End Try
        Return mStrResponse.Trim
    End Function

    ''' <summary>
    ''' Like PostRequest, but lets the caller choose the HTTP method and sets a browser user agent,
    ''' an explicit Content-Length and no keep-alive. The response text is not trimmed.
    ''' </summary>
    Public Function methodRequest(url As String, reqString As String, Optional ByVal lReqMethod As String = "POST") As String
        Dim request As HttpWebRequest = DirectCast(WebRequest.Create(url), HttpWebRequest)
        request.Method = lReqMethod
        request.ContentType = "application/json"
        request.UserAgent = "Mozilla/5.0 (Windows NT 6.1; WOW64) AppleWebKit/537.36 (KHTML, like Gecko) Chrome/43.0.2357.134 Safari/537.36"

        request.KeepAlive = False

        Dim reqBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(reqString)
        request.ContentLength = reqBytes.Length

        ' The body is written before the Try, so failures to connect or send propagate to the
        ' caller instead of setting mStatusCode to 5.
        Using dataStream As Stream = request.GetRequestStream()
            dataStream.Write(reqBytes, 0, reqBytes.Length)
        End Using
        If IsDBNull(request) Then
            Throw New ArgumentNullException("request")
        End If

        Try
            Using response As WebResponse = request.GetResponse()
                mStatusCode = DirectCast(response, HttpWebResponse).StatusCode
                Dim reader As New StreamReader(response.GetResponseStream())

                Try
                    mStrResponse = reader.ReadToEnd()

                Catch ex As Exception
                Finally
                    reader.Close()
                End Try

            End Using
        Catch ex As WebException When ex.Response IsNot Nothing
            mStatusCode = DirectCast(ex.Response, HttpWebResponse).StatusCode
            mResError = True
            Dim reader = New StreamReader(ex.Response.GetResponseStream())
            Try
                mStrResponse = reader.ReadToEnd()
            Catch ex1 As Exception
            Finally
                reader.Close()
            End Try
        Catch ex As Exception
            mStrResponse = ex.Message
            mStatusCode = 5
        End Try
        Return mStrResponse
    End Function

    ''' <summary>
    ''' Downloads url as a string into mStrResponse. On a WebException the exception message is
    ''' stored and returned in place of a body, so callers cannot tell it apart from content by the
    ''' return value alone.
    ''' </summary>
    Public Function methodRequestGet(ByVal url As String) As String
        Try
            Dim myWebClient As New WebClient()
            Dim response = myWebClient.DownloadString(url)

            Me.mStrResponse = response
        Catch ex As WebException
            Me.mStrResponse = ex.Message
        End Try
        Return Me.mStrResponse
    End Function

    Private Sub frmExportData_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' The first activation, at start, sends the form to the tray through the Resize handler.
        RemoveHandler Me.Activated, AddressOf frmExportData_Activated
        Me.WindowState = FormWindowState.Minimized
        frmExportData_Resize(sender, e)
    End Sub

    ''' <summary>
    ''' Closes the shared connection and stops the worker when the form is torn down.
    ''' </summary>
    Private Sub frmExportData_Disposed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Disposed
        If db.State = ConnectionState.Open Then db.Close()
        Me.BackgroundWorker1.CancelAsync()
        Me.BackgroundWorker1.Dispose()
        Me.Close()
    End Sub
    ''' <summary>
    ''' Runs on every close path, including btnClose, the tray menu's Close item and a missing
    ''' branch code on load.
    ''' </summary>
    Private Sub frmExportData_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            ' Ends this process when it runs under this application's name; another instance is left running.
            Dim process As System.Diagnostics.Process() = Array.FindAll(System.Diagnostics.Process.GetProcessesByName(gAppName), Function(p) p.Id = System.Diagnostics.Process.GetCurrentProcess.Id)
            If process.Length > 0 Then
                process(0).Kill()
            End If
        Catch ex As Exception
        End Try
    End Sub
    Public Shared Function ValidateRemoteCertificate(sender As Object, certificate As X509Certificate, chain As X509Chain, sslPolicyErrors As SslPolicyErrors) As Boolean
        'Accept only certificates that pass the standard validation.
        Return sslPolicyErrors = SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Startup sequence, where each failure stops the rest: build the tray menu and enforce a
    ''' single instance, obtain server settings, connect, require a branch code and internet access,
    ''' then read the branch code and trade name and start the sync timer.
    ''' </summary>
    Private Sub frmExportData_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Dim ctxMenu = New ContextMenu
        Dim mItem = New MenuItem("Close")
        AddHandler mItem.Click, AddressOf Me.btnClose_Click
        ctxMenu.MenuItems.Add(mItem)
        Me.NotifyIconAPI.ContextMenu = ctxMenu

        'do not kill the application which is already running

        Try
            gAppName = System.Diagnostics.Process.GetCurrentProcess.ProcessName
            Me.Text = gAppName
            Dim process As System.Diagnostics.Process() = System.Diagnostics.Process.GetProcessesByName(gAppName)
            ' Counts every process with this executable's name, so a second copy closes itself and
            ' leaves the first running.
            If process.Length > 1 Then Close()
        Catch ex As Exception
        End Try

        ' The GoTo loop keeps reopening the settings dialog until ServerDetail.txt exists, so the
        ' form cannot continue without server details.
        If File.Exists(Application.StartupPath & "\ServerDetail.txt") = False Then
DataSource:
            ServerDetails.ShowDialog()
        End If

        If File.Exists(Application.StartupPath & "\ServerDetail.txt") = False Then
            GoTo DataSource
        End If

        If Connect() Then
            ' gInterval is read as hours and converted to timer milliseconds, for example "2"
            ' gives 2 × 60 × 60 × 1000 = 7,200,000.
            mInterval = CDbl(gInterval) * 60 * 60 * 1000
        Else
            MessageBox.Show("Failed Database Connectivity!!", "DorreTra")
            Application.Exit()
            Exit Sub
        End If
        If gBranchCode = "" Then
            btnClose_Click(Nothing, Nothing)
            Exit Sub
        End If

        If Not CheckForInternetConnection() Then
            Switch(False, "No Internet Connectivity !!! Try later !")
            ShowNotify("Please Check Internet !!! ErrorCode=" & mStatusCode.ToString())
            Exit Sub
        End If
        Dim dr As SqlClient.SqlDataReader
        ' mBranchcode comes from the control table and is only used in the item status condition;
        ' the "did" value sent to the server uses the global gBranchCode instead.
        dr = gda.GetRecords("select BranchCode from control")
        If dr.HasRows Then
            dr.Read()
            mBranchcode = dr!BranchCode.ToString.Trim
        Else
            mBranchcode = ""
        End If
        dr.Close()

        dr = gda.GetRecords("select mValue from ModuleName where mCaption='TRADENAME'")
        If dr.HasRows Then
            dr.Read()
            mTradename = dr!mValue.ToString.Trim
        Else
            mTradename = ""
        End If
        dr.Close()

        ServicePointManager.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(AddressOf ValidateRemoteCertificate)
        murl = "https://www.upload-host.example/bulkupdate.php"
        mUrlItemCreate = murl
        mUrlCompanyCreate = "https://www.upload-host.example/companyupdate.php"

        Switch(True)
        ShowNotify("Connection Established for Synchronization ! ")
        ' The first sync starts 5 seconds after load; CreateCompany and CreateItems then set the
        ' timer to mInterval for later runs.
        TimerAPI.Interval = 5000
        TimerAPI.Start()
        ' Turns off the cross-thread check, so DoWork and its callees can set TimerAPI and
        ' btnFullUpload.Cursor from the worker thread without an exception.
        CheckForIllegalCrossThreadCalls = False

    End Sub

    ''' <summary>
    ''' Minimizing hides the window and leaves only the tray icon; restoring hides the icon again.
    ''' </summary>
    Private Sub frmExportData_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Resize
        If Me.WindowState = FormWindowState.Minimized Then
            ShowNotify(gAppName & " Minimized.")
            Me.Hide()
        Else
            NotifyIconAPI.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Shows the tray icon and a balloon with Msg, requesting a 25-second display time.
    ''' </summary>
    Public Sub ShowNotify(ByVal Msg As String)
        Me.NotifyIconAPI.Visible = True
        Me.NotifyIconAPI.BalloonTipTitle = gAppName
        Me.NotifyIconAPI.BalloonTipText = Msg
        Me.NotifyIconAPI.Text = gAppName
        Me.NotifyIconAPI.ShowBalloonTip(25000)
    End Sub

    ''' <summary>
    ''' Returns True for 400 and for any status above 400; 0, 2xx, 3xx and the local-failure value 5
    ''' leave it False. The Case list only repeats statuses already covered by the &gt; 400 test.
    ''' </summary>
    Public Function CheckStatusErr() As Boolean
        Select Case mStatusCode
            Case 400
                CheckStatusErr = True
            Case 401
                CheckStatusErr = True
            Case 403
                CheckStatusErr = True
            Case 404
                CheckStatusErr = True
            Case 405
                CheckStatusErr = True
            Case 412
                CheckStatusErr = True
        End Select
        If mStatusCode > 400 Then
            CheckStatusErr = True
        End If
    End Function

    Private Delegate Sub SwitchDelegate(ByVal [bool] As Boolean, ByVal lMessage As String)
    ''' <summary>
    ''' Shows the red or green indicator and a status text: False shows red with lMessage, and True
    ''' shows green with "Connected". From the worker thread it re-invokes itself on each label's UI
    ''' thread.
    ''' </summary>
    Protected Sub [Switch](ByVal [bool] As Boolean, Optional ByVal lMessage As String = "")
        Dim d As SwitchDelegate

        If Me.lblGreen.InvokeRequired Then
            d = New SwitchDelegate(AddressOf Switch)
            Me.lblGreen.Invoke(d, New Object() {[bool], lMessage})
        End If
        If Me.lblRed.InvokeRequired Then
            d = New SwitchDelegate(AddressOf Switch)
            Me.lblRed.Invoke(d, New Object() {[bool], lMessage})
        End If
        If Me.Label2.InvokeRequired Then
            d = New SwitchDelegate(AddressOf Switch)
            Me.Label2.Invoke(d, New Object() {[bool], lMessage})
        End If

        If Not [bool] Then
            Me.lblRed.Visible = True
            Me.lblGreen.Visible = False
            Me.Label2.Text = lMessage
        Else
            Me.lblRed.Visible = False
            Me.lblGreen.Visible = True
            Me.Label2.Text = "Connected"
        End If
    End Sub
    Public Delegate Sub ProgramStopDel(ByVal lMessage As String)
    ''' <summary>
    ''' Marks the run as failed and marshals itself to the UI thread. It stops the timer and the
    ''' worker, resets the progress bar and brings the window forward. Because mError is set,
    ''' RunWorkerCompleted does not restart the timer.
    ''' </summary>
    Public Sub ProgramStop(Optional ByVal lMessage As String = "")
        mError = True
        If Me.InvokeRequired Then
            Me.Invoke(New ProgramStopDel(AddressOf ProgramStop), lMessage)
            Exit Sub
        End If
        Me.WindowState = FormWindowState.Normal

        Switch(False, lMessage)
        Me.TimerAPI.Stop()
        Me.BackgroundWorker1.CancelAsync()
        Me.BackgroundWorker1.Dispose()
        Me.ProgressBar1.Value = 0
        Me.ProgressBar1.Visible = False
        Me.Show()
        Me.BringToFront()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub
    Private Sub btnMinimize_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnMinimize.Click
        Me.WindowState = FormWindowState.Minimized
    End Sub
    Private Sub NotifyIconAPI_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles NotifyIconAPI.DoubleClick
        Me.Show()
        Me.BringToFront()
    End Sub

    Private Sub NotifyIconAPI_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles NotifyIconAPI.MouseDoubleClick
        Me.Show()
        Me.WindowState = FormWindowState.Normal
        Me.BringToFront()
    End Sub

    ''' <summary>
    ''' A manual sync is ignored while a run is already in progress.
    ''' </summary>
    Private Sub btnSync_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSync.Click
        If Not BackgroundWorker1.IsBusy Then
            BackgroundWorker1.RunWorkerAsync()
        End If
    End Sub
    ''' <summary>
    ''' mFullUpload is set even when the worker is busy; DoWork resets it to False at the end of the
    ''' next run.
    ''' </summary>
    Private Sub btnFullUpload_Click(sender As Object, e As EventArgs) Handles btnFullUpload.Click
        mFullUpload = True
        If Not BackgroundWorker1.IsBusy Then
            btnFullUpload.Cursor = Cursors.WaitCursor
            BackgroundWorker1.RunWorkerAsync()
        End If
    End Sub
    ''' <summary>
    ''' Pauses the timer for the whole run, uploads companies before items, then closes the shared
    ''' connection. RunWorkerCompleted turns the timer back on.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        TimerAPI.Enabled = False
        CreateCompany()
        CreateItems()

        mFullUpload = False
        If db.State = ConnectionState.Open Then db.Close()
    End Sub

    ''' <summary>
    ''' Rebuilds zzTmpitemupvdpl from item, company, company-group and salt data. It cleans text
    ''' columns, then posts the rows in pages of 1000 ordered by numeric code, logging every
    ''' response under ErrLog. Any exception ends the loop, and the Finally always drops the scratch
    ''' table.
    ''' </summary>
    Private Sub CreateItems()
        Dim lLastUpdatedDate As String = DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
        lLastUpdatedDate = lLastUpdatedDate.Replace("-", ".")

        Dim lCount As Integer
        Dim lCondition As String = ""
        Dim dt As New DataTable
        Dim lIdsAdded As JArray
        Dim lResponse As JToken
        TimerAPI.Interval = mInterval
        Dim lRowCount As Integer = 1000 'Number of rows uploaded at a time

        lIdsAdded = New JArray
        Try
            If Not CheckForInternetConnection() Then
                CreateTextFile("Errlog_Item.txt", "No Internet Connectivity !!!")
                Exit Sub
            End If
        Catch ex As Exception
        End Try
        Dim tCount, lBatchCount As Integer
        tCount = gda.GetRecordsCount("Select count(*) from item with (nolock) where code > 0 ")
        ' Integer assignment rounds the quotient, so the check below turns it into a ceiling: 2500
        ' rows give 2.5, rounded to 2, raised to 3; 2600 give 2.6, rounded to 3, left as 3.
        lBatchCount = tCount / lRowCount
        If lBatchCount < (tCount / lRowCount) Then
            lBatchCount = lBatchCount + 1
        End If
        Try
            ' Drops any scratch table left by an earlier failed run; a failure because the table
            ' does not exist is ignored.
            gda.InsertUpdateDeleteRecord("drop table zzTmpitemupvdpl", 0)
        Catch ex As Exception

        End Try

        If tCount = 0 Then
            Exit Sub
        End If
        ' Only for trade names starting with that six-character prefix, an item whose
        ' DefSaleOnMrpLess is set and differs from this branch's code is also marked inactive.
        ' Single quotes in the branch code are doubled for the SQL literal.
        If Strings.Left(mTradename, 6) = "CYNODEX" Then
            lCondition = " or (" & "i.DefSaleOnMrpLess is not null and i.DefSaleOnMrpLess<>'' and isnull(i.DefSaleOnMrpLess,'')<>'" & Replace(mBranchcode, "'", "''") & "') "
        End If
        Try
            ' Builds the item payload: pid is the code as text, content joins salts 1 to 5, and
            ' status 0 marks hidden or excluded items. date is vdt in whole minutes since 1970
            ' times 60,000, so 00:02 on 1970-01-01 becomes 120000 milliseconds.
            mStrsql = "select " & " convert(varchar,i.code) as [pid]," & gBranchCode & " as [did] ,C.name as [companydivision]," +
            "i.name as [name]," & "i.pic as [packing]," & "isnull(i.mrp,0) as [mrp]," & " (s1.name+s2.name+s3.name+s4.name+s5.name) as [content],s1.name as [content1],s2.name as [content2]," +
            "s3.name as [content3],s4.name as [content4],s5.name as [content5]," + "convert(int,i.clqty) as [stock], cg.code as [cid]," +
                "case when i.status='*' or i.flag ='#HIDE' or left(c.name,1)='~' or left(i.name,1)='~' or left(i.name,1) ='#' " & lCondition & " then 0 else 1 end as [status]," +
            "cast(Datediff(minute, '1970-01-01',i.vdt) AS bigint)*60*1000 as [date]    " +
            "into zzTmpitemupvdpl from (((((item i with (nolock) inner join company c with (nolock) on (i.compcode=c.code) " +
            "inner join CompanyGroup cg on (c.CompGroup=cg.code) left join Salt s1 with (nolock) on i.Saltcode=s1.code) " +
            "left join Salt s2  with (nolock) on i.saltcode1=s2.code) " & "left join Salt s3 with (nolock) on i.saltcode2=s3.code) left join Salt s4 with (nolock) on i.saltcode3=s4.code)" +
            " left join Salt s5 with (nolock) on i.saltcode4=s5.code) left join rack r with (nolock) on r.rack=i.location left join Salt s6 with (nolock) on i.saltcode5=s6.code " +
            "where i.code > 0 order by convert(int,i.Code)"
            gda.InsertUpdateDeleteRecord(mStrsql, 0)
            ' Per column, removes double quotes and semicolons, turns brackets into parentheses
            ' and turns backslashes into forward slashes, so "A[1];B" becomes "A(1)B".
            mStrsql = " update zzTmpitemupvdpl set  companydivision = REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(companydivision,'""',''),']',')'),'[','('),';',''),'\','/') " +
                    ",content = REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(content,'""',''),']',')'),'[','('),';',''),'\','/') " +
                    ",content1 = REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(content1,'""',''),']',')'),'[','('),';',''),'\','/') " +
                    ",content2 = REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(content2,'""',''),']',')'),'[','('),';',''),'\','/') " +
                    ",content3 = REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(content3,'""',''),']',')'),'[','('),';',''),'\','/') " +
                    ",content4 = REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(content4,'""',''),']',')'),'[','('),';',''),'\','/') " +
                    ",content5 = REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(content5,'""',''),']',')'),'[','('),';',''),'\','/') "
            gda.InsertUpdateDeleteRecord(mStrsql, 0)
            ' This first report passes the batch count, not a percentage; ProgressChanged shows 1
            ' for any value over 100.
            BackgroundWorker1.ReportProgress(lBatchCount)
            ' mLastCode is shared with CreateCompany, so it must be reset to 0 before each
            ' paging loop.
            mLastCode = 0
            For lCount = 1 To lBatchCount
                ' Percentage of pages started: with 3 pages it reports 33, 67 and 100.
                BackgroundWorker1.ReportProgress(100 / lBatchCount * lCount)
                ' pid is varchar, so it is converted to int for both the filter and the order;
                ' otherwise "10" would sort before "9".
                mStrsql = "select Top " & lRowCount & " * from  zzTmpitemupvdpl where convert(int,pid) > " & mLastCode & " order by convert(int,pid)"
                dt = gda.ExecuteDataTable(mStrsql)
                If dt.Rows.Count > 0 Then
                    mJsonStr = JsonConvert.SerializeObject(dt)
                    ' SerializeObject gives a JSON array "[{...},{...}]"; the Substring strips the
                    ' outer brackets so the rows can be placed under the itmList key.
                    mJsonStr = "{""itmList"": [ " + mJsonStr.Substring(1, mJsonStr.Length - 2) + " ]}"
                    mStrResponse = PostRequest(mUrlItemCreate, mJsonStr)

                    CreateTextFile("JsonItem_res" & lCount & ".txt", mStrResponse & vbCrLf & mJsonStr)
                    ' The per-batch JsonItem_res file is written for every page; an extra error
                    ' file named after the status is added only when CheckStatusErr is True.
                    If CheckStatusErr() Then
                        CreateTextFile("ErrlogResItem_" & mStatusCode.ToString & ".txt", mJsonStr & vbCrLf & mStrResponse)
                    End If
                    ' A response that is not a JSON object, such as the exception text left by
                    ' status 5, makes Parse throw; the rest of the pages are then skipped and the
                    ' error is logged.
                    lResponse = JObject.Parse(mStrResponse)
                    lIdsAdded = lResponse.SelectToken("productPidsAdded")
                    mAllCode = String.Join(",", lIdsAdded)
                    ' The last row's pid becomes the lower bound for the next page; the value is
                    ' converted implicitly to Long.
                    mLastCode = dt.Rows(dt.Rows.Count - 1)!pid.ToString
                    mJsonStr = ""
                    dt.Dispose()
                    mStrResponse = ""
                    mAllCode = ""
                    lIdsAdded.Clear()
                End If
            Next


        Catch ex As Exception
            ' Only the message is logged, and each new error overwrites the file; the cursor is
            ' reset again after the Finally.
            CreateTextFile("Errlog_Item123.txt", ex.Message)
            btnFullUpload.Cursor = Cursors.Default
        Finally
            Try
                gda.InsertUpdateDeleteRecord("drop table zzTmpitemupvdpl", 0)
            Catch ex As Exception
            End Try
        End Try
        btnFullUpload.Cursor = Cursors.Default

    End Sub
    ''' <summary>
    ''' Uploads company groups the same way CreateItems uploads items, in pages of 200 under the
    ''' companyList key. It must finish before CreateItems runs because both use mLastCode,
    ''' mStrResponse and mStatusCode.
    ''' </summary>
    Private Sub CreateCompany()
        Dim lCount As Integer
        Dim dt As New DataTable
        Dim lIdsAdded As JArray
        Dim lResponse As JToken
        TimerAPI.Interval = mInterval
        Dim lRowCount As Integer = 200 'Number of rows uploaded at a time


        lIdsAdded = New JArray
        Try
            If Not CheckForInternetConnection() Then
                CreateTextFile("Errlog_Company.txt", "No Internet Connectivity !!!")
                Exit Sub
            End If
        Catch ex As Exception
        End Try
        Dim tCount, lBatchCount As Integer
        tCount = gda.GetRecordsCount("Select count(*) from companygroup with (nolock) where code > 0")
        lBatchCount = tCount / lRowCount
        If lBatchCount < (tCount / lRowCount) Then
            lBatchCount = lBatchCount + 1
        End If
        Try
            gda.InsertUpdateDeleteRecord("drop table zzTmpCompany", 0)
        Catch ex As Exception

        End Try

        If tCount = 0 Then
            Exit Sub
        End If
        Try
            ' Copies all columns of the positive-code company groups into the scratch table; only
            ' Name is cleaned afterwards.
            gda.InsertUpdateDeleteRecord("select * into zzTmpCompany from companygroup with (nolock) where code>0 ", 0)
            mStrsql = " update zzTmpCompany set  Name = REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(Name,'""',''),']',')'),'[','('),';',''),'\','/') "
            gda.InsertUpdateDeleteRecord(mStrsql, 0)
            BackgroundWorker1.ReportProgress(lBatchCount)
            mLastCode = 0
            For lCount = 1 To lBatchCount
                BackgroundWorker1.ReportProgress(100 / lBatchCount * lCount)
                ' Status is 0 for starred, #HIDE-flagged, or names starting with "~" or "#", and 1
                ' otherwise. Paging uses the numeric code column directly, so no conversion is
                ' needed.
                mStrsql = "select Top " & lRowCount & " z.code as [id],isnull(z.name,'') as [name]," &
                gBranchCode & " as [did],case when z.status='*' or z.flag ='#HIDE' or left(z.name,1) = '~'  or left(z.name,1)='#' then 0 else 1 end as [status] " &
                " from zzTmpCompany z where z.code > " & mLastCode & " order by z.Code"

                dt = gda.ExecuteDataTable(mStrsql)
                If dt.Rows.Count > 0 Then
                    mJsonStr = JsonConvert.SerializeObject(dt)
                    mJsonStr = "{""companyList"": [ " + mJsonStr.Substring(1, mJsonStr.Length - 2) + " ]}"
                    mStrResponse = PostRequest(mUrlCompanyCreate, mJsonStr)
                    CreateTextFile("JsonCompany_reg" & lCount & ".txt", mStrResponse & vbCrLf & mJsonStr)
                    If CheckStatusErr() Then
                        CreateTextFile("ErrlogResCompany_" & mStatusCode.ToString & ".txt", mJsonStr & vbCrLf & mStrResponse)
                    End If
                    lResponse = JObject.Parse(mStrResponse)
                    lIdsAdded = lResponse.SelectToken("companyIdsAdded")
                    mAllCode = String.Join(",", lIdsAdded)
                    ' Advances the cursor to the highest id in this page, which is the last row
                    ' because the query orders by code.
                    mLastCode = dt.Rows(dt.Rows.Count - 1)!id.ToString
                    mJsonStr = ""
                    dt.Dispose()
                    mStrResponse = ""
                    mAllCode = ""
                    lIdsAdded.Clear()
                End If
            Next


        Catch ex As Exception
            CreateTextFile("Errlog_Company4.txt", ex.Message)
            btnFullUpload.Cursor = Cursors.Default
        Finally
            Try
                gda.InsertUpdateDeleteRecord("drop table zzTmpCompany", 0)
            Catch ex As Exception
            End Try
        End Try
        btnFullUpload.Cursor = Cursors.Default

    End Sub
    ''' <summary>
    ''' Writes the text into ErrLog next to the executable, creating the folder first; an existing
    ''' file with the same name is overwritten.
    ''' </summary>
    Private Sub CreateTextFile(ByVal lFileName As String, ByVal lErrMessage As String)
        If Not IO.Directory.Exists(My.Application.Info.DirectoryPath & "\ErrLog") Then IO.Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\ErrLog")
        System.IO.File.WriteAllText(My.Application.Info.DirectoryPath & "\ErrLog" & "\" & lFileName, lErrMessage)
    End Sub
    ''' <summary>
    ''' Replaces every listed character with a backtick and trims the result, for example "
    ''' A&amp;B?" becomes "A`B`".
    ''' </summary>
    Public Function NameFilter(lName As String) As String
        Dim lItems() As String = {"""", "\", "&", "+", "@", "#", "$", "%", "^", "?", ";", "*", "'", "{", "}", "[", "]"}
        For Each item In lItems
            If lName.Contains(item) Then
                lName = Replace(lName, item, "`")
            End If
        Next
        Return lName.Trim
    End Function
    ''' <summary>
    ''' Values above 100, including the initial batch-count report, display as 1 instead of going
    ''' past the bar's range.
    ''' </summary>
    Private Sub BackgroundWorker1_ProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs) Handles BackgroundWorker1.ProgressChanged
        If e.ProgressPercentage > 0 Then
            Me.ProgressBar1.Visible = True
        End If
        If e.ProgressPercentage > 100 Then
            Me.ProgressBar1.Value = 1
        Else
            Me.ProgressBar1.Value = e.ProgressPercentage
        End If
    End Sub
    ''' <summary>
    ''' The timer restarts only when the run was not stopped by ProgramStop; the flag is then
    ''' cleared for the next run.
    ''' </summary>
    Private Sub BackgroundWorker1_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        Me.ProgressBar1.Visible = False
        If Not Me.mError Then
            Me.TimerAPI.Enabled = True
        End If
        Me.mError = False
    End Sub
    ''' <summary>
    ''' A tick is skipped when the previous upload is still running, so runs never overlap.
    ''' </summary>
    Private Sub TimerAPI_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerAPI.Tick
        If Not Me.BackgroundWorker1.IsBusy Then
            Me.BackgroundWorker1.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Serializes a table as an array of column-name-to-value objects, one per row. The
    ''' JavaScriptSerializer length limit is raised to 50,000,000 characters so large tables fit.
    ''' </summary>
    Private Function CreateJson(ByVal dt As DataTable) As String
        Dim jsSerializer As New JavaScriptSerializer()
        Dim lDict As Dictionary(Of String, Object)
        Dim list As New List(Of Dictionary(Of String, Object))
        jsSerializer.MaxJsonLength = 50000000
        For Each rows As DataRow In dt.Rows
            lDict = New Dictionary(Of String, Object)
            For Each col As DataColumn In dt.Columns
                lDict.Add(col.ColumnName, rows(col))
            Next
            list.Add(lDict)
        Next
        Return jsSerializer.Serialize(list)
    End Function
End Class
