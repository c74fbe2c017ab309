Imports System.Globalization

Public Interface ICustomerDisplay
    Event DisplayError As EventHandler(Of DisplayErrorEventArgs)
    Event StateChanged As EventHandler(Of DisplayStateChangedEventArgs)

    ReadOnly Property IsConnected As Boolean
    ReadOnly Property ConnectionState As DisplayConnectionState

    Function Connect() As Boolean
    Sub Disconnect()
    Sub Clear()
    Sub ShowIdle()
    Sub ShowItem(itemName As String, quantity As Decimal, unitPrice As Decimal, lineTotal As Decimal)
    Sub ShowSubtotal(amount As Decimal)
    Sub ShowDiscount(amount As Decimal)
    Sub ShowTax(amount As Decimal)
    Sub ShowTotal(amount As Decimal)
    Sub ShowPayment(paidAmount As Decimal, changeAmount As Decimal)
    Sub ShowMessage(line1 As String, line2 As String)
    Sub ShowLines(lines As String())
End Interface

''' <summary>
''' Displays that can show a sale line together with the bill total in one frame.
''' </summary>
Public Interface ICustomerDisplaySaleFrames
    ''' <summary>
    ''' Fills one frame with the item and its line total on the first line and the running bill
    ''' total on the second.
    ''' </summary>
    Sub ShowSaleItem(itemName As String, quantity As Decimal, unitPrice As Decimal, lineTotal As Decimal, billTotal As Decimal)
End Interface

''' <summary>
''' Keeps the connection state and turns each Show call into the lines of one frame. A derived
''' display only opens, closes and writes its device; a failure to do so ends in ErrorState with
''' a DisplayError.
''' </summary>
Public MustInherit Class CustomerDisplayBase
    Implements ICustomerDisplay, ICustomerDisplaySaleFrames, IDisposable

    ''' <summary>
    ''' Starts Disconnected and changes only through SetState, which raises StateChanged.
    ''' </summary>
    Private _state As DisplayConnectionState = DisplayConnectionState.Disconnected

    Public Event DisplayError As EventHandler(Of DisplayErrorEventArgs) Implements ICustomerDisplay.DisplayError
    Public Event StateChanged As EventHandler(Of DisplayStateChangedEventArgs) Implements ICustomerDisplay.StateChanged

    Protected Sub New(settings As CustomerDisplaySettings)
        Me.Settings = settings
        ' A culture this machine doesn't know falls back to invariant formatting, so FormatAmount
        ' never sees Nothing.
        Culture = If(settings.FindCulture(), CultureInfo.InvariantCulture)
    End Sub

    Protected ReadOnly Property Settings As CustomerDisplaySettings

    ''' <summary>
    ''' The culture of the settings, or the invariant one where this machine doesn't know it.
    ''' </summary>
    Protected ReadOnly Property Culture As CultureInfo

    Protected ReadOnly Property IsRightToLeft As Boolean
        Get
            ' Compared case-insensitively against the enum name. Any other text, unknown names
            ' included, lays lines out left to right.
            Return String.Equals(Settings.Direction, DisplayTextDirection.RightToLeft.ToString(), StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>
    ''' The characters of a line, or 0 where lines are not fitted (a screen or a page).
    ''' </summary>
    Protected Overridable ReadOnly Property LineWidth As Integer
        Get
            ' Derived displays that don't fit lines override this to return 0. EnsureDefaults
            ' keeps the setting positive for settings loaded through the store.
            Return Settings.CharactersPerLine
        End Get
    End Property

    Public ReadOnly Property ConnectionState As DisplayConnectionState Implements ICustomerDisplay.ConnectionState
        Get
            Return _state
        End Get
    End Property

    Public ReadOnly Property IsConnected As Boolean Implements ICustomerDisplay.IsConnected
        Get
            Return _state = DisplayConnectionState.Connected
        End Get
    End Property

    ''' <summary>
    ''' Throws on failure; Connect turns the exception into ErrorState and a DisplayError.
    ''' </summary>
    Protected MustOverride Sub OpenDevice()
    Protected MustOverride Sub CloseDevice()
    ''' <summary>
    ''' Writes one frame; no lines clears the display.
    ''' </summary>
    Protected MustOverride Sub WriteLines(lines As String())

    ''' <summary>
    ''' Raises StateChanged only if the display wasn't already Retrying.
    ''' </summary>
    Public Sub MarkRetrying()
        SetState(DisplayConnectionState.Retrying)
    End Sub

    ''' <summary>
    ''' Never throws. Success goes Connecting then Connected; failure goes Connecting then
    ''' ErrorState and returns False. Release runs before Fail, so a half-opened device is closed
    ''' before DisplayError handlers run.
    ''' </summary>
    Public Function Connect() As Boolean Implements ICustomerDisplay.Connect
        SetState(DisplayConnectionState.Connecting)
        Try
            OpenDevice()
            SetState(DisplayConnectionState.Connected)
            Return True
        Catch ex As Exception
            Release()
            Fail("Customer display connection failed.", ex)
            Return False
        End Try
    End Function

    Public Sub Disconnect() Implements ICustomerDisplay.Disconnect
        ' Close errors are swallowed by Release, so the state always ends Disconnected.
        Release()
        SetState(DisplayConnectionState.Disconnected)
    End Sub

    Public Sub Clear() Implements ICustomerDisplay.Clear
        ' With no arguments the ParamArray is empty, so WriteLines gets zero lines, which clears
        ' the display.
        Send()
    End Sub

    Public Sub ShowIdle() Implements ICustomerDisplay.ShowIdle
        Send(Settings.Labels.IdleLine1, Settings.Labels.IdleLine2)
    End Sub

    Public Sub ShowItem(itemName As String, quantity As Decimal, unitPrice As Decimal, lineTotal As Decimal) Implements ICustomerDisplay.ShowItem
        ' "0.###" drops trailing zeros: 2 shows as "2" and 0.1234 as "0.123". At width 20 with
        ' en-US, 2 × 1.25 gives "2 x $ 1.25" (10 characters) and "$ 2.50" (6), joined by a 4-space
        ' gap.
        Send(itemName, Justify(quantity.ToString("0.###", Culture) & " x " & FormatAmount(unitPrice), FormatAmount(lineTotal)))
    End Sub

    Public Sub ShowSaleItem(itemName As String, quantity As Decimal, unitPrice As Decimal, lineTotal As Decimal, billTotal As Decimal) Implements ICustomerDisplaySaleFrames.ShowSaleItem
        Send(Justify(itemName, FormatAmount(lineTotal)), Justify(Settings.Labels.TotalCaption, FormatAmount(billTotal)))
    End Sub

    Public Sub ShowSubtotal(amount As Decimal) Implements ICustomerDisplay.ShowSubtotal
        ShowAmount(Settings.Labels.SubtotalCaption, amount)
    End Sub

    Public Sub ShowDiscount(amount As Decimal) Implements ICustomerDisplay.ShowDiscount
        ShowAmount(Settings.Labels.DiscountCaption, amount)
    End Sub

    Public Sub ShowTax(amount As Decimal) Implements ICustomerDisplay.ShowTax
        ShowAmount(Settings.Labels.TaxCaption, amount)
    End Sub

    Public Sub ShowTotal(amount As Decimal) Implements ICustomerDisplay.ShowTotal
        ShowAmount(Settings.Labels.TotalCaption, amount)
    End Sub

    Public Sub ShowPayment(paidAmount As Decimal, changeAmount As Decimal) Implements ICustomerDisplay.ShowPayment
        Send(Justify(Settings.Labels.PaidCaption, FormatAmount(paidAmount)), Justify(Settings.Labels.ChangeCaption, FormatAmount(changeAmount)))
    End Sub

    Public Sub ShowMessage(line1 As String, line2 As String) Implements ICustomerDisplay.ShowMessage
        Send(line1, line2)
    End Sub

    Public Sub ShowLines(lines As String()) Implements ICustomerDisplay.ShowLines
        Send(lines)
    End Sub

    Private Sub ShowAmount(caption As String, amount As Decimal)
        ' An empty text puts the amount at the line's end. At width 20, "$ 12.00" gets 13 leading
        ' spaces. Where lines aren't fitted, Trim leaves the value alone.
        Send(caption, Justify("", FormatAmount(amount)))
    End Sub

    Protected Function FormatAmount(amount As Decimal) As String
        ' "N" with DecimalPlaces adds the culture's group separators. In en-US with 2 places,
        ' 1234.5 becomes "1,234.50", then "$ 1,234.50".
        Dim number = amount.ToString("N" & Settings.DecimalPlaces.ToString(CultureInfo.InvariantCulture), Culture)
        Return If(String.IsNullOrWhiteSpace(Settings.CurrencySymbol), number, Settings.CurrencySymbol & " " & number)
    End Function

    ''' <summary>
    ''' Puts the text at the line's start and the value at its end, cutting the text where both
    ''' don't fit; right-to-left swaps the sides. Where lines are not fitted, a space parts them.
    ''' </summary>
    Private Function Justify(text As String, value As String) As String
        text = If(text, "")
        If LineWidth <= 0 Then Return If(IsRightToLeft, value & " " & text, text & " " & value).Trim()
        ' Room keeps the value plus one separating space. At width 20, "CHOCOLATE CHIP COOKIES"
        ' with "$ 3.50" is cut to 13 characters, giving "CHOCOLATE CHI $ 3.50".
        Dim room = Math.Max(0, LineWidth - value.Length - 1)
        If text.Length > room Then text = text.Substring(0, room)
        ' At least one space always parts text and value. So a value longer than the line gives a
        ' string past LineWidth, which Fit then cuts from its start.
        Dim gap = New String(" "c, Math.Max(1, LineWidth - text.Length - value.Length))
        Return If(IsRightToLeft, value & gap & text, text & gap & value)
    End Function

    ''' <summary>
    ''' Cuts or pads a line to the line width, aligned to the start of the text direction.
    ''' </summary>
    Private Function Fit(line As String) As String
        line = If(line, "")
        If LineWidth <= 0 Then Return line
        If line.Length > LineWidth Then line = line.Substring(0, LineWidth)
        ' Right-to-left pads on the left, so the text ends at the right edge. A Justify result
        ' that already fills the width passes through unchanged.
        Return If(IsRightToLeft, line.PadLeft(LineWidth), line.PadRight(LineWidth))
    End Function

    Private Sub Send(ParamArray lines As String())
        Try
            ' ShowLines(Nothing) arrives here as a Nothing array and is treated like Clear. Every
            ' line is fitted before writing, and any write exception becomes a DisplayError
            ' instead of escaping a Show call.
            WriteLines(If(lines, New String() {}).Select(AddressOf Fit).ToArray())
        Catch ex As Exception
            Fail("Customer display write failed.", ex)
        End Try
    End Sub

    Private Sub Fail(message As String, ex As Exception)
        ' The state is set before the event, so DisplayError handlers already see ErrorState.
        SetState(DisplayConnectionState.ErrorState)
        RaiseEvent DisplayError(Me, New DisplayErrorEventArgs(message, ex))
    End Sub

    Private Sub Release()
        Try
            CloseDevice()
        Catch ex As Exception
            ' A device that is already gone has nothing left to release.
        End Try
    End Sub

    Private Sub SetState(state As DisplayConnectionState)
        Dim previous = _state
        ' Repeated failures raise DisplayError each time but StateChanged only on the first.
        If previous = state Then Return
        _state = state
        RaiseEvent StateChanged(Me, New DisplayStateChangedEventArgs(previous, state))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Disconnect()
        GC.SuppressFinalize(Me)
    End Sub
End Class

Public NotInheritable Class CustomerDisplayFactory
    Private Sub New()
    End Sub

    Public Shared Function Create(settings As CustomerDisplaySettings) As ICustomerDisplay
        ' Unknown or blank type names come back as None from GetDisplayType, so they get
        ' NoCustomerDisplay. The three pole types share one implementation.
        Select Case settings.GetDisplayType()
            Case CustomerDisplayType.SerialPole, CustomerDisplayType.EscPos, CustomerDisplayType.NetworkTcp
                Return New PoleDisplay(settings)
            Case CustomerDisplayType.SecondScreen
                Return New SecondScreenDisplay(settings)
            Case CustomerDisplayType.OposLineDisplay
                Return New OposLineDisplay(settings)
            Case CustomerDisplayType.GenericPrinter
                Return New PrinterDisplay(settings)
            Case Else
                Return New NoCustomerDisplay(settings)
        End Select
    End Function
End Class

''' <summary>
''' CustomerDisplayType.None: there is no device, so nothing is opened or shown.
''' </summary>
Public Class NoCustomerDisplay
    Inherits CustomerDisplayBase

    ''' <summary>
    ''' Connect always succeeds here and reaches Connected, while every frame is dropped.
    ''' </summary>
    Public Sub New(settings As CustomerDisplaySettings)
        MyBase.New(settings)
    End Sub

    Protected Overrides Sub OpenDevice()
    End Sub

    Protected Overrides Sub CloseDevice()
    End Sub

    Protected Overrides Sub WriteLines(lines As String())
    End Sub
End Class
