' Drives one customer display device built from settings, sending each display command either
' straight on the caller's thread or through a background worker that keeps only the newest
' command. The constructor runs Configure, which builds the display and hooks its events. Start
' validates the settings, starts the worker when the async queue is on, and forces a first
' connection. Every Clear/Show call goes through Execute, which either runs SafeExecute inline or
' stores the action in a single pending slot and signals the worker. After a failure,
' _nextReconnectUtc is pushed forward so that non-forced connect attempts are throttled, and
' display events are re-raised with the manager as sender.
Imports System.Threading

Public Class CustomerDisplayManager
    Implements IDisposable

    ''' <summary>
    ''' Guards display replacement, worker creation and connect attempts, while _commandSync guards
    ''' only the pending slot, so queuing a command never waits behind a slow Connect.
    ''' </summary>
    Private ReadOnly _syncRoot As New Object()
    Private ReadOnly _commandSync As New Object()

    Private _display As ICustomerDisplay
    Private _settings As CustomerDisplaySettings
    ''' <summary>
    ''' Single-slot queue: a newer command overwrites one the worker has not yet taken, so only the
    ''' latest screen is shown, not every intermediate one.
    ''' </summary>
    Private _pendingAction As Action
    Private _workSignal As AutoResetEvent
    Private _cancelSource As CancellationTokenSource
    Private _worker As Task
    ''' <summary>
    ''' MinValue means no failed attempt is outstanding; EnsureConnected also reads it to decide
    ''' whether to mark the display as retrying.
    ''' </summary>
    Private _nextReconnectUtc As DateTime
    Private _disposed As Boolean

    Public Event ErrorOccurred As EventHandler(Of DisplayErrorEventArgs)
    Public Event StateChanged As EventHandler(Of DisplayStateChangedEventArgs)

    Public Sub New(settings As CustomerDisplaySettings)
        Configure(settings)
    End Sub

    Public ReadOnly Property Display As ICustomerDisplay
        Get
            Return _display
        End Get
    End Property

    Public ReadOnly Property Settings As CustomerDisplaySettings
        Get
            Return _settings
        End Get
    End Property

    ''' <summary>
    ''' The settings are defaulted and cloned before use, so later edits to the caller's object do
    ''' not reach the manager. The worker is stopped outside _syncRoot because StopWorker waits up
    ''' to 5 s on a worker that may itself be inside EnsureConnected holding or needing that lock.
    ''' </summary>
    Public Sub Configure(settings As CustomerDisplaySettings)
        ThrowIfDisposed()

        If settings Is Nothing Then
            settings = CustomerDisplaySettings.CreateDefault(CustomerDisplayType.SerialPole)
        End If

        settings.EnsureDefaults()
        Dim normalizedSettings As CustomerDisplaySettings = settings.Clone()

        StopWorker()
        SyncLock _syncRoot
            DisposeDisplay()
            _settings = normalizedSettings
            _display = CustomerDisplayFactory.Create(normalizedSettings)
            AddHandler _display.DisplayError, AddressOf DisplayErrorHandler
            AddHandler _display.StateChanged, AddressOf DisplayStateChangedHandler
            _nextReconnectUtc = DateTime.MinValue
        End SyncLock
    End Sub

    Public Function Start() As Boolean
        ThrowIfDisposed()

        ' Returns False silently when the display is disabled or its type is None; only
        ' error-level validation results block and raise ErrorOccurred, with their messages joined
        ' one per line, while lower severities are ignored here.
        If _settings Is Nothing OrElse Not _settings.Enabled OrElse _settings.GetDisplayType() = CustomerDisplayType.None Then
            Return False
        End If

        Dim validationResults = CustomerDisplaySettingsValidator.Validate(_settings)
        Dim errors = validationResults.Where(Function(item) item.Severity = DisplayValidationSeverity.Error).ToList()
        If errors.Count > 0 Then
            Dim errorMessage = String.Join(Environment.NewLine, errors.Select(Function(item) item.Message))
            RaiseEvent ErrorOccurred(Me, New DisplayErrorEventArgs("Customer display settings are invalid. " & errorMessage, Nothing))
            Return False
        End If

        If _settings.UseAsyncQueue Then
            StartWorker()
        End If

        ' forceConnect bypasses the reconnect throttle, so Start always tries to connect; the
        ' worker keeps running even if this returns False.
        Return EnsureConnected(forceConnect:=True)
    End Function

    ''' <summary>
    ''' The worker is stopped before Disconnect so no queued command reconnects the display
    ''' afterwards; unlike the other public members, this does not throw after disposal.
    ''' </summary>
    Public Sub StopDisplay()
        StopWorker()
        If _display IsNot Nothing Then
            _display.Disconnect()
        End If
    End Sub

    Public Sub Clear()
        Execute(Sub() _display.Clear())
    End Sub

    Public Sub ShowIdle()
        Execute(Sub() _display.ShowIdle())
    End Sub

    Public Sub ShowItem(itemName As String, quantity As Decimal, unitPrice As Decimal, lineTotal As Decimal)
        Execute(Sub() _display.ShowItem(itemName, quantity, unitPrice, lineTotal))
    End Sub

    Public Sub ShowSaleItem(itemName As String, quantity As Decimal, unitPrice As Decimal, lineTotal As Decimal, billTotal As Decimal)
        ' When the display lacks sale frames, the fallback shows the plain item line and billTotal
        ' is not shown.
        Execute(Sub()
                    Dim saleDisplay = TryCast(_display, ICustomerDisplaySaleFrames)
                    If saleDisplay IsNot Nothing Then
                        saleDisplay.ShowSaleItem(itemName, quantity, unitPrice, lineTotal, billTotal)
                    Else
                        _display.ShowItem(itemName, quantity, unitPrice, lineTotal)
                    End If
                End Sub)
    End Sub

    Public Sub ShowSubtotal(amount As Decimal)
        Execute(Sub() _display.ShowSubtotal(amount))
    End Sub

    Public Sub ShowDiscount(amount As Decimal)
        Execute(Sub() _display.ShowDiscount(amount))
    End Sub

    Public Sub ShowTax(amount As Decimal)
        Execute(Sub() _display.ShowTax(amount))
    End Sub

    Public Sub ShowTotal(amount As Decimal)
        Execute(Sub() _display.ShowTotal(amount))
    End Sub

    Public Sub ShowPayment(paidAmount As Decimal, changeAmount As Decimal)
        Execute(Sub() _display.ShowPayment(paidAmount, changeAmount))
    End Sub

    Public Sub ShowMessage(line1 As String, Optional line2 As String = "")
        Execute(Sub() _display.ShowMessage(line1, line2))
    End Sub

    Public Sub ShowLines(lines As IEnumerable(Of String))
        ' Copied to an array now, so a queued action sees a snapshot even if the caller's sequence
        ' changes later; Nothing becomes an empty array.
        Dim lineArray = If(lines, Enumerable.Empty(Of String)()).ToArray()
        Execute(Sub() _display.ShowLines(lineArray))
    End Sub

    ''' <summary>
    ''' Commands are silently dropped while there is no display or the settings are disabled or
    ''' typed None. In queue mode, a finished worker is restarted before the slot is overwritten.
    ''' Direct mode forces a connect on every call, so a disconnected display is retried each time
    ''' regardless of the throttle.
    ''' </summary>
    Private Sub Execute(action As Action)
        ThrowIfDisposed()

        If action Is Nothing OrElse _display Is Nothing OrElse _settings Is Nothing OrElse Not _settings.Enabled OrElse _settings.GetDisplayType() = CustomerDisplayType.None Then
            Return
        End If

        If _settings.UseAsyncQueue Then
            StartWorker()
            SyncLock _commandSync
                _pendingAction = action
            End SyncLock

            If _workSignal IsNot Nothing Then
                _workSignal.Set()
            End If
        Else
            SafeExecute(action, forceConnect:=True)
        End If
    End Sub

    Private Sub StartWorker()
        SyncLock _syncRoot
            ' A running worker is reused; a completed or never-started one is replaced along with
            ' a fresh cancel source and signal.
            If _worker IsNot Nothing AndAlso Not _worker.IsCompleted Then
                Return
            End If

            Dim cancelSource = New CancellationTokenSource()
            Dim signal = New AutoResetEvent(False)
            Dim token = cancelSource.Token
            _cancelSource = cancelSource
            _workSignal = signal
            _worker = Task.Factory.StartNew(Sub() ProcessQueue(token, signal), token, TaskCreationOptions.LongRunning, TaskScheduler.Default)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The fields are cleared before the wait, so a concurrent StartWorker builds a new worker
    ''' instead of reusing the stopping one. The slot is emptied so a later worker does not run a
    ''' stale command.
    ''' </summary>
    Private Sub StopWorker()
        Dim cancelSource As CancellationTokenSource
        Dim signal As AutoResetEvent
        Dim workerTask As Task

        cancelSource = _cancelSource
        signal = _workSignal
        workerTask = _worker

        _cancelSource = Nothing
        _workSignal = Nothing
        _worker = Nothing

        SyncLock _commandSync
            _pendingAction = Nothing
        End SyncLock

        If cancelSource IsNot Nothing Then
            cancelSource.Cancel()
        End If

        If signal IsNot Nothing Then
            signal.Set()
        End If

        Dim stopped = workerTask Is Nothing
        If workerTask IsNot Nothing Then
            Try
                ' Skips the wait when running inside the worker task itself, for example from an
                ' ErrorOccurred handler raised on it, which would otherwise wait on itself for the
                ' full 5 s.
                If Not Task.CurrentId.HasValue OrElse workerTask.Id <> Task.CurrentId.Value Then
                    stopped = workerTask.Wait(5000)
                End If
            Catch
                stopped = workerTask.IsCompleted
            End Try
        End If

        ' Handles are disposed at once if the worker ended within 5 s, otherwise only after it
        ' finishes, so it never waits on a disposed signal.
        If stopped Then
            DisposeWorkerResources(signal, cancelSource)
        ElseIf workerTask IsNot Nothing Then
            workerTask.ContinueWith(Sub(completedTask) DisposeWorkerResources(signal, cancelSource), CancellationToken.None, TaskContinuationOptions.ExecuteSynchronously, TaskScheduler.Default)
        End If
    End Sub

    ''' <summary>
    ''' WaitAny returns the index of the signalled handle, and 0 is the cancellation handle. The
    ''' inner loop drains the slot; on failure the action is put back unless a newer one arrived,
    ''' then the loop waits the retry delay. For example, ReconnectIntervalMs of 100 gives a 250 ms
    ''' delay.
    ''' </summary>
    Private Sub ProcessQueue(token As CancellationToken, signal As AutoResetEvent)
        Dim waitHandles = New WaitHandle() {token.WaitHandle, signal}

        Do Until token.IsCancellationRequested
            If WaitHandle.WaitAny(waitHandles) = 0 Then
                Exit Do
            End If

            If token.IsCancellationRequested Then
                Exit Do
            End If

            Do While Not token.IsCancellationRequested
                Dim action As Action = TakePendingAction()
                If action Is Nothing Then
                    Exit Do
                End If

                If Not SafeExecute(action, forceConnect:=False) Then
                    SyncLock _commandSync
                        If _pendingAction Is Nothing Then
                            _pendingAction = action
                        End If
                    End SyncLock

                    Dim retryDelay = Math.Max(250, _settings.ReconnectIntervalMs)
                    ' A timeout returns WaitTimeout, so the same action is retried; a signal
                    ' during the delay ends it early and the newest action is taken instead.
                    If WaitHandle.WaitAny(waitHandles, retryDelay) = 0 OrElse token.IsCancellationRequested Then
                        Exit Do
                    End If
                End If
            Loop
        Loop
    End Sub

    Private Function TakePendingAction() As Action
        SyncLock _commandSync
            Dim action = _pendingAction
            _pendingAction = Nothing
            Return action
        End SyncLock
    End Function

    ''' <summary>
    ''' False means the command was not shown and may be retried. An ErrorState left after the
    ''' action also schedules the next reconnect. Exceptions, including those from connecting, are
    ''' reported through ErrorOccurred and never rethrown to the caller.
    ''' </summary>
    Private Function SafeExecute(action As Action, forceConnect As Boolean) As Boolean
        Try
            If Not EnsureConnected(forceConnect) Then
                Return False
            End If

            action()

            If _display.ConnectionState = DisplayConnectionState.ErrorState Then
                _nextReconnectUtc = DateTime.UtcNow.AddMilliseconds(Math.Max(250, _settings.ReconnectIntervalMs))
                Return False
            End If

            Return True
        Catch ex As Exception
            _nextReconnectUtc = DateTime.UtcNow.AddMilliseconds(Math.Max(250, _settings.ReconnectIntervalMs))
            RaiseEvent ErrorOccurred(Me, New DisplayErrorEventArgs("Customer display command failed.", ex))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Non-forced calls return False until _nextReconnectUtc has passed. For example, a failure at
    ''' time T with an interval of 1000 ms blocks the worker's attempts until T+1000 ms. The check
    ''' is repeated inside the lock so two threads do not both connect.
    ''' </summary>
    Private Function EnsureConnected(forceConnect As Boolean) As Boolean
        If _display Is Nothing Then
            Return False
        End If

        If _display.IsConnected Then
            Return True
        End If

        If Not forceConnect AndAlso DateTime.UtcNow < _nextReconnectUtc Then
            Return False
        End If

        SyncLock _syncRoot
            If _display.IsConnected Then
                Return True
            End If

            ' A display stuck in ErrorState is disconnected first so Connect starts from a clean
            ' state.
            If _display.ConnectionState = DisplayConnectionState.ErrorState Then
                _display.Disconnect()
            End If

            Dim customerDisplay = TryCast(_display, CustomerDisplayBase)
            ' MarkRetrying is called only after an earlier failure has set a reconnect time, so
            ' the first connect is not reported as a retry.
            If customerDisplay IsNot Nothing AndAlso _nextReconnectUtc <> DateTime.MinValue Then
                customerDisplay.MarkRetrying()
            End If

            Dim connected = _display.Connect()
            If connected Then
                _nextReconnectUtc = DateTime.MinValue
            Else
                _nextReconnectUtc = DateTime.UtcNow.AddMilliseconds(Math.Max(250, _settings.ReconnectIntervalMs))
            End If

            Return connected
        End SyncLock
    End Function

    Private Shared Sub DisposeWorkerResources(signal As AutoResetEvent, cancelSource As CancellationTokenSource)
        If signal IsNot Nothing Then
            signal.Dispose()
        End If

        If cancelSource IsNot Nothing Then
            cancelSource.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Handlers are removed before disposal, so events raised while the display shuts down do not
    ''' reach the manager's subscribers.
    ''' </summary>
    Private Sub DisposeDisplay()
        If _display IsNot Nothing Then
            RemoveHandler _display.DisplayError, AddressOf DisplayErrorHandler
            RemoveHandler _display.StateChanged, AddressOf DisplayStateChangedHandler

            Dim disposableDisplay = TryCast(_display, IDisposable)
            If disposableDisplay IsNot Nothing Then
                disposableDisplay.Dispose()
            Else
                _display.Disconnect()
            End If

            _display = Nothing
        End If
    End Sub

    Private Sub DisplayErrorHandler(sender As Object, e As DisplayErrorEventArgs)
        RaiseEvent ErrorOccurred(Me, e)
    End Sub

    Private Sub DisplayStateChangedHandler(sender As Object, e As DisplayStateChangedEventArgs)
        RaiseEvent StateChanged(Me, e)
    End Sub

    Private Sub ThrowIfDisposed()
        If _disposed Then
            Throw New ObjectDisposedException(GetType(CustomerDisplayManager).FullName)
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Repeated calls do nothing. The worker is stopped before the display is disposed, so no
    ''' queued command runs on a disposed display; afterwards, Configure, Start and every Clear/Show
    ''' call throw ObjectDisposedException.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If _disposed Then
            Return
        End If

        If disposing Then
            StopWorker()
            DisposeDisplay()
        End If

        _disposed = True
    End Sub
End Class
