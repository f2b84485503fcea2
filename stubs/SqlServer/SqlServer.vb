' Stand-in for SQL Server, which can't be had here; not the real server. It speaks the part of TDS
' 7.4 that SqlClient sends (pre-login without encryption, login7 with a SQL login, SQL batches)
' and runs each batch on a SQLite file, after rewriting the T-SQL forms that frmExportData.vb uses.
' Usage: mono SqlServer.exe DBFILE USER PASSWORD [PORT, default 1433] [ROWS.sql]
' A new DBFILE is made from db/schema.sql; ROWS.sql is run at start.
Module SqlServer
    Dim mDb As SqliteConnection
    Dim mUser, mPassword As String

    Sub Main(ByVal args() As String)
        SqliteFunction.RegisterFunction(GetType(TsqlConvert))
        SqliteFunction.RegisterFunction(GetType(TsqlDateDiff))
        Dim lNew = Not File.Exists(args(0))
        mDb = New SqliteConnection("Data Source=" & args(0) & ";Default Timeout=30")
        mDb.Open()
        mUser = args(1)
        mPassword = args(2)
        If lNew Then Execute(File.ReadAllText(AppDomain.CurrentDomain.BaseDirectory & "schema.sql"))
        If args.Length > 4 Then Execute(File.ReadAllText(args(4)))
        Dim lListener As New TcpListener(IPAddress.Loopback, If(args.Length > 3, CInt(args(3)), 1433))
        lListener.Start()
        Console.WriteLine("SQL Server stand-in on " & lListener.LocalEndpoint.ToString)
        Do
            Dim lClient = lListener.AcceptTcpClient()
            Dim lThread As New Threading.Thread(Sub() Serve(lClient))
            lThread.IsBackground = True
            lThread.Start()
        Loop
    End Sub

    Sub Execute(ByVal lSql As String)
        Using lCommand As New SqliteCommand(Rewrite(lSql), mDb)
            lCommand.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Turns the T-SQL forms that the program sends into SQLite's. String literals stay as they are.</summary>
    Function Rewrite(ByVal lSql As String) As String
        ' T-SQL's + adds numbers, but here every + outside a string literal becomes ||, so a
        ' numeric sum comes back concatenated. Top and select into are rewritten only when the
        ' whole batch starts with select, so in a later statement they reach SQLite unchanged.
        Dim lParts() As String = Regex.Split(lSql, "('(?:[^']|'')*')")
        For i = 0 To lParts.Length - 1 Step 2
            Dim lPart = Regex.Replace(lParts(i), "with\s*\(\s*nolock\s*\)", "", RegexOptions.IgnoreCase)
            lPart = Regex.Replace(lPart, "\bisnull\s*\(", "ifnull(", RegexOptions.IgnoreCase)
            lPart = Regex.Replace(lPart, "\b(convert|datediff)\s*\(\s*(\w+)\s*,", "$1('$2',", RegexOptions.IgnoreCase)
            lPart = Regex.Replace(lPart, "\bleft\s*\(\s*([\w.]+)\s*,", "substr($1,1,", RegexOptions.IgnoreCase)
            ' + joins strings in the program's SQL.
            lParts(i) = lPart.Replace("+", "||")
        Next
        lSql = Regex.Replace(String.Join("", lParts), "^\s*select\s+top\s+(\d+)\s+(.*)$", "select $2 limit $1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Return Regex.Replace(lSql, "^\s*select\s+(.*?)\binto\s+(\w+)\s+from\b", "create table $2 as select $1 from", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    End Function

    Sub Serve(ByVal lClient As TcpClient)
        Using lClient
            Dim lStream = lClient.GetStream()
            Dim lType As Integer
            Dim lMessage() As Byte = ReadMessage(lStream, lType)
            While lMessage IsNot Nothing
                Select Case lType
                    Case 18 ' pre-login: version 11.0, encryption not supported
                        Send(lStream, New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, 255, 11, 0, 0, 0, 0, 0, 2})
                    Case 16
                        Send(lStream, Login(lMessage))
                    Case 1
                        Send(lStream, RunBatch(lMessage))
                End Select
                lMessage = ReadMessage(lStream, lType)
            End While
        End Using
    End Sub

    ''' <summary>Reads the packets of one message; Nothing when the client has gone.</summary>
    Function ReadMessage(ByVal lStream As Stream, ByRef lType As Integer) As Byte()
        Dim lMessage As New MemoryStream
        Dim lHeader(7) As Byte
        Do
            If Not ReadAll(lStream, lHeader) Then Return Nothing
            lType = lHeader(0)
            Dim lBody(lHeader(2) * 256 + lHeader(3) - 9) As Byte
            If Not ReadAll(lStream, lBody) Then Return Nothing
            lMessage.Write(lBody, 0, lBody.Length)
        Loop Until (lHeader(1) And 1) = 1
        Return lMessage.ToArray()
    End Function

    Function ReadAll(ByVal lStream As Stream, ByVal lBuffer() As Byte) As Boolean
        Dim lDone = 0
        While lDone < lBuffer.Length
            Dim lRead = lStream.Read(lBuffer, lDone, lBuffer.Length - lDone)
            If lRead = 0 Then Return False
            lDone += lRead
        End While
        Return True
    End Function

    ''' <summary>Sends a reply in packets of at most 4096 bytes.</summary>
    Sub Send(ByVal lStream As Stream, ByVal lData() As Byte)
        Dim lOffset = 0
        Dim lLast As Boolean
        Do
            Dim lSize = Math.Min(4088, lData.Length - lOffset)
            lLast = lOffset + lSize = lData.Length
            lStream.Write(New Byte() {4, If(lLast, 1, 0), (lSize + 8) >> 8, (lSize + 8) And 255, 0, 0, 1, 0}, 0, 8)
            lStream.Write(lData, lOffset, lSize)
            lOffset += lSize
        Loop Until lLast
    End Sub

    Function LoginField(ByVal lLogin() As Byte, ByVal lAt As Integer) As Byte()
        Dim lField(BitConverter.ToUInt16(lLogin, lAt + 2) * 2 - 1) As Byte
        Array.Copy(lLogin, BitConverter.ToUInt16(lLogin, lAt), lField, 0, lField.Length)
        Return lField
    End Function

    Function Login(ByVal lLogin() As Byte) As Byte()
        Dim lOut As New MemoryStream
        Dim w As New BinaryWriter(lOut)
        ' The database name in login7 is never read, so every login works on the one SQLite file,
        ' whatever InitialCatalog holds; SQL Server would switch to that database or refuse the
        ' login.
        Dim lUser = Encoding.Unicode.GetString(LoginField(lLogin, 40))
        Dim lPassword() As Byte = LoginField(lLogin, 44)
        For i = 0 To lPassword.Length - 1
            Dim b = lPassword(i) Xor &HA5
            lPassword(i) = ((b << 4) Or (b >> 4)) And 255
        Next
        If lUser <> mUser OrElse Encoding.Unicode.GetString(lPassword) <> mPassword Then
            ' SQL Server reports login failure 18456 at severity 14, but WriteError always sends
            ' state 1 and severity 16.
            WriteError(w, 18456, "Login failed for user '" & lUser & "'.")
            WriteDone(w, 2, 0)
        Else
            Dim lName = "SQL Server stand-in"
            w.Write(CByte(&HAD))
            w.Write(CShort(10 + lName.Length * 2))
            w.Write(New Byte() {1, &H74, 0, 0, 4, lName.Length})
            w.Write(Encoding.Unicode.GetBytes(lName))
            w.Write(New Byte() {11, 0, 0, 0})
            WriteDone(w, 0, 0)
        End If
        Return lOut.ToArray()
    End Function

    Sub WriteError(ByVal w As BinaryWriter, ByVal lNumber As Integer, ByVal lText As String)
        w.Write(CByte(&HAA))
        w.Write(CShort(16 + lText.Length * 2))
        w.Write(lNumber)
        w.Write(New Byte() {1, 16})
        w.Write(CShort(lText.Length))
        w.Write(Encoding.Unicode.GetBytes(lText))
        w.Write(New Byte() {0, 0, 1, 0, 0, 0})
    End Sub

    ''' <summary>DONE token. Status: 1 more results follow, 2 error, &amp;H10 the count is valid.</summary>
    Sub WriteDone(ByVal w As BinaryWriter, ByVal lStatus As Short, ByVal lCount As Long)
        w.Write(CByte(&HFD))
        w.Write(lStatus)
        w.Write(CShort(0))
        w.Write(lCount)
    End Sub

    Function RunBatch(ByVal lBatch() As Byte) As Byte()
        Dim lHeaders = BitConverter.ToInt32(lBatch, 0)
        Dim lSql = Encoding.Unicode.GetString(lBatch, lHeaders, lBatch.Length - lHeaders)
        Dim lOut As New MemoryStream
        Dim w As New BinaryWriter(lOut)
        Try
            SyncLock mDb
                Using lCommand As New SqliteCommand(Rewrite(lSql), mDb), lReader = lCommand.ExecuteReader()
                    Do
                        If lReader.FieldCount > 0 Then WriteRows(w, lReader)
                    Loop While lReader.NextResult()
                    lReader.Close()
                    WriteDone(w, If(lReader.RecordsAffected >= 0, &H10, 0), Math.Max(lReader.RecordsAffected, 0))
                End Using
            End SyncLock
        Catch ex As Exception
            lOut.SetLength(0)
            ' Every failure goes out as error 50000 with SQLite's message, not as the number SQL
            ' Server would give for it.
            WriteError(w, 50000, ex.Message)
            WriteDone(w, 2, 0)
        End Try
        Return lOut.ToArray()
    End Function

    ''' <summary>COLMETADATA, ROW and DONE tokens for one result set. A column takes the type of its first value that is not NULL.</summary>
    Sub WriteRows(ByVal w As BinaryWriter, ByVal lReader As SqliteDataReader)
        Dim lRows As New List(Of Object())
        While lReader.Read()
            Dim lValues(lReader.FieldCount - 1) As Object
            lReader.GetValues(lValues)
            lRows.Add(lValues)
        End While
        ' Column types come from the values, not the table's declarations: any integer or boolean
        ' column goes out as bigint, any decimal as money, and a column with no value that is not
        ' NULL as nvarchar.
        Dim lTypes(lReader.FieldCount - 1) As TypeCode
        w.Write(CByte(&H81))
        w.Write(CShort(lReader.FieldCount))
        For i = 0 To lTypes.Length - 1
            lTypes(i) = TypeCode.String
            For Each lRow In lRows
                If Not IsDBNull(lRow(i)) Then
                    lTypes(i) = Type.GetTypeCode(lRow(i).GetType())
                    Exit For
                End If
            Next
            w.Write(0) ' user type
            w.Write(CShort(1)) ' nullable
            Select Case lTypes(i)
                Case TypeCode.Byte, TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, TypeCode.Boolean
                    lTypes(i) = TypeCode.Int64
                    w.Write(New Byte() {&H26, 8}) ' bigint
                Case TypeCode.Single, TypeCode.Double
                    lTypes(i) = TypeCode.Double
                    w.Write(New Byte() {&H6D, 8}) ' float
                Case TypeCode.Decimal
                    w.Write(New Byte() {&H6E, 8}) ' money
                Case TypeCode.DateTime
                    w.Write(New Byte() {&H6F, 8}) ' datetime
                Case Else
                    lTypes(i) = TypeCode.String
                    w.Write(New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34}) ' nvarchar(4000)
            End Select
            w.Write(CByte(lReader.GetName(i).Length))
            w.Write(Encoding.Unicode.GetBytes(lReader.GetName(i)))
        Next
        For Each lRow In lRows
            w.Write(CByte(&HD1))
            For i = 0 To lTypes.Length - 1
                Dim lValue = lRow(i)
                If IsDBNull(lValue) Then
                    If lTypes(i) = TypeCode.String Then w.Write(CShort(-1)) Else w.Write(CByte(0))
                    Continue For
                End If
                If lTypes(i) <> TypeCode.String Then w.Write(CByte(8))
                Select Case lTypes(i)
                    Case TypeCode.Int64
                        w.Write(CLng(lValue))
                    Case TypeCode.Double
                        w.Write(CDbl(lValue))
                    Case TypeCode.Decimal
                        Dim lMoney = CLng(CDec(lValue) * 10000)
                        w.Write(CInt(lMoney >> 32))
                        w.Write(CUInt(lMoney And &HFFFFFFFFL))
                    Case TypeCode.DateTime
                        Dim lDate = CDate(lValue)
                        w.Write((lDate.Date - #1/1/1900#).Days)
                        w.Write(CInt(lDate.TimeOfDay.Ticks * 3 \ 100000))
                    Case Else
                        w.Write(CShort(CStr(lValue).Length * 2))
                        w.Write(Encoding.Unicode.GetBytes(CStr(lValue)))
                End Select
            Next
        Next
        WriteDone(w, &H11, lRows.Count)
    End Sub
End Module

''' <summary>convert(type, x): a whole number for the int types, the fraction dropped; else text.</summary>
<SqliteFunction(Name:="convert", Arguments:=2, FuncType:=FunctionType.Scalar)>
Class TsqlConvert
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If IsDBNull(args(1)) Then Return args(1)
        ' Only whole numbers and text come out. A string such as '3.7' becomes 3 here, where SQL
        ' Server's convert to int fails on it.
        If CStr(args(0)).ToLower.Contains("int") Then Return CLng(Fix(CDbl(args(1))))
        Return CStr(args(1))
    End Function
End Class

''' <summary>datediff(minute, a, b): the minute boundaries crossed from a to b.</summary>
<SqliteFunction(Name:="datediff", Arguments:=3, FuncType:=FunctionType.Scalar)>
Class TsqlDateDiff
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If IsDBNull(args(1)) OrElse IsDBNull(args(2)) Then Return DBNull.Value
        ' The first argument is ignored, so the count is always in minutes; SQL Server's datediff
        ' counts in whatever datepart it names.
        Return CDate(args(2)).Ticks \ TimeSpan.TicksPerMinute - CDate(args(1)).Ticks \ TimeSpan.TicksPerMinute
    End Function
End Class
