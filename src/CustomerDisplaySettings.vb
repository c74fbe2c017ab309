Imports System.Globalization
Imports System.IO
Imports Newtonsoft.Json

''' <summary>
''' Settings store these names as text in DisplayType. GetDisplayType maps them back.
''' </summary>
Public Enum CustomerDisplayType
    None
    SerialPole
    EscPos
    NetworkTcp
    SecondScreen
    OposLineDisplay
    GenericPrinter
End Enum

''' <summary>
''' CustomerDisplayBase moves from Connecting to Connected or ErrorState. Retrying is entered only
''' through MarkRetrying.
''' </summary>
Public Enum DisplayConnectionState
    Disconnected
    Connecting
    Connected
    Retrying
    ErrorState
End Enum

Public Enum DisplayTextDirection
    LeftToRight
    RightToLeft
End Enum

Public Enum DisplayValidationSeverity
    Warning
    [Error]
End Enum

Public Class DisplayErrorEventArgs
    Inherits EventArgs

    Public Sub New(message As String, exception As Exception)
        _Message = message
        _Exception = exception
    End Sub

    Public ReadOnly Property Message As String
    Public ReadOnly Property Exception As Exception
End Class

Public Class DisplayStateChangedEventArgs
    Inherits EventArgs

    Public Sub New(previousState As DisplayConnectionState, currentState As DisplayConnectionState)
        _PreviousState = previousState
        _CurrentState = currentState
    End Sub

    Public ReadOnly Property PreviousState As DisplayConnectionState
    Public ReadOnly Property CurrentState As DisplayConnectionState
End Class

''' <summary>
''' The idle text and the captions that the displays' frames show.
''' </summary>
Public Class CustomerDisplayLabels
    ''' <summary>
    ''' Unlike the captions, EnsureDefaults turns only Nothing idle lines into "", so a blank idle
    ''' line stays blank.
    ''' </summary>
    Public Property IdleLine1 As String = "WELCOME"
    Public Property IdleLine2 As String = "THANK YOU"
    Public Property SubtotalCaption As String = "SUBTOTAL"
    Public Property DiscountCaption As String = "DISCOUNT"
    Public Property TaxCaption As String = "TAX"
    Public Property TotalCaption As String = "TOTAL"
    Public Property PaidCaption As String = "PAID"
    Public Property ChangeCaption As String = "CHANGE"
End Class

''' <summary>
''' The customer display configuration, saved as JSON. DisplayType and Direction hold enum names
''' as text, so a file stays readable and an unknown name can be reported by the validator.
''' </summary>
Public Class CustomerDisplaySettings
    Public Property DisplayType As String = CustomerDisplayType.None.ToString()
    Public Property Enabled As Boolean
    ''' <summary>
    ''' MarkRetrying and the reconnect setting sit beside this flag. When it is False, commands are
    ''' sent directly rather than queued.
    ''' </summary>
    Public Property UseAsyncQueue As Boolean = True
    Public Property ReconnectIntervalMs As Integer = 2000
    Public Property CultureName As String = "en-US"
    Public Property CurrencyCode As String = "USD"
    Public Property CurrencySymbol As String = "$"
    Public Property DecimalPlaces As Integer = 2
    Public Property Direction As String = DisplayTextDirection.LeftToRight.ToString()
    Public Property Labels As New CustomerDisplayLabels()
    Public Property SerialPortName As String = "COM1"
    Public Property BaudRate As Integer = 9600
    Public Property TcpHost As String = ""
    Public Property TcpPort As Integer = 9100
    ''' <summary>
    ''' An index into Screen.AllScreens, as set by the detector. 1 is the first screen after index
    ''' 0.
    ''' </summary>
    Public Property ScreenIndex As Integer = 1
    Public Property OposDeviceName As String = ""
    Public Property PrinterName As String = ""
    ''' <summary>
    ''' Used as the frame width of CustomerDisplayBase. Values of 0 or less are reset to 20 by
    ''' EnsureDefaults.
    ''' </summary>
    Public Property CharactersPerLine As Integer = 20

    Public Shared Function CreateDefault(displayType As CustomerDisplayType) As CustomerDisplaySettings
        ' Enabled is True for every type except None.
        Return New CustomerDisplaySettings() With {
            .DisplayType = displayType.ToString(),
            .Enabled = displayType <> CustomerDisplayType.None
        }
    End Function

    ''' <summary>
    ''' Blank or unknown names give None.
    ''' </summary>
    Public Function GetDisplayType() As CustomerDisplayType
        Dim value As CustomerDisplayType
        ' TryParse ignores case and also accepts numeric text, so "3" parses as NetworkTcp.
        ' IsDefined rejects a number with no named member.
        If [Enum].TryParse(DisplayType, True, value) AndAlso [Enum].IsDefined(GetType(CustomerDisplayType), value) Then Return value
        Return CustomerDisplayType.None
    End Function

    ''' <summary>
    ''' The two-line displays: the pole types, whose frames are fitted to CharactersPerLine.
    ''' </summary>
    Public Shared Function IsLineDisplay(displayType As CustomerDisplayType) As Boolean
        ' The types whose frames the editor and validator treat as fitted to CharactersPerLine.
        ' SecondScreen and GenericPrinter are not among them.
        Return displayType = CustomerDisplayType.SerialPole OrElse displayType = CustomerDisplayType.EscPos OrElse
            displayType = CustomerDisplayType.NetworkTcp OrElse displayType = CustomerDisplayType.OposLineDisplay
    End Function

    ''' <summary>
    ''' The culture that CultureName names, or Nothing where this machine doesn't know it.
    ''' </summary>
    Public Function FindCulture() As CultureInfo
        Try
            Return CultureInfo.GetCultureInfo(CultureName)
        Catch ex As CultureNotFoundException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fills what is blank or missing and leaves every valid value as it is.
    ''' </summary>
    Public Sub EnsureDefaults()
        ' A fresh instance supplies the defaults, so they stay defined only in the property
        ' initializers.
        Dim defaults As New CustomerDisplaySettings()
        If String.IsNullOrWhiteSpace(DisplayType) Then DisplayType = defaults.DisplayType
        If String.IsNullOrWhiteSpace(CultureName) Then CultureName = defaults.CultureName
        If String.IsNullOrWhiteSpace(Direction) Then Direction = defaults.Direction
        If CharactersPerLine <= 0 Then CharactersPerLine = defaults.CharactersPerLine
        ' A Nothing Labels gets a whole default object, so the caption checks below never meet
        ' Nothing.
        If Labels Is Nothing Then Labels = defaults.Labels
        If String.IsNullOrWhiteSpace(Labels.SubtotalCaption) Then Labels.SubtotalCaption = defaults.Labels.SubtotalCaption
        If String.IsNullOrWhiteSpace(Labels.DiscountCaption) Then Labels.DiscountCaption = defaults.Labels.DiscountCaption
        If String.IsNullOrWhiteSpace(Labels.TaxCaption) Then Labels.TaxCaption = defaults.Labels.TaxCaption
        If String.IsNullOrWhiteSpace(Labels.TotalCaption) Then Labels.TotalCaption = defaults.Labels.TotalCaption
        If String.IsNullOrWhiteSpace(Labels.PaidCaption) Then Labels.PaidCaption = defaults.Labels.PaidCaption
        If String.IsNullOrWhiteSpace(Labels.ChangeCaption) Then Labels.ChangeCaption = defaults.Labels.ChangeCaption
        If Labels.IdleLine1 Is Nothing Then Labels.IdleLine1 = ""
        If Labels.IdleLine2 Is Nothing Then Labels.IdleLine2 = ""
    End Sub

    Public Function Clone() As CustomerDisplaySettings
        ' Copies every public read/write property through Newtonsoft.Json, giving an independent
        ' Labels object as well.
        Return JsonConvert.DeserializeObject(Of CustomerDisplaySettings)(JsonConvert.SerializeObject(Me))
    End Function
End Class

Public NotInheritable Class CustomerDisplaySettingsStore
    Private Sub New()
    End Sub

    ''' <summary>
    ''' A missing or malformed file throws with a message the dialog can show.
    ''' </summary>
    Public Shared Function Load(path As String) As CustomerDisplaySettings
        If Not File.Exists(path) Then
            Throw New FileNotFoundException("The customer display settings file was not found: " & path, path)
        End If

        Dim settings As CustomerDisplaySettings
        Try
            ' Newtonsoft's reader and serialization errors derive from JsonException. A property
            ' missing from the file keeps its initializer value, because the object is built with
            ' New.
            settings = JsonConvert.DeserializeObject(Of CustomerDisplaySettings)(File.ReadAllText(path))
        Catch ex As JsonException
            Throw New InvalidDataException("The customer display settings file " & path & " is not valid: " & ex.Message, ex)
        End Try
        ' Empty text or a JSON null literal deserializes to Nothing instead of throwing.
        If settings Is Nothing Then
            Throw New InvalidDataException("The customer display settings file " & path & " is empty.")
        End If

        ' Fills what the file explicitly set to null or blank, which the initializers can't cover.
        settings.EnsureDefaults()
        Return settings
    End Function

    ''' <summary>
    ''' A missing file gives the defaults of displayType, written to path.
    ''' </summary>
    Public Shared Function LoadOrCreate(path As String, displayType As CustomerDisplayType) As CustomerDisplaySettings
        ' An existing file goes through Load and its exceptions. Only a missing file is created.
        If File.Exists(path) Then Return Load(path)
        Dim settings = CustomerDisplaySettings.CreateDefault(displayType)
        Save(path, settings)
        Return settings
    End Function

    Public Shared Sub Save(path As String, settings As CustomerDisplaySettings)
        ' GetFullPath gives a bare file name a folder. CreateDirectory does nothing when the
        ' folder exists.
        Dim folder = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(path))
        Directory.CreateDirectory(folder)
        File.WriteAllText(path, JsonConvert.SerializeObject(settings, Formatting.Indented))
    End Sub
End Class

Public Class DisplayValidationResult
    Public Sub New(fieldName As String, message As String, severity As DisplayValidationSeverity)
        _FieldName = fieldName
        _Message = message
        _Severity = severity
    End Sub

    Public ReadOnly Property FieldName As String
    Public ReadOnly Property Message As String
    Public ReadOnly Property Severity As DisplayValidationSeverity
End Class

Public NotInheritable Class CustomerDisplaySettingsValidator
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Errors stop the chosen type from working, and only that type's connection fields are
    ''' checked. Warnings are for what only looks wrong or that the display works around.
    ''' </summary>
    Public Shared Function Validate(settings As CustomerDisplaySettings) As List(Of DisplayValidationResult)
        Dim results As New List(Of DisplayValidationResult)
        ' Both helpers add to the same list, so errors and warnings come back in the order
        ' checked.
        Dim fail = Sub(field As String, message As String) results.Add(New DisplayValidationResult(field, message, DisplayValidationSeverity.Error))
        Dim warn = Sub(field As String, message As String) results.Add(New DisplayValidationResult(field, message, DisplayValidationSeverity.Warning))

        If settings Is Nothing Then
            fail("Settings", "No customer display settings were given.")
            Return results
        End If

        Dim displayType = settings.GetDisplayType()
        ' A blank name or "None" means no display and passes. Any other text GetDisplayType
        ' couldn't map, such as "Pole", is an error.
        If displayType = CustomerDisplayType.None AndAlso Not String.IsNullOrWhiteSpace(settings.DisplayType) AndAlso
            Not String.Equals(settings.DisplayType, CustomerDisplayType.None.ToString(), StringComparison.OrdinalIgnoreCase) Then
            fail("DisplayType", "The display type '" & settings.DisplayType & "' is unknown.")
        End If

        ' SecondScreen, GenericPrinter and None have no connection fields checked.
        Select Case displayType
            Case CustomerDisplayType.SerialPole, CustomerDisplayType.EscPos
                If String.IsNullOrWhiteSpace(settings.SerialPortName) Then fail("SerialPortName", "Choose the serial port of the pole display.")
                If settings.BaudRate <= 0 Then fail("BaudRate", "The baud rate must be greater than 0.")
            Case CustomerDisplayType.NetworkTcp
                If String.IsNullOrWhiteSpace(settings.TcpHost) Then fail("TcpHost", "Enter the host name or address of the network display.")
                If settings.TcpPort < 1 OrElse settings.TcpPort > 65535 Then fail("TcpPort", "The TCP port must be between 1 and 65535.")
            Case CustomerDisplayType.OposLineDisplay
                If String.IsNullOrWhiteSpace(settings.OposDeviceName) Then fail("OposDeviceName", "Enter the OPOS logical device name.")
        End Select

        Dim direction As DisplayTextDirection
        ' Matching ignores case, so "righttoleft" passes and "rtl" fails. A Nothing Direction
        ' fails TryParse and is reported too.
        If Not [Enum].TryParse(settings.Direction, True, direction) OrElse Not [Enum].IsDefined(GetType(DisplayTextDirection), direction) Then
            fail("Direction", "The text direction '" & settings.Direction & "' is unknown.")
        End If
        If settings.DecimalPlaces < 0 Then fail("DecimalPlaces", "Decimal places cannot be negative.")
        If settings.ReconnectIntervalMs < 0 Then fail("ReconnectIntervalMs", "The reconnect interval cannot be negative.")

        ' A blank culture name draws no warning here.
        If Not String.IsNullOrWhiteSpace(settings.CultureName) AndAlso settings.FindCulture() Is Nothing Then
            warn("CultureName", "This machine doesn't know the culture '" & settings.CultureName & "'; amounts use the invariant culture.")
        End If
        If String.IsNullOrWhiteSpace(settings.CurrencySymbol) Then warn("CurrencySymbol", "The currency symbol is blank; amounts show without it.")
        ' Only fitted displays cut idle lines. With 20 characters per line, a 21-character idle
        ' line is warned about.
        If CustomerDisplaySettings.IsLineDisplay(displayType) AndAlso settings.Labels IsNot Nothing Then
            For Each idle In {settings.Labels.IdleLine1, settings.Labels.IdleLine2}
                If idle IsNot Nothing AndAlso idle.Length > settings.CharactersPerLine Then
                    warn("Labels", "The idle line '" & idle & "' is longer than " & settings.CharactersPerLine & " characters and is cut.")
                End If
            Next
        End If

        Return results
    End Function
End Class
