' Stand-in for the ordering site and for the internet check; not the real site. It is an HTTP
' proxy on 127.0.0.1 (the program reaches it through http_proxy): a plain http GET answers 200, and
' CONNECT www.upload-host.example:443 is answered with TLS under SITE.pfx, inside which
' POST /companyupdate.php and POST /bulkupdate.php keep the rows by id / pid in FOLDER.
' Usage: mono Site.exe PORT FOLDER SITE.pfx
Module Site
    Dim mFolder As String
    Dim mCertificate As Security.Cryptography.X509Certificates.X509Certificate2

    Sub Main(ByVal args() As String)
        mFolder = args(1)
        mCertificate = New Security.Cryptography.X509Certificates.X509Certificate2(args(2), "")
        Dim lListener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        lListener.Start()
        Console.WriteLine("Site stand-in on " & lListener.LocalEndpoint.ToString)
        Do
            Dim lClient = lListener.AcceptTcpClient()
            Dim lThread As New Threading.Thread(Sub() Serve(lClient))
            lThread.IsBackground = True
            lThread.Start()
        Loop
    End Sub

    Sub Serve(ByVal lClient As TcpClient)
        Try
            Using lClient
                Dim lStream As Stream = lClient.GetStream()
                Dim lRequest() As String = ReadLine(lStream).Split(" "c)
                ReadHeaders(lStream)
                ' A real proxy opens a tunnel to the host named in CONNECT; this one ignores that
                ' host and ends the TLS itself under SITE.pfx. It also answers every other request
                ' with 200 OK without reaching any host.
                If lRequest(0) = "CONNECT" Then
                    Write(lStream, "HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                    Dim lTls As New Security.SslStream(lStream)
                    lTls.AuthenticateAsServer(mCertificate)
                    Do
                        lRequest = ReadLine(lTls).Split(" "c)
                        If lRequest.Length < 2 Then Exit Do
                        Dim lLength = ReadHeaders(lTls)
                        Dim lBody(lLength - 1) As Byte
                        Dim lDone = 0
                        While lDone < lLength
                            lDone += lTls.Read(lBody, lDone, lLength - lDone)
                        End While
                        Dim lStatus = 200
                        Dim lAnswer = Post(lRequest(1), Encoding.UTF8.GetString(lBody), lStatus)
                        Dim lBytes = Encoding.UTF8.GetBytes(lAnswer)
                        Write(lTls, "HTTP/1.1 " & lStatus & " " & CType(lStatus, HttpStatusCode).ToString & vbCrLf & "Content-Type: application/json" & vbCrLf & "Content-Length: " & lBytes.Length & vbCrLf & vbCrLf)
                        lTls.Write(lBytes, 0, lBytes.Length)
                    Loop
                Else
                    Write(lStream, "HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 2" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & "OK")
                End If
            End Using
        Catch ex As IOException
        End Try
    End Sub

    ''' <summary>Keeps the posted rows and answers with the ids stored, or sets lStatus 400 or 404.</summary>
    Function Post(ByVal lPath As String, ByVal lBody As String, ByRef lStatus As Integer) As String
        Dim lList, lKey, lAnswer As String
        Select Case lPath
            Case "/companyupdate.php"
                lList = "companyList" : lKey = "id" : lAnswer = "companyIdsAdded"
            Case "/bulkupdate.php"
                lList = "itmList" : lKey = "pid" : lAnswer = "productPidsAdded"
            Case Else
                lStatus = 404
                Return "{""error"":""no such page""}"
        End Select
        Dim lRows As JArray
        Try
            lRows = JObject.Parse(lBody)(lList)
            If lRows Is Nothing Then Throw New FormatException(lList & " is missing")
            For Each lRow In lRows
                If String.IsNullOrEmpty(CStr(lRow(lKey))) OrElse String.IsNullOrEmpty(CStr(lRow("name"))) Then
                    Throw New FormatException("a row without " & lKey & " or name")
                End If
            Next
        Catch ex As Exception
            lStatus = 400
            Return New JObject(New JProperty("error", ex.Message)).ToString
        End Try
        Dim lIds As New JArray
        SyncLock mFolder
            Dim lFile = Path.Combine(mFolder, lPath.Trim("/"c).Replace(".php", ".json"))
            Dim lStored = If(File.Exists(lFile), JObject.Parse(File.ReadAllText(lFile)), New JObject)
            For Each lRow In lRows
                lStored(CStr(lRow(lKey))) = lRow
                lIds.Add(lRow(lKey))
            Next
            File.WriteAllText(lFile, lStored.ToString)
        End SyncLock
        Return New JObject(New JProperty(lAnswer, lIds)).ToString
    End Function

    Function ReadLine(ByVal lStream As Stream) As String
        Dim lLine As New StringBuilder
        Dim b = lStream.ReadByte()
        While b >= 0 AndAlso b <> 10
            If b <> 13 Then lLine.Append(ChrW(b))
            b = lStream.ReadByte()
        End While
        Return lLine.ToString
    End Function

    ''' <summary>Reads the headers and returns Content-Length; answers Expect: 100-continue.</summary>
    Function ReadHeaders(ByVal lStream As Stream) As Integer
        Dim lLength = 0
        Dim lLine = ReadLine(lStream)
        While lLine <> ""
            Dim lName = lLine.Split(":"c)(0).Trim.ToLower
            If lName = "content-length" Then lLength = CInt(lLine.Split(":"c)(1))
            If lName = "expect" Then Write(lStream, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
            lLine = ReadLine(lStream)
        End While
        Return lLength
    End Function

    Sub Write(ByVal lStream As Stream, ByVal lText As String)
        Dim lBytes = Encoding.ASCII.GetBytes(lText)
        lStream.Write(lBytes, 0, lBytes.Length)
    End Sub
End Module
