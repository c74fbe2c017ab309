''' <summary>
''' One sale line. Without an explicit line total the line is priced by the item: quantity ×
''' unit price − discount + tax.
''' </summary>
Public Class CustomerDisplaySaleItem
    Public Sub New()
    End Sub

    Public Sub New(itemName As String, quantity As Decimal, unitPrice As Decimal)
        Me.ItemName = itemName
        Me.Quantity = quantity
        Me.UnitPrice = unitPrice
        ' HasExplicitLineTotal stays False, so later changes to the amounts are picked up by
        ' GetEffectiveLineTotal.
        CalculateLineTotal()
    End Sub

    Public Sub New(itemName As String, quantity As Decimal, unitPrice As Decimal, lineTotal As Decimal)
        Me.ItemName = itemName
        Me.Quantity = quantity
        Me.UnitPrice = unitPrice
        ' The given total is kept as is, whatever the quantity, price, discount or tax.
        SetLineTotalState(lineTotal, True)
    End Sub

    Public Property ItemCode As String
    Public Property Barcode As String
    Public Property ItemName As String
    Public Property Quantity As Decimal
    Public Property UnitPrice As Decimal
    Public Property DiscountAmount As Decimal
    Public Property TaxAmount As Decimal
    Public ReadOnly Property LineTotal As Decimal
    Public ReadOnly Property HasExplicitLineTotal As Boolean

    Public Function CalculateLineTotal() As Decimal
        ' For example, 3 × 2.00 − 0.50 + 0.33 = 5.83. This also overwrites LineTotal, even an
        ' explicit one.
        _LineTotal = Quantity * UnitPrice - DiscountAmount + TaxAmount
        Return _LineTotal
    End Function

    Public Function GetEffectiveLineTotal() As Decimal
        ' Without an explicit total this recomputes on every call, so the stored LineTotal follows
        ' the current properties.
        Return If(HasExplicitLineTotal, LineTotal, CalculateLineTotal())
    End Function

    Public Sub SetLineTotalState(lineTotal As Decimal, hasExplicit As Boolean)
        _LineTotal = lineTotal
        ' With hasExplicit False, the stored value lasts only until the next GetEffectiveLineTotal
        ' recomputes it.
        _HasExplicitLineTotal = hasExplicit
    End Sub
End Class
