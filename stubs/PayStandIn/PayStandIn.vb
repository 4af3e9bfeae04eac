' Stand-in for the LINE Pay and JKOS payment APIs, which can't be reached here: a small HTTP
' server on 127.0.0.1 that answers the endpoints PayServ2 posts to from the requests it gets.
' Start: mono PayStandIn.exe <port> <JKOS merchant key>
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

Module PayStandIn
    Private msMerchantKey As String = ""
    ''' <summary>LINE Pay: order id to the amount paid and not yet refunded.</summary>
    Private ReadOnly moOrders As New Dictionary(Of String, Decimal)
    ''' <summary>JKOS: TradeNo to the payment it answered.</summary>
    Private ReadOnly moTrades As New Dictionary(Of String, JObject)
    Private miLastNo As Integer

    Sub Main(ByVal args As String())
        If args.Length > 1 Then msMerchantKey = args(1)
        Dim loListener As New HttpListener()
        loListener.Prefixes.Add("http://127.0.0.1:" & If(args.Length > 0, args(0), "3711") & "/")
        loListener.Start()
        Console.WriteLine("PayStandIn listening on " & loListener.Prefixes.First())
        Do
            Dim loContext As HttpListenerContext = loListener.GetContext()
            Dim lsBody As String = New StreamReader(loContext.Request.InputStream, Encoding.UTF8).ReadToEnd()
            Dim loReply As JObject = Answer(loContext.Request, lsBody)
            Dim lbReply As Byte() = Encoding.UTF8.GetBytes(loReply.ToString(Newtonsoft.Json.Formatting.None))
            Console.WriteLine(loContext.Request.Url.AbsolutePath & " " & lsBody & " => " & loReply.ToString(Newtonsoft.Json.Formatting.None))
            loContext.Response.ContentType = "application/json; charset=UTF-8"
            loContext.Response.OutputStream.Write(lbReply, 0, lbReply.Length)
            loContext.Response.Close()
        Loop
    End Sub

    Private Function Answer(ByVal poRequest As HttpListenerRequest, ByVal psBody As String) As JObject
        Dim lsPath As String = poRequest.Url.AbsolutePath
        Dim loData As JObject
        Try
            loData = JObject.Parse(psBody)
        Catch ex As Newtonsoft.Json.JsonException
            ' Any body that isn't JSON gets this LINE Pay style error, even on a JKOS path, where
            ' the real JKOS service would not answer in LINE Pay's form.
            Return LinePay("2012", "Invalid JSON.")
        End Try
        If lsPath.EndsWith("/oneTimeKeys/pay") Then Return LinePayPay(poRequest, loData)
        Dim loRefund As Match = Regex.Match(lsPath, "/orders/([^/]+)/refund$")
        If loRefund.Success Then Return LinePayRefund(loRefund.Groups(1).Value, loData)
        ' Only the last part of the path picks the JKOS action, so any path ending in Payment,
        ' Cancel or Refund is taken as JKOS.
        Dim lsAction As String = lsPath.Substring(lsPath.LastIndexOf("/") + 1)
        If lsAction = "Payment" OrElse lsAction = "Cancel" OrElse lsAction = "Refund" Then Return Jkos(lsAction, psBody, loData)
        ' Unknown paths still get HTTP status 200 with an error object, not a 404 as a real server
        ' would send.
        Return New JObject From {{"error", "not found: " & lsPath}}
    End Function

    Private Function LinePay(ByVal psCode As String, ByVal psMessage As String, Optional ByVal poInfo As JObject = Nothing) As JObject
        Dim loReply As New JObject From {{"returnCode", psCode}, {"returnMessage", psMessage}}
        If poInfo IsNot Nothing Then loReply("info") = poInfo
        Return loReply
    End Function

    Private Function LinePayPay(ByVal poRequest As HttpListenerRequest, ByVal poData As JObject) As JObject
        If String.IsNullOrEmpty(poRequest.Headers("X-LINE-ChannelId")) OrElse String.IsNullOrEmpty(poRequest.Headers("X-LINE-ChannelSecret")) Then
            Return LinePay("1106", "Header information error.")
        End If
        If Not Regex.IsMatch(CStr(poData("oneTimeKey")), "^[0-9]+$") Then Return LinePay("1133", "Invalid oneTimeKey.")
        Dim ldAmount As Decimal = CDec(poData("amount"))
        If ldAmount <= 0 Then Return LinePay("1183", "Payment amount must be greater than 0.")
        Dim lsOrderId As String = CStr(poData("orderId"))
        If moOrders.ContainsKey(lsOrderId) Then Return LinePay("1172", "Existing same orderId.")
        moOrders(lsOrderId) = ldAmount
        miLastNo += 1
        Return LinePay("0000", "Success.", New JObject From {
            {"orderId", lsOrderId},
            {"transactionId", 2026000000000L + miLastNo},
            {"payInfo", New JArray(New JObject From {{"method", "BALANCE"}, {"amount", poData("amount")}})}})
    End Function

    Private Function LinePayRefund(ByVal psOrderId As String, ByVal poData As JObject) As JObject
        If Not moOrders.ContainsKey(psOrderId) Then Return LinePay("1150", "Transaction record not found.")
        Dim ldAmount As Decimal = CDec(poData("refundAmount"))
        If ldAmount > moOrders(psOrderId) Then Return LinePay("1164", "Exceeds refundable amount.")
        moOrders(psOrderId) -= ldAmount
        miLastNo += 1
        Return LinePay("0000", "Success.", New JObject From {
            {"refundTransactionId", 2026000000000L + miLastNo},
            {"refundTransactionDate", DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ")}})
    End Function

    ''' <summary>Sign is SHA-256 of the fields before it, in braces, followed by the merchant key.</summary>
    Private Function Jkos(ByVal psAction As String, ByVal psBody As String, ByVal poData As JObject) As JObject
        Dim loReply As JObject = CType(poData.DeepClone(), JObject)
        loReply.Remove("Sign")
        loReply.Remove("CardToken")
        Dim liSign As Integer = psBody.LastIndexOf(",""Sign"":")
        If liSign < 0 OrElse SignOf("{" & psBody.Substring(1, liSign - 1) & "}" & msMerchantKey) <> CStr(poData("Sign")) Then
            Return JkosStatus(loReply, "101", "Sign 驗證失敗")
        End If
        Dim loTrade As JObject = Nothing
        Dim lsNow As String = Now.ToString("yyyy/MM/dd HH:mm:ss")
        Select Case psAction
            Case "Payment"
                miLastNo += 1
                loReply("TradeNo") = "JK" & Now.ToString("yyyyMMdd") & miLastNo.ToString("000000")
                loReply("TradeTime") = lsNow
                loReply("DebitAmount") = poData("TradeAmount")
                loReply("RedeemAmount") = 0
                loReply("RedeemName") = ""
                loReply("AvailableAmount") = 0
                loReply("PaymentType") = "JKOPAY"
                loReply("IsRep") = "N"
                loReply("InvoiceVehicle") = ""
                loReply("MerMemToken") = ""
                moTrades(CStr(loReply("TradeNo"))) = loReply
            Case "Cancel"
                loTrade = moTrades.Values.FirstOrDefault(Function(t) CStr(t("MerchantTradeNo")) = CStr(poData("MerchantTradeNo")))
                If loTrade Is Nothing Then Return JkosStatus(loReply, "190", "查無交易")
                moTrades.Remove(CStr(loTrade("TradeNo")))
                loReply("TradeNo") = loTrade("TradeNo")
                loReply("TradeTime") = lsNow
            Case "Refund"
                If Not moTrades.TryGetValue(CStr(poData("TradeNo")), loTrade) Then Return JkosStatus(loReply, "190", "查無交易")
                If CDec(poData("TradeAmount")) > CDec(loTrade("DebitAmount")) Then Return JkosStatus(loReply, "191", "退款金額超過可退金額")
                loTrade("DebitAmount") = CDec(loTrade("DebitAmount")) - CDec(poData("TradeAmount"))
                miLastNo += 1
                loReply("TradeTime") = loTrade("TradeTime")
                loReply("RefundTradeNo") = "RF" & Now.ToString("yyyyMMdd") & miLastNo.ToString("000000")
                loReply("RefundTradeTime") = lsNow
                loReply("DebitAmount") = poData("TradeAmount")
        End Select
        Return JkosStatus(loReply, "000", "交易成功")
    End Function

    Private Function JkosStatus(ByVal poReply As JObject, ByVal psCode As String, ByVal psDesc As String) As JObject
        poReply("StatusCode") = psCode
        poReply("StatusDesc") = psDesc
        Return poReply
    End Function

    Private Function SignOf(ByVal psText As String) As String
        Using loSha As SHA256 = SHA256.Create()
            Return String.Concat(loSha.ComputeHash(Encoding.UTF8.GetBytes(psText)).Select(Function(b) b.ToString("x2")))
        End Using
    End Function
End Module
