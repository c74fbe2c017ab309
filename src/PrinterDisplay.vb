Imports System.Drawing
Imports System.Drawing.Printing

''' <summary>
''' GenericPrinter: each frame prints as one page on the settings' printer, or on the default
''' printer where PrinterName is blank, with no dialog. Clearing prints nothing.
''' </summary>
Public Class PrinterDisplay
    Inherits CustomerDisplayBase

    Public Sub New(settings As CustomerDisplaySettings)
        MyBase.New(settings)
    End Sub

    Protected Overrides ReadOnly Property LineWidth As Integer
        Get
            Return 0
        End Get
    End Property

    Protected Overrides Sub OpenDevice()
        InstalledPrinter()
    End Sub

    ''' <summary>
    ''' A printer holds no connection between pages, so there is nothing to release.
    ''' </summary>
    Protected Overrides Sub CloseDevice()
    End Sub

    ''' <summary>
    ''' The lines start at the left margin in both directions: Mono prints text at 100/72 of its
    ''' place on the page, so right-aligned text runs off the page, and it clips away text drawn
    ''' in a layout rectangle.
    ''' </summary>
    Protected Overrides Sub WriteLines(lines As String())
        If lines.Length = 0 Then Return
        Using document As New PrintDocument(), font As New Font(FontFamily.GenericSansSerif, 14)
            document.PrinterSettings = InstalledPrinter()
            document.DocumentName = "Customer display"
            document.PrintController = New StandardPrintController()
            AddHandler document.PrintPage,
                Sub(sender, e)
                    Dim top As Single = e.MarginBounds.Top
                    For Each line In lines
                        e.Graphics.DrawString(line, font, Brushes.Black, e.MarginBounds.Left, top)
                        top += font.GetHeight(e.Graphics)
                    Next
                End Sub
            document.Print()
        End Using
    End Sub

    ''' <summary>
    ''' Throws where the printer is not installed. Mono reads the printers from CUPS only once and
    ''' drops a job that CUPS refuses without an error, so each frame looks again; reading
    ''' InstalledPrinters reloads them. Mono also throws NullReferenceException for a PrinterName
    ''' that it doesn't list, so only a listed name is set.
    ''' </summary>
    Private Function InstalledPrinter() As PrinterSettings
        Dim name = If(Settings.PrinterName, "").Trim()
        Dim listed = PrinterSettings.InstalledPrinters.Cast(Of String)().FirstOrDefault(Function(p) String.Equals(p, name, StringComparison.OrdinalIgnoreCase))
        Dim printer As New PrinterSettings()
        If listed IsNot Nothing Then printer.PrinterName = listed
        If printer.IsValid AndAlso (listed IsNot Nothing OrElse name = "") Then Return printer
        Throw New InvalidOperationException(If(name = "", "No default printer is installed.", "The printer '" & name & "' is not installed."))
    End Function
End Class
