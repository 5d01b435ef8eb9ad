Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Text
''' <summary>
''' Runs one e-invoice upload from start to finish when the form is activated. It reads the API keys
''' and a cached access token from the central database, reads job settings from EInvoice.txt, signs
''' in, submits the JSON request file, stores the returned identifiers in two databases and then
''' ends the process.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' Entrefno, Companyid, Username, password and gstin, and below them dbname, dbServer, dbpwd
    ''' and dbuserid, are filled one per line from EInvoice.txt in Button1_Click. getAccesskey and
    ''' the database writes read them, so the file must be read before either runs.
    ''' </summary>
    Dim Entrefno As String
    Dim Companyid As String
    Dim Username As String
    Dim password As String
    Dim gstin As String
    Dim FileName As String
    Dim FilePath As String
    Dim insid As String
    Dim Token As String
    Dim Wapuserid As String
    Dim dbname As String
    Dim dbServer As String
    Dim dbpwd As String
    Dim dbuserid As String
    ''' <summary>
    ''' Holds the token from einvoiceacctoken or a freshly fetched one; an empty string means no
    ''' unexpired token was found.
    ''' </summary>
    Dim dbAccessToken As String
    ''' <summary>
    ''' Connection to the central RetailDb database. It is closed at several points and reopened
    ''' before each later use when it is not open.
    ''' </summary>
    Dim netcon As SqlConnection
    ''' <summary>
    ''' Both keys come from the first row of einvoiceapi and stay Nothing if that table has no rows.
    ''' </summary>
    Dim apiSecretkey As String
    Dim apikey As String
    ''' <summary>
    ''' The order of steps matters: the keys must be loaded before any web call, and EInvoice.txt
    ''' must be read before getAccesskey, which sends Username, password and gstin. Any exception
    ''' shows its message and ends the process.
    ''' </summary>
    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click
        Try


            Dim cmd As New SqlCommand
            Dim dt As New DataTable
            Dim sqlda As New SqlClient.SqlDataAdapter

            ' Dir returns an empty string when the file does not exist, so a missing EInvoice.txt
            ' ends the process at once without any message.
            If Dir(Application.StartupPath & "\EInvoice.txt") = "" Then
                End
            End If
            Dim myconstr As String = String.Format("Persist Security Info = False;Data Source =" & My.Settings.CentralDbServer & ";Initial Catalog =RetailDb;user id =appuser;password=<password>;")

            netcon = New SqlConnection(myconstr)
            If netcon.State <> ConnectionState.Open Then
                netcon.Open()
            End If
            Dim apiquery As String = "Select apikey,Secretkey from einvoiceapi"
            sqlda = New SqlClient.SqlDataAdapter(apiquery, netcon)
            dt = New DataTable
            sqlda.Fill(dt)
            If dt.Rows.Count > 0 Then
                apikey = dt.Rows(0)("apikey").ToString()
                apiSecretkey = dt.Rows(0)("Secretkey").ToString()
            End If

            ' A stored token counts as valid for 21 hours after TokenTime. For example, a token
            ' stored at 08:00 is reused until 05:00 the next day; after that the query returns no
            ' row and a new token is requested.
            Dim Accessquery As String = "Select AccessToken from einvoiceacctoken where getdate() <=  dateadd(hour,21,TokenTime)"
            sqlda = New SqlClient.SqlDataAdapter(Accessquery, netcon)
            dt = New DataTable
            sqlda.Fill(dt)
            If dt.Rows.Count > 0 Then
                dbAccessToken = dt.Rows(0)("AccessToken").ToString()

            Else
                dbAccessToken = ""
            End If
            ' The file is read as nine lines in a fixed order. If the file is shorter, the
            ' remaining fields are Nothing, and the If(x, "") parameters below turn them into
            ' empty strings.
            Dim fs As New FileStream(Application.StartupPath & "\EInvoice.txt", FileMode.Open)
            Dim sr As New System.IO.StreamReader(fs)

            sr.BaseStream.Seek(0, SeekOrigin.Begin)

            Entrefno = sr.ReadLine()
            Companyid = sr.ReadLine()
            Username = sr.ReadLine()
            password = sr.ReadLine()
            gstin = sr.ReadLine()
            dbname = sr.ReadLine()
            dbServer = sr.ReadLine()
            dbpwd = sr.ReadLine()
            dbuserid = sr.ReadLine()
            sr.Close()
            ' The client authenticate call runs only when no unexpired token is cached; the key
            ' and secret are sent both as headers and in the body.
            If dbAccessToken = "" Then


                Dim client1 As New WebClient()
                Dim url1 As String = My.Settings.SandboxUrl & "/authenticate"

                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                client1.Headers.Add("accept", "application/json")
                client1.Headers.Add("x-api-key", apikey)
                client1.Headers.Add("x-api-secret", apiSecretkey)
                client1.Headers.Add("x-api-version", "1.0")

                Dim postData As String = "x-api-key=" & apikey & "&x-api-secret=" & apiSecretkey & ""
                Dim response As String = client1.UploadString(url1, postData)
                ' Quotes, braces and the access_token: label are stripped, so a body such as
                ' {"access_token":"abc"} becomes abc. This yields the bare token only when the
                ' body holds just that one field.
                Dim result1 As String = Replace(response, Chr(34), "")
                result1 = Replace(result1, "{", "")
                result1 = Replace(result1, "}", "")
                result1 = Replace(result1, "access_token:", "")

                dbAccessToken = result1
                ' Delete and insert run in one batch, which keeps at most one row in
                ' einvoiceacctoken, so the 21-hour query reads this token on later runs.
                apiquery = "Delete from einvoiceacctoken"
                apiquery += " insert into einvoiceacctoken(AccessToken,tokentime) values (@AccessToken,getdate())"
                If netcon.State <> ConnectionState.Open Then
                    netcon.Open()
                End If

                cmd = New SqlClient.SqlCommand(apiquery, netcon)
                cmd.Parameters.AddWithValue("@AccessToken", If(dbAccessToken, ""))
                cmd.ExecuteNonQuery()
                netcon.Close()
            End If

            ' Sign-in exchanges the client token for the key that authorizes IRN generation.
            ' GenerateIRN returns either the response body or an error text rather than throwing.
            Dim AccessKey As String = getAccesskey(dbAccessToken)
            Dim EInvoiceResult As String = GenerateIRN(AccessKey)
            ' The raw response overwrites EInvoiceResult.txt before any parsing, so it is kept
            ' even if the parsing below fails.
            Dim resultWriter As StreamWriter = File.CreateText(Application.StartupPath & "\EInvoiceResult.txt")
            resultWriter.WriteLine(EInvoiceResult)
            resultWriter.Close()
            Dim StrArray() As String
            Dim irn As String
            Dim SignedInvoice As String
            Dim SignedQRCode As String
            Dim AckNo As String
            Dim ackDt As String
            ' Success is detected only by the text SignedInvoice appearing in the response. Fields
            ' are then taken by position after quotes are removed and the text is split on commas:
            ' part 6 is Irn, 9 SignedQRCode, 10 AckNo, 11 AckDt and 12 SignedInvoice. A response
            ' with fewer than 13 parts throws, and the outer handler catches it.
            StrArray = Split(Replace(EInvoiceResult, Chr(34), ""), ",")
            If InStr(EInvoiceResult, "SignedInvoice") <> 0 Then
                irn = Replace(StrArray(6), "Irn:", "")
                SignedQRCode = Replace(StrArray(9), "SignedQRCode:", "")
                AckNo = Replace(StrArray(10), "AckNo:", "")
                ackDt = Replace(StrArray(11), "AckDt:", "")
                SignedInvoice = Replace(StrArray(12), "SignedInvoice:", "")
                ' The image is saved as Pdf\<Entrefno>.png, and the same path is stored in
                ' QRCodePath below.
                GenerateQRCode(SignedQRCode, Application.StartupPath & "\Pdf\" & Entrefno & ".png")

                Dim dbcon As New SqlConnection
                ' This connection targets the per-company database named in EInvoice.txt, not the
                ' central RetailDb used by netcon.
                myconstr = String.Format("Persist Security Info = False;Data Source =" & dbServer & ";Initial Catalog =" & dbname & ";user id =" & dbuserid & ";password=" & dbpwd & ";")
                dbcon.ConnectionString = myconstr

                apiquery = "update SalesOtherDet set irnNo = @irnNo"
                apiquery += ",ackNo = @ackNo"
                apiquery += ",ackdt = @ackdt"
                apiquery += ",signedQRCode = @signedQRCode"
                apiquery += ",QRCodePath = @QRCodePath"
                apiquery += ",result = @result"
                apiquery += " where Entrefno = @Entrefno"
                If dbcon.State <> ConnectionState.Open Then
                    dbcon.Open()
                End If

                cmd = New SqlClient.SqlCommand(apiquery, dbcon)
                cmd.Parameters.AddWithValue("@irnNo", If(irn, ""))
                ' Mid keeps only the first 30 characters of the ack number and date and the first
                ' 3000 of the signed QR code. For example, a 40-character ackDt is stored as its
                ' first 30 characters.
                cmd.Parameters.AddWithValue("@ackNo", If(Mid(AckNo, 1, 30), ""))
                cmd.Parameters.AddWithValue("@ackdt", If(Mid(ackDt, 1, 30), ""))
                cmd.Parameters.AddWithValue("@signedQRCode", If(Mid(SignedQRCode, 1, 3000), ""))
                cmd.Parameters.AddWithValue("@QRCodePath", Application.StartupPath & "\Pdf\" & Entrefno & ".png")
                cmd.Parameters.AddWithValue("@result", If(EInvoiceResult, ""))
                cmd.Parameters.AddWithValue("@Entrefno", If(Entrefno, ""))
                cmd.ExecuteNonQuery()
                dbcon.Close()

                ' Deleting before inserting keeps one EInvoiceBills row per Companyid and
                ' Entrefno, so a rerun for the same bill replaces its row.
                apiquery = " Delete from EInvoiceBills where Companyid = @Companyid and Entrefno = @Entrefno"
                apiquery += " Insert into EInvoiceBills(Companyid,Entrefno,UserName,Password,Gstin,ackNo,ackDt)"
                apiquery += " values ("
                apiquery += "@Companyid"
                apiquery += ",@Entrefno"
                apiquery += ",@UserName"
                apiquery += ",@Password"
                apiquery += ",@Gstin"
                apiquery += ",@ackNo"
                apiquery += ",@ackDt"
                apiquery += ")"

                If netcon.State <> ConnectionState.Open Then
                    netcon.Open()
                End If

                cmd = New SqlClient.SqlCommand(apiquery, netcon)
                cmd.Parameters.AddWithValue("@Companyid", If(Companyid, ""))
                cmd.Parameters.AddWithValue("@Entrefno", If(Entrefno, ""))
                cmd.Parameters.AddWithValue("@UserName", If(Username, ""))
                cmd.Parameters.AddWithValue("@Password", If(password, ""))
                cmd.Parameters.AddWithValue("@Gstin", If(gstin, ""))
                cmd.Parameters.AddWithValue("@ackNo", If(AckNo, ""))
                cmd.Parameters.AddWithValue("@ackDt", If(ackDt, ""))
                cmd.ExecuteNonQuery()
                netcon.Close()
                MsgBox("E-Invoice Upload Successfully")
            Else
                ' A response without SignedInvoice is shown in full, and neither database is
                ' written.
                MsgBox(EInvoiceResult)
            End If
            ' Closing an already closed SqlConnection has no effect, so this line runs without
            ' error on every path.
            netcon.Close()
        Catch ex As Exception
            MsgBox(ex.Message)
            End
        End Try
    End Sub
    ''' <summary>
    ''' Activation runs the whole upload once and then ends the application, so the form never waits
    ''' for user input.
    ''' </summary>
    Private Sub Form1_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        Button1_Click(Nothing, Nothing)
        End
    End Sub

    ''' <summary>
    ''' Downloads a QR image from the service URL in settings, with data appended directly to the
    ''' query string. A failure is only shown in a message box, so Button1_Click still goes on to
    ''' update the databases.
    ''' </summary>
    Sub GenerateQRCode(data As String, outputPath As String)
        Try
            Dim apiUrl As String = My.Settings.QrServerUrl & "/v1/create-qr-code/?size=200x200&data=" & data
            ' Create a WebClient to send the API request
            Dim client As New WebClient()

            ' Download the QR code image from the API response
            client.DownloadFile(apiUrl, outputPath)
        Catch ex As Exception
            MsgBox("QR code image not saved: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Signs in the tax payer with Username and password from EInvoice.txt. The client token is
    ''' sent as Authorization and gstin as a query parameter.
    ''' </summary>
    Function getAccesskey(Token As String) As String
        Dim Result As String
        Try
            Dim signInRequest As String
            Dim client As WebClient

            client = New WebClient
            Dim gsturl As String = My.Settings.SandboxUrl & "/irp/tax-payer/authenticate?force=true&gstin=" & gstin

            ' Backslashes are escaped before quotes so that the backslashes added for quotes are
            ' not doubled. For example, a"b becomes a\"b inside the JSON.
            signInRequest = "{""username"":""" & Replace(Replace(Username, "\", "\\"), """", "\""") & """,""password"":""" & Replace(Replace(password, "\", "\\"), """", "\""") & """}"
            client.Headers.Add("accept", "application/json")
            client.Headers.Add("Authorization", Token)
            client.Headers.Add("x-api-key", apikey)
            client.Headers.Add("x-source", "primary")
            client.Headers.Add("x-api-version", "1.0")

            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Dim responseBytes As Byte() = client.UploadData(gsturl, "POST", Encoding.UTF8.GetBytes(signInRequest))

            Dim response As String = Encoding.UTF8.GetString(responseBytes)
            Dim StrArray() As String
            ' The key is taken as the fourth comma-separated part of the response, with quotes,
            ' braces and the access_token: label removed. A response with fewer than four parts
            ' throws here.
            StrArray = Split(response, ",")
            Result = Replace(StrArray(3), Chr(34), "")
            Result = Replace(Result, "{", "")
            Result = Replace(Result, "}", "")
            Result = Replace(Result, "access_token:", "")

        Catch ex As Exception
            ' The wrapped exception reaches the handler in Button1_Click, which shows the message
            ' and ends the process.
            Throw New Exception("Tax payer sign-in failed: " & ex.Message, ex)
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Posts the contents of E-INVOICE_V4_JSON.json unchanged as the request body. On any failure
    ''' it returns an error text instead of throwing, which the caller treats as failure because
    ''' that text lacks SignedInvoice.
    ''' </summary>
    Function GenerateIRN(Accesskey As String) As String
        Try
            Dim client As New WebClient()
            Dim url As String = My.Settings.SandboxUrl & "/irp/tax-payer/e-invoice"

            client.Headers.Add("accept", "application/json")
            client.Headers.Add("Authorization", Accesskey)
            client.Headers.Add("x-api-key", apikey)
            client.Headers.Add("x-api-version", "1.0")


            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            ' This local FilePath hides the field of the same name, which stays unchanged.
            Dim FilePath As String = Application.StartupPath & "\E-INVOICE_V4_JSON.json"
            Dim data As String = File.ReadAllText(FilePath)
            Dim requestBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(data)

            Try
                Dim responseBytes As Byte() = client.UploadData(url, "POST", requestBytes)
                Dim response As String = Encoding.UTF8.GetString(responseBytes)
                Return response
            Catch ex As Exception
                Return "Request failed with error: " & ex.Message
            End Try


        Catch ex As Exception
            Return (ex.Message)
        End Try
    End Function

    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

    End Sub

End Class
