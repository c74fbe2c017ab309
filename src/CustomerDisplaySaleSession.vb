' Tracks a single sale as a list of cloned line items plus sale-level discount, tax and payment
' amounts, and rebuilds the totals from scratch after every change. Each change goes to the
' display adapter first and then to the session's own events. Mutating calls start a sale
' implicitly through EnsureSaleStarted, so the adapter gets OnSaleStarted before any item or total
' notification. Adapter error and state events are re-raised with the session as sender. The
' adapter is disposed only when the session created it from settings.
Imports System.Collections.ObjectModel

Public Class CustomerDisplaySaleSession
    Implements IDisposable

    Private ReadOnly _adapter As CustomerDisplaySaleAdapter
    Private ReadOnly _items As New List(Of CustomerDisplaySaleItem)
    ''' <summary>
    ''' True only when the adapter was built by a settings constructor; Dispose uses it to decide
    ''' whether to dispose the adapter or just unsubscribe from it.
    ''' </summary>
    Private ReadOnly _ownsAdapter As Boolean

    ''' <summary>
    ''' Sale-level amounts are added on top of the per-item sums in CalculateTotals and are reset to
    ''' zero by ClearSaleState.
    ''' </summary>
    Private _saleDiscountAmount As Decimal
    Private _saleTaxAmount As Decimal
    Private _paidAmount As Decimal
    Private _saleActive As Boolean
    Private _disposed As Boolean

    Public Event DisplayError As EventHandler(Of DisplayErrorEventArgs)
    Public Event StateChanged As EventHandler(Of DisplayStateChangedEventArgs)
    Public Event ItemAdded As EventHandler(Of CustomerDisplaySaleItemEventArgs)
    Public Event ItemRemoved As EventHandler(Of CustomerDisplaySaleItemEventArgs)
    Public Event TotalsChanged As EventHandler(Of CustomerDisplaySaleTotalsChangedEventArgs)

    Public Sub New(settings As CustomerDisplaySettings)
        Me.New(settings, New CustomerDisplaySaleAdapterOptions())
    End Sub

    Public Sub New(settings As CustomerDisplaySettings, options As CustomerDisplaySaleAdapterOptions)
        Me.New(New CustomerDisplaySaleAdapter(settings, options), True)
    End Sub

    Public Sub New(adapter As CustomerDisplaySaleAdapter)
        Me.New(adapter, False)
    End Sub

    ''' <summary>
    ''' All public constructors route here, so the adapter subscriptions made here are exactly the
    ''' ones that Dispose removes.
    ''' </summary>
    Private Sub New(adapter As CustomerDisplaySaleAdapter, ownsAdapter As Boolean)
        If adapter Is Nothing Then
            Throw New ArgumentNullException(NameOf(adapter))
        End If

        _adapter = adapter
        _ownsAdapter = ownsAdapter
        AddHandler _adapter.DisplayError, AddressOf AdapterDisplayError
        AddHandler _adapter.StateChanged, AddressOf AdapterStateChanged
    End Sub

    Public ReadOnly Property Adapter As CustomerDisplaySaleAdapter
        Get
            Return _adapter
        End Get
    End Property

    Public ReadOnly Property Items As ReadOnlyCollection(Of CustomerDisplaySaleItem)
        Get
            ' The wrapper is read-only, but the items are the session's own clones, so changing an
            ' item's properties through it changes the next computed totals without raising any
            ' event.
            Return _items.AsReadOnly()
        End Get
    End Property

    Public ReadOnly Property CurrentTotals As CustomerDisplaySaleTotals
        Get
            ' Recomputed on every read, so each call returns a new totals object.
            Return CalculateTotals()
        End Get
    End Property

    Public ReadOnly Property IsSaleActive As Boolean
        Get
            Return _saleActive
        End Get
    End Property

    Public ReadOnly Property ItemCount As Integer
        Get
            Return _items.Count
        End Get
    End Property

    Public Sub BeginSale()
        BeginSale(True)
    End Sub

    Public Function StartDisplay() As Boolean
        ThrowIfDisposed()
        Return _adapter.Start()
    End Function

    Public Sub StopDisplay()
        ThrowIfDisposed()
        ' The sale is marked inactive without clearing items or telling the adapter it was
        ' cancelled, so the next mutating call sends OnSaleStarted again while keeping the old
        ' items.
        _adapter.Stop()
        _saleActive = False
    End Sub

    Public Sub BeginSale(clearExistingItems As Boolean)
        ThrowIfDisposed()

        ' With False, the existing items and amounts are kept; OnSaleStarted is sent even if a
        ' sale is already active, unlike in EnsureSaleStarted.
        If clearExistingItems Then
            ClearSaleState()
        End If

        _saleActive = True
        _adapter.OnSaleStarted()
        RaiseTotalsChanged(CalculateTotals())
    End Sub

    Public Function AddItem(itemName As String,
                            quantity As Decimal,
                            unitPrice As Decimal) As CustomerDisplaySaleItem
        Return AddItem(New CustomerDisplaySaleItem(itemName, quantity, unitPrice))
    End Function

    Public Function AddItem(itemName As String,
                            quantity As Decimal,
                            unitPrice As Decimal,
                            lineTotal As Decimal) As CustomerDisplaySaleItem
        ' Delegates with zero item discount and tax.
        Return AddItem(itemName, quantity, unitPrice, 0D, 0D, lineTotal)
    End Function

    Public Function AddItem(itemName As String,
                            quantity As Decimal,
                            unitPrice As Decimal,
                            discountAmount As Decimal,
                            taxAmount As Decimal,
                            lineTotal As Decimal) As CustomerDisplaySaleItem
        Dim item As New CustomerDisplaySaleItem(itemName, quantity, unitPrice, lineTotal)
        item.DiscountAmount = discountAmount
        item.TaxAmount = taxAmount
        Return AddItem(item)
    End Function

    Public Function AddItem(item As CustomerDisplaySaleItem) As CustomerDisplaySaleItem
        ThrowIfDisposed()
        If item Is Nothing Then Throw New ArgumentNullException(NameOf(item))

        EnsureSaleStarted()

        ' The caller's object is copied, so their later edits don't reach the sale; the returned
        ' object is the stored copy.
        Dim addedItem As CustomerDisplaySaleItem = CloneItem(item)
        ' A line total supplied by the caller is kept as given; otherwise the item computes its
        ' own.
        If Not addedItem.HasExplicitLineTotal Then
            addedItem.CalculateLineTotal()
        End If

        _items.Add(addedItem)
        Dim totals As CustomerDisplaySaleTotals = CalculateTotals()
        ' The adapter is notified before TotalsChanged and ItemAdded; the index Count - 1 is the
        ' new item's position because it was appended.
        _adapter.OnItemAdded(addedItem, totals)
        RaiseTotalsChanged(totals)
        RaiseEvent ItemAdded(Me, New CustomerDisplaySaleItemEventArgs(addedItem, _items.Count - 1))

        Return addedItem
    End Function

    Public Function RemoveLastItem() As Boolean
        ' On an empty list this passes -1, which RemoveItemAt rejects by returning False.
        Return RemoveItemAt(_items.Count - 1)
    End Function

    Public Function RemoveItemAt(index As Integer) As Boolean
        ThrowIfDisposed()

        ' An out-of-range index returns False before EnsureSaleStarted, so a failed removal
        ' neither throws nor starts a sale.
        If index < 0 OrElse index >= _items.Count Then
            Return False
        End If

        EnsureSaleStarted()

        ' The item is captured before removal so the event can report it together with the
        ' position it had.
        Dim removedItem As CustomerDisplaySaleItem = _items(index)
        _items.RemoveAt(index)
        Dim totals As CustomerDisplaySaleTotals = CalculateTotals()
        _adapter.OnItemRemoved(totals)
        RaiseTotalsChanged(totals)
        RaiseEvent ItemRemoved(Me, New CustomerDisplaySaleItemEventArgs(removedItem, index))

        Return True
    End Function

    Public Function RemoveItemByItemCode(itemCode As String) As Boolean
        If String.IsNullOrWhiteSpace(itemCode) Then
            Return False
        End If

        ' Only the first match, compared ordinally ignoring case, is removed; duplicates further
        ' down the list stay.
        Return RemoveFirstMatching(Function(item) String.Equals(item.ItemCode, itemCode, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Function RemoveItemByBarcode(barcode As String) As Boolean
        If String.IsNullOrWhiteSpace(barcode) Then
            Return False
        End If

        Return RemoveFirstMatching(Function(item) String.Equals(item.Barcode, barcode, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Function RemoveItemByName(itemName As String) As Boolean
        If String.IsNullOrWhiteSpace(itemName) Then
            Return False
        End If

        Return RemoveFirstMatching(Function(item) String.Equals(item.ItemName, itemName, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Sub SetSaleDiscount(discountAmount As Decimal)
        ThrowIfDisposed()
        EnsureSaleStarted()
        ' The value replaces any earlier sale discount rather than adding to it, and no range is
        ' checked.
        _saleDiscountAmount = discountAmount
        PushTotalsToDisplay()
    End Sub

    Public Sub SetSaleTax(taxAmount As Decimal)
        ThrowIfDisposed()
        EnsureSaleStarted()
        _saleTaxAmount = taxAmount
        PushTotalsToDisplay()
    End Sub

    Public Sub SetPayment(paidAmount As Decimal)
        ThrowIfDisposed()
        EnsureSaleStarted()
        _paidAmount = paidAmount

        Dim totals As CustomerDisplaySaleTotals = CalculateTotals()
        ' Payment changes use OnPaymentChanged, not OnTotalsChanged, so the adapter can tell them
        ' apart.
        _adapter.OnPaymentChanged(totals)
        RaiseTotalsChanged(totals)
    End Sub

    Public Sub RefreshTotals()
        ThrowIfDisposed()
        EnsureSaleStarted()
        PushTotalsToDisplay()
    End Sub

    Public Sub CompleteSale()
        CompleteSale(True)
    End Sub

    Public Sub CompleteSale(clearSaleStateAfterComplete As Boolean)
        ThrowIfDisposed()
        EnsureSaleStarted()

        ' The adapter is told before the state is cleared. With False, the items stay, and the
        ' next mutating call restarts a sale that still holds them.
        _adapter.OnSaleCompleted()
        If clearSaleStateAfterComplete Then
            ClearSaleState()
            RaiseTotalsChanged(CalculateTotals())
        End If
        _saleActive = False
    End Sub

    Public Sub CancelSale()
        ThrowIfDisposed()
        ' The adapter only hears of a cancellation for an active sale, but the state is cleared in
        ' either case.
        If _saleActive Then
            _adapter.OnSaleCancelled()
        End If

        ClearSaleState()
        _saleActive = False
        RaiseTotalsChanged(CalculateTotals())
    End Sub

    Public Sub Clear()
        ThrowIfDisposed()
        ' Clear empties the sale without changing _saleActive or notifying the adapter; only
        ' TotalsChanged is raised.
        ClearSaleState()
        RaiseTotalsChanged(CalculateTotals())
    End Sub

    Private Function RemoveFirstMatching(match As Predicate(Of CustomerDisplaySaleItem)) As Boolean
        ThrowIfDisposed()

        Dim index As Integer = _items.FindIndex(match)
        If index < 0 Then
            Return False
        End If

        Return RemoveItemAt(index)
    End Function

    ''' <summary>
    ''' Lets item and amount calls be made without an explicit BeginSale; the adapter is told at
    ''' most once per active period.
    ''' </summary>
    Private Sub EnsureSaleStarted()
        If Not _saleActive Then
            _saleActive = True
            _adapter.OnSaleStarted()
        End If
    End Sub

    Private Function PushTotalsToDisplay() As CustomerDisplaySaleTotals
        Dim totals As CustomerDisplaySaleTotals = CalculateTotals()
        _adapter.OnTotalsChanged(totals)
        RaiseTotalsChanged(totals)
        Return totals
    End Function

    ''' <summary>
    ''' Each line total is treated as net of discount and including tax, so the subtotal adds the
    ''' discount back and removes the tax. Example: a line of 10.00 with discount 1.00 and tax 0.80
    ''' adds 10.20 to the subtotal; with a sale discount of 0.50, the discount is 1.50 and the total
    ''' is 10.20 - 1.50 + 0.80 = 9.50.
    ''' </summary>
    Private Function CalculateTotals() As CustomerDisplaySaleTotals
        Dim totals As New CustomerDisplaySaleTotals()

        For Each item As CustomerDisplaySaleItem In _items
            Dim lineTotal As Decimal = item.GetEffectiveLineTotal()
            totals.Subtotal += (lineTotal + item.DiscountAmount) - item.TaxAmount
            totals.DiscountAmount += item.DiscountAmount
            totals.TaxAmount += item.TaxAmount
        Next

        totals.DiscountAmount += _saleDiscountAmount
        totals.TaxAmount += _saleTaxAmount
        totals.PaidAmount = _paidAmount
        totals.CalculateTotal()

        Return totals
    End Function

    Private Sub ClearSaleState()
        _items.Clear()
        _saleDiscountAmount = 0D
        _saleTaxAmount = 0D
        _paidAmount = 0D
    End Sub

    Private Sub RaiseTotalsChanged(totals As CustomerDisplaySaleTotals)
        RaiseEvent TotalsChanged(Me, New CustomerDisplaySaleTotalsChangedEventArgs(totals))
    End Sub

    Private Shared Function CloneItem(item As CustomerDisplaySaleItem) As CustomerDisplaySaleItem
        Dim clone As New CustomerDisplaySaleItem() With {
            .ItemCode = item.ItemCode,
            .Barcode = item.Barcode,
            .ItemName = item.ItemName,
            .Quantity = item.Quantity,
            .UnitPrice = item.UnitPrice,
            .DiscountAmount = item.DiscountAmount,
            .TaxAmount = item.TaxAmount
        }
        ' Copies both the line total and whether it was explicit, so AddItem keeps a
        ' caller-supplied total instead of recalculating it.
        clone.SetLineTotalState(item.LineTotal, item.HasExplicitLineTotal)
        Return clone
    End Function

    Private Sub ThrowIfDisposed()
        If _disposed Then
            Throw New ObjectDisposedException(GetType(CustomerDisplaySaleSession).FullName)
        End If
    End Sub

    Private Sub AdapterDisplayError(sender As Object, e As DisplayErrorEventArgs)
        RaiseEvent DisplayError(Me, e)
    End Sub

    Private Sub AdapterStateChanged(sender As Object, e As DisplayStateChangedEventArgs)
        RaiseEvent StateChanged(Me, e)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Both branches unsubscribe from the adapter, but only an owned adapter is disposed. When
    ''' disposing is False, only the flag is set.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _disposed Then
            If disposing AndAlso _ownsAdapter Then
                RemoveHandler _adapter.DisplayError, AddressOf AdapterDisplayError
                RemoveHandler _adapter.StateChanged, AddressOf AdapterStateChanged
                _adapter.Dispose()
            ElseIf disposing Then
                RemoveHandler _adapter.DisplayError, AddressOf AdapterDisplayError
                RemoveHandler _adapter.StateChanged, AddressOf AdapterStateChanged
            End If
            _disposed = True
        End If
    End Sub

End Class

''' <summary>
''' Carries the affected item and its list position: the new position for an add, the former
''' position for a removal.
''' </summary>
Public Class CustomerDisplaySaleItemEventArgs
    Inherits EventArgs

    Public Sub New(item As CustomerDisplaySaleItem, index As Integer)
        _Item = item
        _Index = index
    End Sub

    Public ReadOnly Property Item As CustomerDisplaySaleItem
    Public ReadOnly Property Index As Integer

End Class

Public Class CustomerDisplaySaleTotalsChangedEventArgs
    Inherits EventArgs

    Public Sub New(totals As CustomerDisplaySaleTotals)
        _Totals = totals
    End Sub

    Public ReadOnly Property Totals As CustomerDisplaySaleTotals

End Class

''' <summary>
''' Holds one computed snapshot; the session builds a fresh instance on each calculation, so
''' changing one doesn't affect the sale.
''' </summary>
Public Class CustomerDisplaySaleTotals
    Public Property Subtotal As Decimal
    Public Property DiscountAmount As Decimal
    Public Property TaxAmount As Decimal
    Public Property TotalAmount As Decimal
    Public Property PaidAmount As Decimal
    Public Property ChangeAmount As Decimal

    Public Sub CalculateTotal()
        ' Example: a subtotal of 10.20, discount of 1.50 and tax of 0.80 give 9.50; a payment of
        ' 20.00 gives a change of 10.50, and underpayment gives a negative change.
        TotalAmount = (Subtotal - DiscountAmount) + TaxAmount
        ChangeAmount = PaidAmount - TotalAmount
    End Sub
End Class
