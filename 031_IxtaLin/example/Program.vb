''' <summary>
''' A POS till in a few lines: a credit/debit purchase through clsIxtaLin, then the reply read back
''' from its properties, the last transaction and the queued gift cards of the register.
''' Usage: IxtaLinExample [host] [port] [amount in cents]
''' </summary>
Module Program
    Sub Main(ByVal args As String())
        Dim host As String = If(args.Length > 0, args(0), "127.0.0.1")
        Dim port As Integer = If(args.Length > 1, CInt(args(1)), 32000)
        Dim amount As Integer = If(args.Length > 2, CInt(args(2)), 1250)
        Dim posTransId As Integer = CInt(DateTime.Now.Ticks Mod 100000000)

        Dim pos As New clsIxtaLin(host, port)
        pos.Initialize()
        pos.CRDBPurchase("1", "1", "1", posTransId, amount)
        Console.WriteLine("Purchase {0}: code {1}, message {2}, PAYLinq id {3}, card {4}",
                          posTransId, pos.TransRespCode, pos.TransVerbiage, pos.PAYLinqTransId, pos.TransCardNo)

        Console.WriteLine("Last transaction: {0}", TransactionServices.GetLastRenvoliaTransactionForLocationRegister("1", "1"))

        Dim queued As GiftCardPurchase = GiftCardServices.QueryQueuedGiftCardPurchase("1", "1", host, port)
        Console.WriteLine("Queued gift cards: {0}", If(queued Is Nothing, "no reply", queued.GiftCards.Count.ToString()))
    End Sub
End Module
