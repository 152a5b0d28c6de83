' Stand-in for the head-office (HO) JSON web service that BranchSyncFromHO syncs from.
' HTTPS on 127.0.0.1:8443 with a self-signed certificate made at start. Usage: HeadOffice <storefile>
' The store is one JSON file {"<op>": [records...]}, read on every request and written back after
' an upload; a missing file is an empty store.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Hosting
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Server.Kestrel.Core
Imports Microsoft.Extensions.Logging

''' <summary>
''' Each request goes through one path: Handle reads the body, then, under the Gate lock so that
''' concurrent requests cannot interleave a store read with a write, Reply takes the operation from
''' the URL, answers 404 for an unknown one and 400 for a body that is not JSON, reloads the store
''' and hands off to Run. Run appends the posted records of the upload operations and saves the
''' store. It serves and deletes internal orders from the uploadinternalIO records whose
''' ReceiverUnit matches lBranchCode. For pulls it returns the records not older than lDate, limited
''' to lSlcd when one is given, under the key from Pulls. Any exception from the store or from Run
''' becomes a 500.
''' </summary>
Module HeadOffice
    Private StorePath As String
    Private ReadOnly Gate As New Object
    Private ReadOnly Opts As New JsonSerializerOptions With {.Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping}
    Private ReadOnly PathRx As New Regex("^/(V1OnlineSyncService|ESMSyncService)/V1OnlineSyncService\.svc/([^/]+)$", RegexOptions.IgnoreCase)
    Private ReadOnly Uploads As String() = {"uploadinternalIO", "createloi", "createstndrecon", "createunitmaster", "downloadinternalIO", "deleteinternalIO"}
    ' Pull operation -> key of its answer.
    Private ReadOnly Pulls As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"DS_getpartyrates", "PartyratesResult"}, {"WS_getitems", "WSItemResult"},
        {"WS_getcompany", "WSCompanyResult"}, {"WS_getmaster", "WSMasterResult"},
        {"WS_getsalt", "WSSaltResult"}, {"WS_getcompgroup", "WSCompanyGrpResult"},
        {"WS_getbalancesheet", "BalanceSheetResult"}, {"WS_getsl_gl", "AcmSLGLResult"},
        {"WS_getacmextra", "AcmExtraResult"}}

    Sub Main(args As String())
        If args.Length < 1 Then
            System.Console.Error.WriteLine("usage: HeadOffice <storefile>")
            Environment.Exit(2)
        End If
        StorePath = Path.GetFullPath(args(0))
        For Each op In "items company acm master salt companygrp groupmst acmextra fifo complist".Split(" "c)
            Pulls("branchget" & op) = "branchget" & op & "Result"
        Next
        For Each op In "DS_getitems DS_getcompany DS_getmaster ESM_getacm ESM_getacmextra ESM_getgroupmst ESM_getusers ESM_getsecurity ESM_getsecuritylevel".Split(" "c)
            Pulls(op) = op & "Result"
        Next
        Dim builder = WebApplication.CreateBuilder()
        builder.Logging.SetMinimumLevel(LogLevel.Warning)
        builder.WebHost.ConfigureKestrel(Sub(k) k.Listen(IPAddress.Loopback, 8443,
            Sub(l)
                l.Protocols = HttpProtocols.Http1
                l.UseHttps(MakeCert())
            End Sub))
        Dim app = builder.Build()
        RunExtensions.Run(app, AddressOf Handle)
        System.Console.WriteLine("HeadOffice stand-in on https://127.0.0.1:8443, store " & StorePath)
        app.Run()
    End Sub

    Private Function MakeCert() As X509Certificate2
        Using key = RSA.Create(2048)
            Dim req As New CertificateRequest("CN=localhost", key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            Return req.CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddYears(5))
        End Using
    End Function

    Private Async Function Handle(ctx As HttpContext) As Task
        Dim body As String
        Using r As New StreamReader(ctx.Request.Body)
            body = Await r.ReadToEndAsync()
        End Using
        Dim status = 200
        Dim answer As String
        SyncLock Gate
            answer = Reply(ctx.Request.Path.Value, body, status)
        End SyncLock
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = If(status = 200, "application/json; charset=utf-8", "text/plain; charset=utf-8")
        Await ctx.Response.WriteAsync(answer)
    End Function

    Private Function Reply(urlPath As String, body As String, ByRef status As Integer) As String
        Dim m = PathRx.Match(urlPath)
        Dim op = If(m.Success, m.Groups(2).Value, "")
        Dim up = Array.Find(Uploads, Function(u) String.Equals(u, op, StringComparison.OrdinalIgnoreCase))
        If up Is Nothing AndAlso Not Pulls.ContainsKey(op) Then
            status = 404 : Return "Unknown operation: " & urlPath
        End If
        Dim req As JsonNode
        Try
            req = JsonNode.Parse(body)
            If req Is Nothing Then Throw New JsonException()
        Catch ex As Exception
            status = 400 : Return "Request body is not JSON"
        End Try
        Dim store As JsonObject
        Try
            Dim text = If(File.Exists(StorePath), File.ReadAllText(StorePath), "")
            store = If(text.Trim() = "", New JsonObject, JsonNode.Parse(text).AsObject())
            Return Run(If(up, op), req, store)
        Catch ex As Exception
            status = 500 : Return "Store cannot be read: " & ex.Message
        End Try
    End Function

    ' The store's records of an operation (an empty list added when it has none).
    Private Function Records(store As JsonObject, op As String) As JsonArray
        Dim key = store.Select(Function(p) p.Key).FirstOrDefault(Function(k) String.Equals(k, op, StringComparison.OrdinalIgnoreCase))
        If key Is Nothing Then key = op : store(op) = New JsonArray
        Return store(key).AsArray()
    End Function

    Private Function Run(op As String, req As JsonNode, store As JsonObject) As String
        Dim res As New JsonArray
        Dim rows = Records(store, If(op = "downloadinternalIO" OrElse op = "deleteinternalIO", "uploadinternalIO", op))
        Select Case op
            Case "uploadinternalIO", "createloi", "createstndrecon", "createunitmaster"
                Dim posted = If(TypeOf req Is JsonArray, req.AsArray().ToList(), New List(Of JsonNode) From {req})
                For Each r In posted
                    rows.Add(r?.DeepClone())
                Next
                Save(store)
                If op = "createunitmaster" Then Return req.ToJsonString(Opts)
                Return New JsonObject From {{"Serials", posted.Count.ToString()}}.ToJsonString(Opts)
            Case "downloadinternalIO"
                For Each r In rows.Where(Function(x) Text(x, "ReceiverUnit") = Text(req, "lBranchCode"))
                    Dim o As New JsonObject
                    For Each f In {"SenderUnit", "OrderNo", "Odt", "Barcode", "OrdQty", "Mrp", "Rate"}
                        o(f) = r(f)?.DeepClone()
                    Next
                    res.Add(o)
                Next
            Case "deleteinternalIO"
                Dim gone = rows.Where(Function(x) Text(x, "ReceiverUnit") = Text(req, "lBranchCode") AndAlso Text(x, "OrderNo") = Text(req, "lOrdno")).ToList()
                For Each r In gone
                    rows.Remove(r)
                Next
                Save(store)
                Return New JsonObject From {{"Serials", gone.Count.ToString()}}.ToJsonString(Opts)
            Case Else
                Dim since = ToDate(Text(req, "lDate"))
                Dim slcd = Text(req, "lSlcd")
                For Each r In rows
                    Dim upd = ToDate(Text(r, "Updated_at"))
                    If since.HasValue AndAlso upd.HasValue AndAlso upd.Value < since.Value Then Continue For
                    If slcd <> "" AndAlso Text(r, "Slcd") <> slcd Then Continue For
                    res.Add(r?.DeepClone())
                Next
                op = Pulls(op)
                Return New JsonObject From {{op, res}}.ToJsonString(Opts)
        End Select
        Return New JsonObject From {{op & "Result", res}}.ToJsonString(Opts)
    End Function

    Private Sub Save(store As JsonObject)
        File.WriteAllText(StorePath, store.ToJsonString(New JsonSerializerOptions(Opts) With {.WriteIndented = True}))
    End Sub

    ' A field of a JSON object as text ("" when absent or not an object).
    Private Function Text(node As JsonNode, name As String) As String
        Dim v = If(TypeOf node Is JsonObject, node(name), Nothing)
        If v Is Nothing Then Return ""
        If v.GetValueKind() = JsonValueKind.String Then Return v.GetValue(Of String)()
        Return v.ToJsonString()
    End Function

    ' Dates as VB writes them (month first, or dd-MMM-yyyy) or as ISO text; Nothing when none.
    Private Function ToDate(s As String) As Date?
        Dim d As Date
        If Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, d) Then Return d
        Return Nothing
    End Function
End Module
