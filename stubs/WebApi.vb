' Stand-in for the e-invoice web API and the QR image service, for trying WAUpload where they can't be had.
' It listens on http://127.0.0.1:18080/: the sign-ins hand out tokens that it remembers; the e-invoice call
' checks the invoice, makes its IRN and signs it with a key of its own (HMAC); the QR call renders a PNG.
Imports QRCoder

Module WebApi
    ReadOnly AccessTokens As New HashSet(Of String)
    ReadOnly TaxPayers As New Dictionary(Of String, String) ' tax payer token -> GSTIN
    ReadOnly Registered As New HashSet(Of String)
    ReadOnly SigningKey As Byte() = RandomNumberGenerator.GetBytes(32)
    Dim LastAckNo As Long = 112610000000000

    Sub Start()
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:18080/")
        listener.Start()
        Dim server As New Threading.Thread(Sub()
                                                Do
                                                    Answer(listener.GetContext())
                                                Loop
                                            End Sub)
        server.IsBackground = True
        server.Start()
    End Sub

    Sub Answer(context As HttpListenerContext)
        Dim request = context.Request, response = context.Response
        Dim auth = If(request.Headers("Authorization"), "")
        Dim body As Byte() = {}
        Try
            Dim text = New StreamReader(request.InputStream).ReadToEnd()
            Select Case request.Url.AbsolutePath
                Case "/authenticate"
                    ' Any non-empty key and secret are accepted here, as at tax-payer sign-in are
                    ' any non-empty username and password, whereas the real service checks them.
                    ' Tokens and registered IRNs live only in memory and never expire.
                    If request.Headers("x-api-key") = "" OrElse request.Headers("x-api-secret") = "" Then Throw New UnauthorizedAccessException()
                    Dim token = NewToken()
                    AccessTokens.Add(token)
                    body = Encoding.UTF8.GetBytes("{""access_token"":""" & token & """}")
                Case "/irp/tax-payer/authenticate"
                    Dim login = JsonNode.Parse(text)
                    If Not AccessTokens.Contains(auth) OrElse $"{login("username")}" = "" OrElse $"{login("password")}" = "" Then Throw New UnauthorizedAccessException()
                    Dim token = NewToken()
                    TaxPayers(token) = request.QueryString("gstin")
                    body = Encoding.UTF8.GetBytes($"{{""code"":200,""timestamp"":{DateTimeOffset.Now.ToUnixTimeMilliseconds()},""data"":{{""token_type"":""Bearer"",""access_token"":""{token}""}}}}")
                Case "/irp/tax-payer/e-invoice"
                    If Not TaxPayers.ContainsKey(auth) Then Throw New UnauthorizedAccessException()
                    body = Encoding.UTF8.GetBytes(Register(text, TaxPayers(auth)))
                Case "/v1/create-qr-code/"
                    Dim qr = QRCodeGenerator.GenerateQrCode(request.QueryString("data"), QRCodeGenerator.ECCLevel.M)
                    Dim size = CInt(request.QueryString("size").Split("x"c)(0))
                    body = New PngByteQRCode(qr).GetGraphic(Math.Max(1, size \ qr.ModuleMatrix.Count))
                    response.ContentType = "image/png"
                Case Else
                    response.StatusCode = 404
            End Select
        Catch ex As UnauthorizedAccessException
            response.StatusCode = 401
        Catch ex As Exception
            response.StatusCode = 400
            body = Encoding.UTF8.GetBytes(ex.Message)
        End Try
        response.OutputStream.Write(body)
        response.Close()
    End Sub

    Function NewToken() As String
        Return Convert.ToHexString(RandomNumberGenerator.GetBytes(16))
    End Function

    ' Registers an invoice of the e-invoice schema for the tax payer with GSTIN taxPayer; a refusal is an answer
    ' with the reason and without SignedInvoice, a body that is no JSON a bad request (HTTP 400). Form1 reads the
    ' fields of the answer by their place.
    Function Register(text As String, taxPayer As String) As String
        Dim invoice As JsonNode, docType, docNo, docDate, seller, buyer, total As String, hsn As List(Of String), year As Integer
        invoice = JsonNode.Parse(text)
        Try
            docType = invoice("DocDtls")("Typ").ToString()
            docNo = invoice("DocDtls")("No").ToString()
            docDate = invoice("DocDtls")("Dt").ToString()
            seller = invoice("SellerDtls")("Gstin").ToString()
            buyer = invoice("BuyerDtls")("Gstin").ToString()
            total = invoice("ValDtls")("TotInvVal").ToString()
            hsn = invoice("ItemList").AsArray().Select(Function(item) item("HsnCd").ToString()).ToList()
            Dim day = Date.ParseExact(docDate, "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
            year = If(day.Month >= 4, day.Year, day.Year - 1)
            If hsn.Count = 0 Then Return Refusal("The invoice has no items")
        Catch ex As Exception
            Return Refusal("The invoice is not valid: " & ex.Message)
        End Try
        If seller <> taxPayer Then Return Refusal($"Seller GSTIN {seller} is not the GSTIN of the tax payer signed in ({taxPayer})")
        Dim irn = Convert.ToHexStringLower(SHA256.HashData(Encoding.UTF8.GetBytes($"{seller}{year}-{(year + 1) Mod 100:00}{docType}{docNo}")))
        If Not Registered.Add(irn) Then Return Refusal("Duplicate IRN: the invoice is registered already")
        LastAckNo += 1
        Dim ackDate = Now.ToString("yyyy-MM-dd HH:mm:ss")
        Dim qrCode = Sign(New JsonObject From {{"SellerGstin", seller}, {"BuyerGstin", buyer}, {"DocNo", docNo},
            {"DocTyp", docType}, {"DocDt", docDate}, {"TotInvVal", total}, {"ItemCnt", hsn.Count},
            {"MainHsnCode", hsn(0)}, {"Irn", irn}, {"IrnDt", ackDate}})
        invoice("AckNo") = LastAckNo : invoice("AckDt") = ackDate : invoice("Irn") = irn
        Return $"{{""code"":200,""timestamp"":{DateTimeOffset.Now.ToUnixTimeMilliseconds()},""transaction_id"":""{Guid.NewGuid()}"",""data"":{{""EwbNo"":null,""EwbDt"":null," &
            $"""EwbValidTill"":null,""Irn"":""{irn}"",""Status"":""ACT"",""InfoDtls"":null,""SignedQRCode"":""{qrCode}"",""AckNo"":{LastAckNo}," &
            $"""AckDt"":""{ackDate}"",""SignedInvoice"":""{Sign(invoice)}"",""Remarks"":null}}}}"
    End Function

    Function Refusal(reason As String) As String
        Return New JsonObject From {{"code", 400}, {"message", reason}}.ToJsonString()
    End Function

    ' A JWT-style string: header.payload.signature, base64url, signed with HMAC-SHA256.
    Function Sign(payload As JsonNode) As String
        ' The HMAC key is made anew at each start, so signatures from one run cannot be checked
        ' against another, whereas the real e-invoice service signs with RS256 under a fixed key
        ' pair.
        Dim signed = Buffers.Text.Base64Url.EncodeToString(Encoding.UTF8.GetBytes("{""alg"":""HS256"",""typ"":""JWT""}")) & "." &
            Buffers.Text.Base64Url.EncodeToString(Encoding.UTF8.GetBytes(payload.ToJsonString()))
        Return signed & "." & Buffers.Text.Base64Url.EncodeToString(HMACSHA256.HashData(SigningKey, Encoding.UTF8.GetBytes(signed)))
    End Function
End Module
