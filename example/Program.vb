Imports System.Windows.Forms

''' <summary>
''' The part of a point-of-sale program that starts the library. With a settings path alone it
''' opens the settings dialog on that file; with sale lines (NAME:QUANTITY:UNITPRICE) and a paid
''' amount after the path it runs them as one sale on the display that the file sets up.
''' </summary>
Module Program
    <STAThread>
    Function Main(args As String()) As Integer
        If args.Length = 0 OrElse args.Length = 2 Then
            Console.Error.WriteLine("Usage: ElveTraCustomerDisplayExample.exe SETTINGS.json [NAME:QUANTITY:UNITPRICE ... PAID]")
            Return 2
        End If

        If args.Length = 1 Then
            Application.EnableVisualStyles()
            Using dialog As New FrmCustomerDisplaySettings(args(0))
                dialog.ShowDialog()
            End Using
            Return 0
        End If

        Dim settings = CustomerDisplaySettingsStore.Load(args(0))
        ' Disposing the session drops a command still queued, so this one-off sale sends directly.
        settings.UseAsyncQueue = False
        Using session As New CustomerDisplaySaleSession(settings)
            AddHandler session.TotalsChanged, Sub(sender, e) Console.WriteLine(String.Format(CultureInfo.InvariantCulture,
                "Subtotal {0}  discount {1}  tax {2}  total {3}  paid {4}  change {5}",
                e.Totals.Subtotal, e.Totals.DiscountAmount, e.Totals.TaxAmount, e.Totals.TotalAmount, e.Totals.PaidAmount, e.Totals.ChangeAmount))
            AddHandler session.DisplayError, Sub(sender, e) Console.WriteLine("Display error: " & e.Message & If(e.Exception Is Nothing, "", " " & e.Exception.Message))

            session.StartDisplay()
            session.BeginSale()
            For Each line In args.Skip(1).Take(args.Length - 2)
                Dim parts = line.Split(":"c)
                session.AddItem(parts(0), Decimal.Parse(parts(1), CultureInfo.InvariantCulture), Decimal.Parse(parts(2), CultureInfo.InvariantCulture))
            Next
            session.SetPayment(Decimal.Parse(args.Last(), CultureInfo.InvariantCulture))
            session.CompleteSale()
        End Using
        Return 0
    End Function
End Module
