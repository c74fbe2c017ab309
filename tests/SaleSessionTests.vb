''' <summary>
''' Drives a sale session against a PoleListener on loopback. It checks both the totals the session
''' reports and the bytes the fake pole receives, waiting on the listener for the last caption each
''' test expects.
''' </summary>
Public Class SaleSessionTests
    <Fact>
    Public Sub SaleReachesTheDisplayWithItsTotals()
        Using listener As New PoleListener(), session As New CustomerDisplaySaleSession(listener.Settings())
            Dim totals As CustomerDisplaySaleTotals = Nothing
            AddHandler session.TotalsChanged, Sub(sender, e) totals = e.Totals
            Assert.True(session.StartDisplay())
            session.BeginSale()
            ' Priced by the item: 2 × 1.50 − 0.50 + 0.20.
            session.AddItem(New CustomerDisplaySaleItem("TEA", 2D, 1.5D) With {.DiscountAmount = 0.5D, .TaxAmount = 0.2D})
            session.AddItem("CAKE", 1D, 5D, 4.5D)
            ' TEA 2.70 plus CAKE 4.50 makes 7.20. The 0.50 sale discount leaves 6.70, and 0.35 tax
            ' brings it to 7.05; paying 10 leaves 2.95 change.
            session.SetSaleDiscount(0.5D)
            session.SetSaleTax(0.35D)
            session.SetPayment(10D)

            Assert.Equal(2.7D, session.Items(0).LineTotal)
            Assert.Equal(7.05D, totals.TotalAmount)
            Assert.Equal(2.95D, totals.ChangeAmount)
            Dim shown = Encoding.ASCII.GetString(listener.WaitFor("CHANGE"))
            ' Each display line is padded to 20 characters and lines arrive back to back, so
            ' "CAKE", ten spaces and "$ 4.50" run straight into the next line.
            Assert.Contains("CAKE          $ 4.50TOTAL         $ 7.20", shown)
            Assert.Contains("$ 7.05", shown)
            Assert.Contains("PAID         $ 10.00CHANGE        $ 2.95", shown)
        End Using
    End Sub

    <Fact>
    Public Sub ItemsAreRemovedByIndexLastCodeBarcodeAndNameAndCancelGoesIdle()
        Using listener As New PoleListener(), session As New CustomerDisplaySaleSession(listener.Settings())
            Assert.True(session.StartDisplay())
            For Each code In {"A", "B", "C", "D", "E"}
                session.AddItem(New CustomerDisplaySaleItem("Item " & code, 1D, 1D) With {.ItemCode = code, .Barcode = "BAR" & code})
            Next
            ' Five items fill indexes 0 to 4, so index 5 removes nothing.
            Assert.False(session.RemoveItemAt(5))
            Assert.True(session.RemoveItemAt(0))
            Assert.True(session.RemoveLastItem())
            ' The lowercase "b" and "barc" are expected to match B and BARC, so item code and
            ' barcode lookups ignore case.
            Assert.True(session.RemoveItemByItemCode("b"))
            Assert.True(session.RemoveItemByBarcode("barc"))
            ' Item A already went with index 0 and E with the last item, so the name lookup finds
            ' nothing and only D remains.
            Assert.False(session.RemoveItemByName("Item A"))
            Assert.Equal({"Item D"}, session.Items.Select(Function(item) item.ItemName))
            Assert.Equal(1D, session.CurrentTotals.TotalAmount)

            session.CancelSale()
            Assert.False(session.IsSaleActive)
            Assert.Equal(0, session.ItemCount)
            Dim shown = listener.WaitFor("THANK YOU")
            ' The idle frame is the last 42 bytes: two control bytes, then two 20-character lines.
            Assert.Equal(Frame("WELCOME".PadRight(20), "THANK YOU".PadRight(20)), shown.Skip(shown.Length - 42))
        End Using
    End Sub
End Class
