''' <summary>
''' Options of the sale adapter; the session only constructs it, and there is none to set yet.
''' </summary>
Public Class CustomerDisplaySaleAdapterOptions
End Class

''' <summary>
''' Turns the steps of a sale into commands for the customer display that its manager drives.
''' </summary>
Public Class CustomerDisplaySaleAdapter
    Implements IDisposable

    Private ReadOnly _manager As CustomerDisplayManager

    Public Event DisplayError As EventHandler(Of DisplayErrorEventArgs)
    Public Event StateChanged As EventHandler(Of DisplayStateChangedEventArgs)

    Public Sub New(settings As CustomerDisplaySettings, options As CustomerDisplaySaleAdapterOptions)
        _manager = New CustomerDisplayManager(settings)
        AddHandler _manager.ErrorOccurred, Sub(sender, e) RaiseEvent DisplayError(Me, e)
        AddHandler _manager.StateChanged, Sub(sender, e) RaiseEvent StateChanged(Me, e)
    End Sub

    Public Function Start() As Boolean
        Return _manager.Start()
    End Function

    Public Sub [Stop]()
        _manager.StopDisplay()
    End Sub

    Public Sub OnSaleStarted()
        _manager.Clear()
    End Sub

    Public Sub OnItemAdded(item As CustomerDisplaySaleItem, totals As CustomerDisplaySaleTotals)
        _manager.ShowSaleItem(item.ItemName, item.Quantity, item.UnitPrice, item.GetEffectiveLineTotal(), totals.TotalAmount)
    End Sub

    Public Sub OnItemRemoved(totals As CustomerDisplaySaleTotals)
        _manager.ShowTotal(totals.TotalAmount)
    End Sub

    Public Sub OnTotalsChanged(totals As CustomerDisplaySaleTotals)
        _manager.ShowTotal(totals.TotalAmount)
    End Sub

    Public Sub OnPaymentChanged(totals As CustomerDisplaySaleTotals)
        _manager.ShowPayment(totals.PaidAmount, totals.ChangeAmount)
    End Sub

    Public Sub OnSaleCompleted()
        _manager.ShowIdle()
    End Sub

    Public Sub OnSaleCancelled()
        _manager.ShowIdle()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _manager.Dispose()
    End Sub
End Class
