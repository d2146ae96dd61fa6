Imports System.Collections.Specialized
Imports System.Net
Imports EllaNix.BIO
Imports EllaNix.BNet
Imports EllaNix.BNet.BSocial

''' <summary>
''' Tests FTP against the local server, FTP listing parsing without a server, BHttp against an
''' in-process HttpListener, and social login URLs.
''' </summary>
Public Class NetTests

    ''' <summary>
    ''' A password argument replaces the one from the environment, so a failed login can be tested.
    ''' LINUX selects the listing format that is parsed.
    ''' </summary>
    Private Function NuovoFtp(Optional password As String = Nothing) As BFtp
        Return New BFtp("127.0.0.1", Env("ELLANIX_FTP_USER"), If(password, Env("ELLANIX_FTP_PASSWORD")), CInt(Env("ELLANIX_FTP_PORT")), , BFtp.eServerSO.LINUX)
    End Function

    <Fact>
    Sub FtpUploadReadDownloadDelete()
        ' Each file gets its own new temp folder so that both keep the plain names a.txt and
        ' b.txt.
        Dim locali As New List(Of String)
        For Each nome As String In {"a.txt", "b.txt"}
            Dim p As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))
            IO.Directory.CreateDirectory(p)
            p = IO.Path.Combine(p, nome)
            IO.File.WriteAllText(p, "contenuto di " & nome)
            locali.Add(p)
        Next
        Dim ftp As BFtp = NuovoFtp()
        Assert.True(ftp.Upload(New BFile(locali(0)), ""))
        Assert.True(ftp.Upload(New BFile(locali(1)), ""))
        ' On the server's disk: a folder holding a folder (link count 3), a file older than six months.
        Dim home As String = IO.Path.Combine(Env("ELLANIX_WORK"), "ftp")
        ' The nested folder is created directly on disk behind the server.
        IO.Directory.CreateDirectory(IO.Path.Combine(home, "cartella", "sotto"))
        IO.File.SetLastWriteTime(IO.Path.Combine(home, "b.txt"), #2/15/2015 10:00:00 AM#)

        Assert.True(ftp.Read())
        ' The count of 3 is two files and "cartella"; "sotto" is not counted, because only the top
        ' level is listed.
        Assert.Equal(3, ftp.Items.Count)
        Dim a As BFtpItem = ftp.Items.Single(Function(i) i.Name = "a.txt")
        ' 18 is the length of "contenuto di a.txt": 13 characters for "contenuto di " plus 5 for
        ' "a.txt".
        Assert.Equal(18, a.Size)
        Assert.Equal(BFtpItem.eTypeItem.FILE, a.Type)
        Assert.Equal(Date.Today, a.Data.Date)
        Dim b As BFtpItem = ftp.Items.Single(Function(i) i.Name = "b.txt")
        Assert.Equal(BFtpItem.eTypeItem.FILE, b.Type)
        Assert.Equal(#2/15/2015#, b.Data)
        Assert.Equal(BFtpItem.eTypeItem.DIRECTORY, ftp.Items.Single(Function(i) i.Name = "cartella").Type)
        Assert.Equal(18, ftp.GetFileSize("a.txt"))

        ' Download takes a listed item and returns a BFile holding the name and the bytes.
        Dim scaricato As BFile = ftp.Download(a)
        Assert.Equal("a.txt", scaricato.Nome)
        Assert.Equal(IO.File.ReadAllBytes(locali(0)), scaricato.Content)

        Assert.True(ftp.DeleteFile("a.txt"))
        Assert.True(ftp.DeleteFile("b.txt"))
        ' The folder is removed on disk rather than through the client, so the next listing comes
        ' back empty.
        IO.Directory.Delete(IO.Path.Combine(home, "cartella"), True)
        Assert.True(ftp.Read())
        Assert.Empty(ftp.Items)
        ' ExceptionList stays Nothing across a whole successful session.
        Assert.Null(ftp.ExceptionList)

        ' With a wrong password, Read returns False and records exactly one exception.
        Dim sbagliata As BFtp = NuovoFtp("sbagliata")
        Assert.False(sbagliata.Read())
        Assert.Single(sbagliata.ExceptionList)
    End Sub

    <Fact>
    Sub FtpItemOnWindowsListing()
        ' The line holds a month-day-two-digit-year date, a 12-hour time with AM/PM, "<DIR>" or a
        ' size, and the name. The third argument is a parent that FullName joins with "/".
        Dim cartella As New BFtpItem("09-27-15  08:09PM       <DIR>          Docs", BFtp.eServerSO.WINDOWS, "root")
        Assert.Equal(BFtpItem.eTypeItem.DIRECTORY, cartella.Type)
        Assert.Equal("Docs", cartella.Name)
        Assert.Equal(#9/27/2015 8:09:00 PM#, cartella.Data)
        Assert.Equal("root/Docs", cartella.FullName)
        ' With no server type or parent given, the line still parses, and FullName is just the
        ' name.
        Dim file As New BFtpItem("01-02-24  12:05AM                 1234 report.pdf")
        Assert.Equal(BFtpItem.eTypeItem.FILE, file.Type)
        Assert.Equal(1234, file.Size)
        ' The year "24" becomes 2024, and 12:05AM becomes hour 0.
        Assert.Equal(#1/2/2024 12:05:00 AM#, file.Data)
        Assert.Equal("report.pdf", file.FullName)
        ' 12:05PM stays hour 12, so both ends of the 12-hour clock convert correctly.
        Assert.Equal(12, New BFtpItem("01-02-24  12:05PM                 1234 x").Data.Hour)
    End Sub

    <Fact>
    Sub HttpRequests()
        Dim porta As Integer
        ' Binding to port 0 lets the system pick a free port, which is then released so
        ' HttpListener can take it.
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        porta = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Dim url As String = "http://127.0.0.1:" & porta & "/prova/"
        Dim server As New HttpListener()
        server.Prefixes.Add(url)
        server.Start()
        ' The background thread echoes the method, content type, body, X-Prova header and query
        ' joined by "|", so each assert sees exactly what BHttp sent. Caught exceptions end a
        ' request quietly, including the one GetContext raises after Stop.
        Dim risponde As New Threading.Thread(Sub()
                                                 While server.IsListening
                                                     Try
                                                         Dim ctx As HttpListenerContext = server.GetContext()
                                                         Dim corpo As String = New IO.StreamReader(ctx.Request.InputStream).ReadToEnd()
                                                         Dim testo As String = ctx.Request.HttpMethod & "|" & ctx.Request.ContentType & "|" & corpo & "|" & ctx.Request.Headers("X-Prova") & "|" & ctx.Request.Url.Query
                                                         Dim b As Byte() = Text.Encoding.UTF8.GetBytes(testo)
                                                         ctx.Response.OutputStream.Write(b, 0, b.Length)
                                                         ctx.Response.Close()
                                                     Catch ex As Exception
                                                     End Try
                                                 End While
                                             End Sub) With {.IsBackground = True}
        risponde.Start()
        Try
            ' Post sends a form-urlencoded body and no extra header.
            Assert.Equal("POST|application/x-www-form-urlencoded|a=1&b=2||", BHttp.Post(url, "a=1&b=2"))
            ' BGet also sends the form content type, with an empty body.
            Assert.Equal("GET|application/x-www-form-urlencoded|||?q=3", BHttp.BGet(url & "?q=3"))
            Dim h As New NameValueCollection From {{"X-Prova", "valore"}}
            ' Request takes the url, method, content type, headers and body.
            Assert.Equal("PUT|application/json|{""x"":1}|valore|", BHttp.Request(url, "PUT", "application/json", h, "{""x"":1}"))
            ' BDelete returns a Task, and it sends no content type.
            Assert.Equal("DELETE||||?id=7", BHttp.BDelete(url & "?id=7").Result)
            ' An empty url returns a message string instead of throwing.
            Assert.Equal("Url empty", BHttp.Request("", "GET", "", Nothing, ""))
        Finally
            server.Stop()
        End Try
    End Sub

    Private Function Stato(url As String) As String
        ' Returns the value of the state parameter, or an empty string when there is none.
        Return Text.RegularExpressions.Regex.Match(url, "[?&]state=([^&]*)").Groups(1).Value
    End Function

    <Fact>
    Sub SocialLoginUrls()
        Dim fb As New BFacebookSocialAuth("id1", "segreto", "https://app/cb")
        Dim url As String = fb.GetUrlAuthentication("email")
        ' The parameter order and the lower-case percent-encoding of the redirect uri are part of
        ' the expected URL. The state changes on every call, so it is taken from the URL itself.
        Assert.Equal("https://www.facebook.com/v5.0/dialog/oauth?client_id=id1&state=" & Stato(url) & "&redirect_uri=https%3a%2f%2fapp%2fcb&scope=email", url)
        Dim g As New BGoogleSocialAuth("id2", "segreto", "https://app/cb")
        url = g.GetUrlAuthentication()
        Assert.Equal("https://accounts.google.com/o/oauth2/v2/auth?scope=openid%20profile%20email&include_granted_scopes=true&state=" & Stato(url) & "&redirect_uri=https%3a%2f%2fapp%2fcb&response_type=code&client_id=id2", url)
        Assert.Contains("scope=email&", g.GetUrlAuthentication("email"))
        Dim ig As New BInstagramSocialAuth("id3", "segreto", "https://app/cb")
        url = ig.GetUrlAuthentication("user_profile")
        Assert.Equal("https://api.instagram.com/oauth/authorize/?client_id=id3&state=" & Stato(url) & "&redirect_uri=https%3a%2f%2fapp%2fcb&scope=user_profile", url)
        ' Each login gets a state of its own, which the callback must bring back.
        Assert.NotEqual(Stato(url), Stato(ig.GetUrlAuthentication()))
        ' The state is at least 16 characters long.
        Assert.True(Stato(url).Length >= 16)
        url = ig.GetUrlAuthentication()
        ' State holds the value generated by the latest call.
        Assert.Equal(ig.State, Stato(url))
        ' An empty code makes each provider's GetToken return Nothing.
        Assert.Null(fb.GetToken(""))
        Assert.Null(g.GetToken(""))
        Assert.Null(ig.GetToken(""))

        ' Kept in out-of-process session state after the token and user are read.
        fb.Token = New BSocialToken With {.access_token = "t1"}
        fb.User = New BSocialUser With {.id = "7", .picture = New PictureFacebook With {.data = New PictureDataFacebook With {.url = "https://img"}}}
        Using m As New IO.MemoryStream()
            ' A BinaryFormatter round trip keeps the token, the nested picture URL and the state.
            Dim formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
            formatter.Serialize(m, fb)
            m.Position = 0
            ' Deserialize returns Object, and here the assignment converts it implicitly.
            Dim copia As BFacebookSocialAuth = formatter.Deserialize(m)
            Assert.Equal("t1", copia.Token.access_token)
            Assert.Equal("https://img", copia.User.picture.data.url)
            Assert.Equal(fb.State, copia.State)
        End Using
    End Sub
End Class
