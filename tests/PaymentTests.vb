<Collection("program")>
Public Class PaymentTests
    Private ReadOnly P As ProgramFixture
    Private Shared ReadOnly JkosFolder As String = Path.Combine(ProgramFixture.Folder, "JKOS")

    Public Sub New(ByVal poFixture As ProgramFixture)
        P = poFixture
        P.WaitForService()
    End Sub

    <Fact>
    Public Sub LinePay_PayThenRefund()
        Dim lsReply As String = ProgramFixture.Pos("LPAYPAYAMT01可樂,120,12345678,07")
        ' A successful payment replies with a 12-digit order id ending in the "07" sent as the
        ' last field, then the amount 120.
        Dim loPaid = Text.RegularExpressions.Regex.Match(lsReply, "^LPAYPAYAMT0000(\d{12}07),,,0,120,0$")
        Assert.True(loPaid.Success, lsReply)
        Dim lsOrderId As String = loPaid.Groups(1).Value
        ' The refund uses the order id taken from the payment reply.
        Assert.Equal("LPAYREFUND0000" & lsOrderId, ProgramFixture.Pos("LPAYREFUND01" & lsOrderId & ",120,07"))
    End Sub

    <Fact>
    Public Sub LinePay_AnErrorCodeBecomesItsMessage_AndAnErrorReplyWithTheServiceDown()
        Assert.Equal("LPAYREFUND1150找不到交易記錄", ProgramFixture.Pos("LPAYREFUND01NOSUCHORDER,10"))
        P.StopStandIn()
        Try
            Assert.StartsWith("LPAYPAYAMTE002", ProgramFixture.Pos("LPAYPAYAMT01可樂,120,12345678"))
        Finally
            P.StartStandIn("LOCALKEY")
        End Try
    End Sub

    Private Shared Function Notice(ByVal psTradeNo As String) As String
        Return File.ReadAllText(Path.Combine(JkosFolder, psTradeNo & ".out"))
    End Function

    <Fact>
    Public Sub Jkos_PayWritesTheNotice_RefundWritesTheRefundNotice()
        ' Now.Ticks makes the order id unique, so a notice file left from an earlier run cannot be
        ' read by mistake.
        Dim lsReply As String = ProgramFixture.Pos("JKOSPAYAMT01S01,一號店,P01,250,8000123456789,ORDPAY" & Now.Ticks)
        Dim loPaid = Text.RegularExpressions.Regex.Match(lsReply, "^JKOSPAYAMT0000(ORDPAY\d+),(JK\d+),$")
        Assert.True(loPaid.Success, lsReply)
        Dim lsNotice As String = Notice(loPaid.Groups(1).Value)
        ' The notice begins with today's date, quoted, twice.
        Assert.StartsWith("""" & Format(Now, "yyyyMMdd") & """,""" & Format(Now, "yyyyMMdd") & """,""", lsNotice)
        Assert.Contains(",""LOCALMERCHANT"",""S01"",""P01"",""P"",""" & loPaid.Groups(1).Value & """,""""," & """" & loPaid.Groups(2).Value & """,""""," & "250,250,0,""JKOPAY"",0,"""",""N""", lsNotice)

        lsReply = ProgramFixture.Pos("JKOSREFUND01S01,一號店,P01,250,INV001," & loPaid.Groups(2).Value)
        ' The refund id is 12 digits followed by the store and POS ids, S01P01.
        Dim loRefund = Text.RegularExpressions.Regex.Match(lsReply, "^JKOSREFUND0000(\d{12}S01P01),(JK\d+),$")
        Assert.True(loRefund.Success, lsReply)
        Assert.Contains(",""P01"",""R"",""INV001"",""" & loRefund.Groups(1).Value & """,""" & loPaid.Groups(2).Value & """,""RF", Notice(loRefund.Groups(1).Value))
    End Sub

    <Fact>
    Public Sub Jkos_CancelOfAPayment()
        Dim lsOrder As String = "ORDCANCEL" & Now.Ticks
        Assert.StartsWith("JKOSPAYAMT0000" & lsOrder, ProgramFixture.Pos("JKOSPAYAMT01S01,一號店,P01,80,8000123456789," & lsOrder))
        Assert.StartsWith("JKOSCANCEL0000" & lsOrder & ",JK", ProgramFixture.Pos("JKOSCANCEL01S01,一號店,P01,80,8000123456789," & lsOrder))
    End Sub

    <Fact>
    Public Sub Jkos_AWrongMerchantKeyGivesTheErrorAndNoNotice()
        Dim lsOrder As String = "ORDKEY" & Now.Ticks
        P.StartStandIn("OTHERKEY")
        Try
            Assert.Equal("JKOSPAYAMT0101Sign 驗證失敗", ProgramFixture.Pos("JKOSPAYAMT01S01,一號店,P01,80,8000123456789," & lsOrder))
        Finally
            P.StartStandIn("LOCALKEY")
        End Try
        ' A rejected signature must leave no notice file for the order.
        Assert.False(File.Exists(Path.Combine(JkosFolder, lsOrder & ".out")))
    End Sub
End Class
