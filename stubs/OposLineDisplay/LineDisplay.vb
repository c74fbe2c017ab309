' Stands in for the OPOS line display control (ProgID OPOS.LineDisplay): the Windows COM driver
' that a display's vendor installs, which is not to be had here. Mono's CreateObject finds this
' class by its ProgId among the assemblies in the program's folder. It holds only the members
' the customer display calls, follows the UnifiedPOS states and result codes, and writes its
' screen to standard output after each change.
Imports System.Runtime.InteropServices

''' <summary>
''' A 2 x 20 line display. Open, ClaimDevice and DeviceEnabled work only in that order; each
''' member returns its result code and leaves it in ResultCode.
''' </summary>
<ProgId("OPOS.LineDisplay")>
Public Class LineDisplay
    Private Const OposSuccess As Integer = 0
    Private Const OposClosed As Integer = 101
    Private Const OposNotClaimed As Integer = 103
    Private Const OposDisabled As Integer = 105
    Private Const OposIllegal As Integer = 106
    Private Const OposNoExist As Integer = 109
    Private Const Rows As Integer = 2
    Private Const Columns As Integer = 20

    Private ReadOnly _screen As Char()() = {New String(" "c, Columns).ToCharArray(), New String(" "c, Columns).ToCharArray()}
    Private _open As Boolean
    Private _claimed As Boolean
    Private _enabled As Boolean
    Private _resultCode As Integer

    Public ReadOnly Property ResultCode As Integer
        Get
            Return _resultCode
        End Get
    End Property

    ''' <summary>
    ''' Enabling needs a claimed device; disabling needs only an open one.
    ''' </summary>
    Public Property DeviceEnabled As Boolean
        Get
            Return _enabled
        End Get
        Set(value As Boolean)
            If Not _open Then
                Result(OposClosed)
            ElseIf value AndAlso Not _claimed Then
                Result(OposNotClaimed)
            Else
                _enabled = value
                Result(OposSuccess)
            End If
        End Set
    End Property

    ''' <summary>
    ''' There is no registry of devices here, so any name but a blank one is taken as configured.
    ''' </summary>
    Public Function Open(deviceName As String) As Integer
        If _open Then Return Result(OposIllegal)
        If String.IsNullOrWhiteSpace(deviceName) Then Return Result(OposNoExist)
        _open = True
        Return Result(OposSuccess)
    End Function

    ''' <summary>
    ''' Nobody else holds the device, so the claim succeeds at once; -1 waits forever.
    ''' </summary>
    Public Function ClaimDevice(timeout As Integer) As Integer
        If Not _open Then Return Result(OposClosed)
        If timeout < -1 Then Return Result(OposIllegal)
        _claimed = True
        Return Result(OposSuccess)
    End Function

    Public Function ReleaseDevice() As Integer
        If Not _open Then Return Result(OposClosed)
        If Not _claimed Then Return Result(OposIllegal)
        _enabled = False
        _claimed = False
        Return Result(OposSuccess)
    End Function

    ''' <summary>
    ''' Closing also disables and releases the device.
    ''' </summary>
    Public Function Close() As Integer
        If Not _open Then Return Result(OposClosed)
        _enabled = False
        _claimed = False
        _open = False
        Return Result(OposSuccess)
    End Function

    Public Function ClearText() As Integer
        If Result(Usable()) <> OposSuccess Then Return ResultCode
        For Each line In _screen
            For column = 0 To Columns - 1
                line(column) = " "c
            Next
        Next
        Show()
        Return ResultCode
    End Function

    ''' <summary>
    ''' Writes the text from the row and column on; text that doesn't fit in the row is illegal.
    ''' The attributes (normal, blink, reverse, blink reverse) don't change the picture.
    ''' </summary>
    Public Function DisplayTextAt(row As Integer, column As Integer, data As String, attribute As Integer) As Integer
        If Result(Usable()) <> OposSuccess Then Return ResultCode
        data = If(data, "")
        If row < 0 OrElse row >= Rows OrElse column < 0 OrElse column + data.Length > Columns OrElse attribute < 0 OrElse attribute > 3 Then
            Return Result(OposIllegal)
        End If
        data.CopyTo(0, _screen(row), column, data.Length)
        Show()
        Return ResultCode
    End Function

    Private Function Usable() As Integer
        If Not _open Then Return OposClosed
        If Not _claimed Then Return OposNotClaimed
        If Not _enabled Then Return OposDisabled
        Return OposSuccess
    End Function

    Private Function Result(code As Integer) As Integer
        _resultCode = code
        Return code
    End Function

    ''' <summary>
    ''' The screen as a framed picture, one row a line.
    ''' </summary>
    Private Sub Show()
        Dim border = "+" & New String("-"c, Columns) & "+"
        Console.WriteLine(border)
        For Each line In _screen
            Console.WriteLine("|" & New String(line) & "|")
        Next
        Console.WriteLine(border)
    End Sub
End Class
