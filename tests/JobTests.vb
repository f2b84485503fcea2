''' <summary>
''' One test a job, against the stand-ins that stubs/start.sh runs (ITEMUPLOAD_STANDINS names their
''' folder; http_proxy points at the site stand-in). In-process forms read ServerDetail.txt beside the
''' test host; ItemUpload.exe run as a child process reads it beside itself, here. A form shown here is
''' never closed with gAppName left as it is: FormClosing would kill the test host.
''' </summary>
Public Class JobTests
    Implements IDisposable

    Private Shared ReadOnly mStandIns As String = Environment.GetEnvironmentVariable("ITEMUPLOAD_STANDINS")
    Private Shared ReadOnly mProgramDir As String = AppDomain.CurrentDomain.BaseDirectory

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(Path.Combine(Application.StartupPath, "ServerDetail.txt"))
    End Sub

    Private Shared Sub WriteServerDetail(ByVal lDir As String, Optional ByVal lBranchCode As String = "7", Optional ByVal lPassword As String = "StandIn1")
        File.WriteAllLines(Path.Combine(lDir, "ServerDetail.txt"), {"127.0.0.1,1433", "store", "sa", lPassword, lBranchCode, "1"})
    End Sub

    ''' <summary>Runs SQL on the database stand-in's file, with lValues as @p0, @p1...</summary>
    Private Shared Sub Sql(ByVal lSql As String, ParamArray lValues() As Object)
        Using lDb As New SqliteConnection("Data Source=" & Path.Combine(mStandIns, "store.db") & ";Default Timeout=30"), lCommand As New SqliteCommand(lSql, lDb)
            lDb.Open()
            For i = 0 To lValues.Length - 1
                lCommand.Parameters.AddWithValue("@p" & i, lValues(i))
            Next
            lCommand.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Empties the site stand-in and ErrLog, and fills the database: branch 7, lGroups company groups
    ''' (one company each), salts A to E, and lItems items with all five salts and vdt 1970-01-02 00:00:30.
    ''' </summary>
    Private Shared Sub Seed(ByVal lGroups As Integer, ByVal lItems As Integer)
        For Each lFile In Directory.GetFiles(Path.Combine(mStandIns, "site"))
            File.Delete(lFile)
        Next
        If Directory.Exists(ErrLog("")) Then Directory.Delete(ErrLog(""), True)
        Sql("delete from control; delete from ModuleName; delete from CompanyGroup; delete from company; delete from Salt; delete from item;" &
            "insert into control values (@p0); insert into Salt values (1, 'A'), (2, 'B'), (3, 'C'), (4, 'D'), (5, 'E');" &
            "with recursive n(x) as (select 1 union all select x + 1 from n where x < @p1) insert into CompanyGroup select x, 'Group ' || x, '', '' from n;" &
            "insert into company select code, 'Company ' || code, code from CompanyGroup;" &
            "with recursive n(x) as (select 1 union all select x + 1 from n where x < @p2) insert into item (code, name, pic, mrp, clqty, compcode, Saltcode, saltcode1, saltcode2, saltcode3, saltcode4, status, flag, vdt) " &
            "select x, 'Item ' || x, '10s', 10.5, 3, x % @p1 + 1, 1, 2, 3, 4, 5, '', '', @p3 from n", "7", lGroups, lItems, "1970-01-02 00:00:30")
    End Sub

    Private Shared Function ErrLog(ByVal lFile As String) As String
        Return Path.Combine(mProgramDir, "ErrLog", lFile)
    End Function

    ''' <summary>The rows that the site stand-in holds for companyupdate or bulkupdate, by id.</summary>
    Private Shared Function SiteRows(ByVal lPage As String) As JObject
        Dim lFile = Path.Combine(mStandIns, "site", lPage & ".json")
        Return If(File.Exists(lFile), JObject.Parse(File.ReadAllText(lFile)), New JObject)
    End Function

    ''' <summary>Pumps the message loop until lCondition holds; False after lSeconds.</summary>
    Private Shared Function WaitFor(ByVal lCondition As Func(Of Boolean), Optional ByVal lSeconds As Integer = 60) As Boolean
        Dim lEnd = Now.AddSeconds(lSeconds)
        Do
            Application.DoEvents()
            Try
                If lCondition() Then Return True
            Catch ex As IOException ' a file still being written
            Catch ex As Newtonsoft.Json.JsonException
            End Try
            Threading.Thread.Sleep(100)
        Loop While Now < lEnd
        Return False
    End Function

    Private Shared Function StartProgram() As Process
        Return Process.Start(New ProcessStartInfo("mono", "ItemUpload.exe") With {.WorkingDirectory = mProgramDir, .UseShellExecute = False})
    End Function

    ''' <summary>Shows frmExportData in this process with its timer stopped, so that only the test starts a run.</summary>
    Private Shared Function ShowForm() As frmExportData
        WriteServerDetail(Application.StartupPath)
        Dim lForm As New frmExportData
        lForm.Show()
        lForm.TimerAPI.Stop()
        Return lForm
    End Function

    <Fact>
    Public Sub ServerDetailsSavesWhatConnectReads()
        Dim lDialog As New ServerDetails
        lDialog.Show()
        lDialog.txtServer.Text = "127.0.0.1,1433"
        lDialog.txtDatabase.Text = "store"
        lDialog.txtUser.Text = "sa"
        lDialog.txtPassword.Text = "StandIn1"
        lDialog.txtBranchCode.Text = "12"
        lDialog.txtInterval.Text = "3"
        lDialog.btnSave.PerformClick()
        Assert.True(lDialog.IsDisposed)
        Assert.True(Connect())
        Assert.Equal("12", gBranchCode)
        Assert.Equal("3", gInterval)
    End Sub

    <Fact>
    Public Sub TimerUploadsEveryGroupThenEveryItemInBatches()
        Seed(250, 1100)
        Sql("update item set status = @p0 where code = 2; update item set flag = @p1 where code = 3; update item set name = @p2 where code = 4;" &
            "update item set name = @p3 where code = 5; update item set saltcode2 = null where code = 6; update CompanyGroup set name = @p2 where code = 2", "*", "#HIDE", "~Item", "#Item")
        WriteServerDetail(mProgramDir)
        Using lProgram = StartProgram()
            Try
                Assert.True(WaitFor(Function() SiteRows("bulkupdate").Count = 1100))
            Finally
                lProgram.Kill()
            End Try
        End Using
        Dim lGroups = SiteRows("companyupdate")
        Assert.Equal(250, lGroups.Count)
        Assert.Equal({7, 1, 0}, {lGroups("1")!did, lGroups("1")!status, lGroups("2")!status}.Select(Function(v) CInt(v)))
        Assert.True(File.GetLastWriteTimeUtc(ErrLog("JsonCompany_reg2.txt")) <= File.GetLastWriteTimeUtc(ErrLog("JsonItem_res1.txt")))
        Dim lItems = SiteRows("bulkupdate")
        Dim lItem = lItems("1")
        Assert.Equal({"7", "Company 2", "ABCDE", "A", "2", "86400000"}, {lItem!did, lItem!companydivision, lItem!content, lItem!content1, lItem!cid, lItem("date")}.Select(Function(v) CStr(v)))
        Assert.Equal({1, 0, 0, 0, 0, 1}, Enumerable.Range(1, 6).Select(Function(i) CInt(lItems(CStr(i))!status)))
        Assert.Equal(JTokenType.Null, lItems("6")!content.Type)
    End Sub

    <Fact>
    Public Sub UploadAndFullUploadButtonsEachStartARun()
        Seed(1, 1)
        Dim lForm = ShowForm()
        Assert.Equal("Connected", lForm.Label2.Text)
        lForm.btnSync.PerformClick()
        Assert.True(WaitFor(Function() SiteRows("bulkupdate").Count = 1 AndAlso Not lForm.BackgroundWorker1.IsBusy))
        Seed(1, 2)
        lForm.btnFullUpload.PerformClick()
        Assert.Equal(Cursors.WaitCursor, lForm.btnFullUpload.Cursor)
        Assert.True(WaitFor(Function() SiteRows("bulkupdate").Count = 2 AndAlso Not lForm.BackgroundWorker1.IsBusy))
        Assert.Equal(Cursors.Default, lForm.btnFullUpload.Cursor)
    End Sub

    <Fact>
    Public Sub SiteRefusalIsLoggedUnderErrLog()
        Seed(1, 1)
        Sql("update item set name = @p0", "")
        ShowForm().btnSync.PerformClick()
        Assert.True(WaitFor(Function() File.Exists(ErrLog("Errlog_Item123.txt"))))
        Assert.True(File.Exists(ErrLog("ErrlogResItem_400.txt")))
    End Sub

    <Fact>
    Public Sub WithoutInternetTheRedMarkerShowsAndNoRunIsScheduled()
        Seed(1, 1)
        Dim lProxy = Net.WebRequest.DefaultWebProxy
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("http://127.0.0.1:9") ' nothing listens there
        Try
            WriteServerDetail(Application.StartupPath)
            Dim lForm As New frmExportData
            lForm.Show()
            Assert.Equal("No Internet Connectivity !!! Try later !", lForm.Label2.Text)
            Assert.True(lForm.lblRed.Visible)
            Assert.False(lForm.TimerAPI.Enabled)
            ' A post that gets no HTTP response gives its error text and status 5 instead of throwing.
            Assert.NotEmpty(lForm.PostRequest("https://www.upload-host.example/bulkupdate.php", "{}"))
            Assert.Equal(5, GetType(frmExportData).GetField("mStatusCode", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(lForm))
        Finally
            Net.WebRequest.DefaultWebProxy = lProxy
        End Try
    End Sub

    <Fact>
    Public Sub EmptyBranchCodeEndsTheProgram()
        WriteServerDetail(mProgramDir, "")
        Using lProgram = StartProgram()
            Dim lEnded = lProgram.WaitForExit(30000)
            If Not lEnded Then lProgram.Kill()
            Assert.True(lEnded)
        End Using
    End Sub

    <Fact>
    Public Sub WrongPasswordFailsConnect()
        WriteServerDetail(Application.StartupPath, "7", "wrong")
        Assert.False(Connect())
    End Sub

    <Fact>
    Public Sub TrayHidesShowsAndClosesTheForm()
        ' Minimizing needs a window manager. Under one, the first activation sends the form to the tray.
        Using lWindowManager = Process.Start("openbox")
            Try
                Dim lForm = ShowForm()
                Assert.True(WaitFor(Function() Not lForm.Visible, 20))
                ' Mono shows a form hidden while minimized as minimized, so the first double-click only
                ' restores it; the second shows it, and a form shown again stays.
                For i = 1 To 2
                    GetType(NotifyIcon).GetMethod("OnMouseDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(lForm.NotifyIconAPI, {New MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0)})
                    WaitFor(Function() lForm.Visible, 1)
                Next
                Assert.False(WaitFor(Function() Not lForm.Visible, 3))
                lForm.btnMinimize.PerformClick()
                Assert.True(WaitFor(Function() Not lForm.Visible, 20))
                Assert.Equal(gAppName & " Minimized.", lForm.NotifyIconAPI.BalloonTipText)
                gAppName = "no such process" ' so that FormClosing kills nothing here
                lForm.NotifyIconAPI.ContextMenu.MenuItems(0).PerformClick()
                Assert.True(lForm.IsDisposed)
            Finally
                lWindowManager.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ExitButtonClosesTheForm()
        Dim lForm = ShowForm()
        ' FormClosing ends only this process: another one under the application's name, here sleep,
        ' stands for an instance that was already running, and it goes on.
        gAppName = "sleep"
        Using lRunning = Process.Start("sleep", "60")
            lForm.btnClose.PerformClick()
            Assert.True(lForm.IsDisposed)
            Assert.False(lRunning.WaitForExit(1000))
            lRunning.Kill()
        End Using
    End Sub
End Class
