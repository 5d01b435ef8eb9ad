' Each test runs the built WAUpload.exe under Mono, as the billing program does, in a folder of its own with the
' input that it makes, and the stand-ins from stubs/ on a fresh data folder; it closes the message box as a user would.
Imports Microsoft.Data.Sqlite

''' <summary>
''' The constructor builds everything a run needs inside a fresh temporary folder. It copies the
''' built program into app and writes RetailDb and ShopDb from Schema.sql straight into SQLite files
''' under data. It seeds one API key, bill S1, EInvoice.txt and the invoice JSON, then starts the
''' stubs process. Tests call Upload to run the program to its end, then check the effects in two
''' ways: through Sql, on the same .db files the SQL stub serves, and through Answer. Dispose ends
''' the stubs, so tokens and IRNs held in the web stub's memory never pass from one test to the
''' next.
''' </summary>
Public Class UploadTests
    Implements IDisposable

    ''' <summary>
    ''' Both the invoice's seller and EInvoice.txt carry this GSTIN, and the web stub refuses an
    ''' invoice whose seller differs from the GSTIN given at tax-payer sign-in.
    ''' </summary>
    Const Gstin = "29AABCT1332L1ZD"
    ReadOnly Root As String = AppContext.BaseDirectory
    ReadOnly Work As String = Directory.CreateTempSubdirectory("waupload").FullName
    ReadOnly App As String = Path.Combine(Work, "app")
    ReadOnly Stubs As Process

    Sub New()
        ' Walks up one folder at a time; with no such ancestor, GetDirectoryName reaches Nothing
        ' and Path.Combine throws, so the constructor fails instead of looping.
        Do Until File.Exists(Path.Combine(Root, "src", "WAUpload.vbproj"))
            Root = Path.GetDirectoryName(Root)
        Loop
        Directory.CreateDirectory(Path.Combine(App, "Pdf"))
        Directory.CreateDirectory(Path.Combine(Work, "data"))
        ' Only the net48 Debug build is copied, so it must be built before the tests run.
        For Each name In {"WAUpload.exe", "WAUpload.exe.config"}
            File.Copy(Path.Combine(Root, "src", "bin", "Debug", "net48", name), Path.Combine(App, name))
        Next
        ' Setup writes the .db files directly, before the stub server starts, so no TDS traffic is
        ' involved.
        For Each db In {"RetailDb", "ShopDb"}
            Sql(db, File.ReadAllText(Path.Combine(Root, "src", "Schema.sql")))
        Next
        Sql("RetailDb", "insert into einvoiceapi values ('key_1', 'secret_1')")
        Sql("ShopDb", "insert into SalesOtherDet(Entrefno) values ('S1')")
        File.WriteAllLines(Path.Combine(App, "EInvoice.txt"), {"S1", "7", "shopuser", "shoppw", Gstin, "ShopDb", "127.0.0.1,14330", "pw", "sa"})
        ' Enough items that the answer is longer than 4,000 characters.
        Dim items = String.Join(",", Enumerable.Range(1, 14).Select(Function(i) $"{{""SlNo"":""{i}"",""PrdDesc"":""Item {i} of the bill"",""IsServc"":""N"",""HsnCd"":""1001"",""Qty"":1,""Unit"":""NOS"",""UnitPrice"":100,""TotAmt"":100,""AssAmt"":100,""GstRt"":18,""TotItemVal"":118}}"))
        ' 16/12/2026 falls in the year 2026-27 that goes into the IRN, and 14 items at 118 make
        ' the TotInvVal 1652, although the stub never checks the total.
        File.WriteAllText(Path.Combine(App, "E-INVOICE_V4_JSON.json"), $"{{""Version"":""1.1"",""DocDtls"":{{""Typ"":""INV"",""No"":""S1"",""Dt"":""16/12/2026""}},""SellerDtls"":{{""Gstin"":""{Gstin}""}},""BuyerDtls"":{{""Gstin"":""29AWGPV7107B1Z1""}},""ItemList"":[{items}],""ValDtls"":{{""TotInvVal"":1652}}}}")
        ' Standard output is redirected so that the next line can block until the stubs print
        ' ready, after both listeners have started.
        Stubs = Process.Start(New ProcessStartInfo("dotnet", $"""{Path.Combine(Root, "stubs", "bin", "Debug", "net10.0", "Stubs.dll")}"" ""{Path.Combine(Work, "data")}""") With {.RedirectStandardOutput = True})
        Assert.Equal("ready", Stubs.StandardOutput.ReadLine())
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        ' Kill(True) takes the whole process tree, and waiting for the exit lets the .db files
        ' close before the folder is deleted.
        Stubs.Kill(True)
        Stubs.WaitForExit()
        Directory.Delete(Work, True)
    End Sub

    Function Sql(db As String, text As String) As List(Of String)
        ' Pooling=False closes the file with the connection so Dispose can delete it; each row
        ' becomes its columns joined by |, a NULL as empty text, and a statement without rows
        ' gives an empty list.
        Using connection As New SqliteConnection($"Data Source={Path.Combine(Work, "data", db & ".db")};Pooling=False"), command = connection.CreateCommand()
            connection.Open()
            command.CommandText = text
            Using r = command.ExecuteReader()
                Dim rows As New List(Of String)
                While r.Read()
                    rows.Add(String.Join("|", Enumerable.Range(0, r.FieldCount).Select(Function(i) If(r.IsDBNull(i), "", r.GetString(i)))))
                End While
                Return rows
            End Using
        End Using
    End Function

    ' Runs WAUpload until it ends, closing its message boxes; returns how many it showed.
    Function Upload() As Integer
        Dim start As New ProcessStartInfo("mono", "WAUpload.exe") With {.WorkingDirectory = App}
        ' Asks Mono to accept Windows-style paths, with backslashes and in any case.
        start.Environment("MONO_IOMAP") = "all"
        ' Boxes are kept by window id in a set, so a box still open at several polls counts once.
        Dim shown As New HashSet(Of String), deadline = Now.AddSeconds(60)
        Using program = Process.Start(start)
            Do Until program.WaitForExit(500)
                ' Every 500 ms the first window titled exactly WAUpload, if any, is activated and
                ' sent Return.
                Dim box = Xdotool("search --name ^WAUpload$").Split(vbLf)(0)
                If box <> "" Then
                    shown.Add(box)
                    Xdotool($"windowactivate --sync {box} key Return")
                End If
                ' Killing the program ends the loop; the assert below then fails the test.
                If Now > deadline Then program.Kill()
            Loop
            Assert.True(Now < deadline, "WAUpload did not end")
        End Using
        Return shown.Count
    End Function

    Shared Function Xdotool(arguments As String) As String
        Using p = Process.Start(New ProcessStartInfo("xdotool", arguments) With {.RedirectStandardOutput = True, .RedirectStandardError = True})
            p.WaitForExit()
            Return p.StandardOutput.ReadToEnd().Trim()
        End Using
    End Function

    Function Answer() As String
        Return File.ReadAllText(Path.Combine(App, "EInvoiceResult.txt")).TrimEnd()
    End Function

    <Fact>
    Sub UploadStoresIrnAckAndQrCode()
        Assert.Equal(1, Upload())
        Dim result = Answer()
        ' Takes the text after "name": up to the next quote or comma, so quoted strings and bare
        ' numbers both work; the first AckNo the stub gives is 112610000000000 + 1 =
        ' 112610000000001.
        Dim field = Function(name As String) Regex.Match(result, $"""{name}"":""?([^"",]+)").Groups(1).Value
        Assert.Matches("^[0-9a-f]{64}$", field("Irn"))
        ' Text this long reaches the SQL stub as an nvarchar(max) parameter, taking its chunked
        ' path in ReadRpc.
        Assert.True(result.Length > 4000)
        ' The QR path is expected with a backslash even though App is a Unix path here.
        Assert.Equal({$"{field("Irn")}|{field("AckNo")}|{field("AckDt")}|{field("SignedQRCode")}|{App}\Pdf\S1.png|{result}"},
                     Sql("ShopDb", "select irnNo, ackNo, ackdt, signedQRCode, QRCodePath, result from SalesOtherDet"))
        Assert.Equal({$"7|S1|shopuser|shoppw|{Gstin}|{field("AckNo")}|{field("AckDt")}"}, Sql("RetailDb", "select * from EInvoiceBills"))
        ' Every PNG file starts with the byte 0x89 followed by the letters PNG.
        Assert.Equal(New Byte() {&H89, &H50, &H4E, &H47}, File.ReadAllBytes(Path.Combine(App, "Pdf", "S1.png")).Take(4))
    End Sub

    <Fact>
    Sub AccessTokenIsReusedFor21Hours()
        Const Token = "select AccessToken, TokenTime from einvoiceacctoken"
        Upload()
        Dim fetched = Sql("RetailDb", Token)
        Assert.Single(fetched)
        ' At 20 hours old the token and its time must stay unchanged; at 22 hours a new token,
        ' timed within the last hour, must replace it.
        Sql("RetailDb", "update einvoiceacctoken set TokenTime = datetime('now', 'localtime', '-20 hours')")
        Dim aged = Sql("RetailDb", Token)
        Upload()
        Assert.Equal(aged, Sql("RetailDb", Token))
        Sql("RetailDb", "update einvoiceacctoken set TokenTime = datetime('now', 'localtime', '-22 hours')")
        Upload()
        Dim renewed = Assert.Single(Sql("RetailDb", "select AccessToken from einvoiceacctoken where TokenTime > datetime('now', 'localtime', '-1 hours')"))
        Assert.NotEqual(fetched(0).Split("|")(0), renewed)
    End Sub

    <Fact>
    Sub SameBillAgainIsRefusedAndChangesNothing()
        Upload()
        Dim bill = Sql("ShopDb", "select * from SalesOtherDet")
        Dim logged = Sql("RetailDb", "select * from EInvoiceBills")
        ' The second run gets a Duplicate IRN refusal in one box, and both databases must stay as
        ' the first run left them.
        Assert.Equal(1, Upload())
        Dim refusal = Answer()
        Assert.Contains("Duplicate IRN", refusal)
        Assert.DoesNotContain("SignedInvoice", refusal)
        Assert.Equal(bill, Sql("ShopDb", "select * from SalesOtherDet"))
        Assert.Equal(logged, Sql("RetailDb", "select * from EInvoiceBills"))
        ' JsonNode.Parse in Register throws outside its Try, so the general catch in Answer sets
        ' status 400.
        File.WriteAllText(Path.Combine(App, "E-INVOICE_V4_JSON.json"), "{""Version"":""1.1"",")
        Assert.Equal(1, Upload())
        Assert.Contains("(400)", Answer())
    End Sub

    <Fact>
    Sub WithoutEInvoiceTxtItEndsAtOnce()
        File.Delete(Path.Combine(App, "EInvoice.txt"))
        Dim clock = Stopwatch.StartNew()
        ' Without EInvoice.txt no box may appear, the run must end well within 15 seconds, and no
        ' token, result or image may be written.
        Assert.Equal(0, Upload())
        Assert.True(clock.Elapsed.TotalSeconds < 15)
        Assert.False(File.Exists(Path.Combine(App, "EInvoiceResult.txt")))
        Assert.Empty(Directory.GetFiles(Path.Combine(App, "Pdf")))
        Assert.Empty(Sql("RetailDb", "select * from einvoiceacctoken"))
    End Sub

    <Theory>
    <InlineData("delete from einvoiceapi")>
    <InlineData("drop table einvoiceacctoken")>
    <InlineData("insert into einvoiceacctoken values ('revoked', datetime('now', 'localtime'))")>
    Sub FailureIsShownAndNoBillIsLogged(breaking As String)
        ' Each case breaks a step before registration: no API key row, no token table, or a token
        ' fresh enough to be reused but never handed out by the web stub, which answers 401.
        Sql("RetailDb", breaking)
        Assert.Equal(1, Upload())
        Assert.False(File.Exists(Path.Combine(App, "EInvoiceResult.txt")))
        Assert.Empty(Sql("RetailDb", "select * from EInvoiceBills"))
    End Sub

    <Fact>
    Sub FailedQrImageIsShownAndTheBillStored()
        ' With the Pdf folder gone the image cannot be saved: a second box is expected, yet the
        ' IRN and the log row must still be stored.
        Directory.Delete(Path.Combine(App, "Pdf"))
        Assert.Equal(2, Upload())
        Assert.Matches("^[0-9a-f]{64}$", Assert.Single(Sql("ShopDb", "select irnNo from SalesOtherDet")))
        Assert.Single(Sql("RetailDb", "select * from EInvoiceBills"))
    End Sub
End Class
