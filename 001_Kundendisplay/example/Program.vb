''' <summary>
''' Plays the point-of-sale program's part: one receipt on the customer display, paid and shown
''' with a QR code, then the welcome panel. Every step runs from a form timer inside the message
''' loop, which the display's own timers and worker need for their Invoke calls.
''' </summary>
Module Program
    Private Anzeige As New Kundendisplay.CustomerDisplayController

    Sub Main()
        Anzeige.Waehrung = "EUR"
        Anzeige.Initialisieren(1, 8)
        Anzeige.BegruessungsText_Setzen("Herzlich willkommen!")
        Anzeige.MitarbeiterName_Setzen("Anna")

        Dim schritte As New Queue(Of Action)
        schritte.Enqueue(Sub() Anzeige.add(2, "Brot", 2.5))
        schritte.Enqueue(Sub() Anzeige.add(1, "Milch", 1.98))
        schritte.Enqueue(Sub() Anzeige.add(3, "Apfel", 1.5))
        schritte.Enqueue(Sub() Anzeige.edit("", 2, 1, "Milch", 1.98))
        schritte.Enqueue(Sub() Anzeige.add(1, "Kaese", 3.0))
        schritte.Enqueue(Sub() Anzeige.Bezahlen(7.0))
        schritte.Enqueue(Sub() Anzeige.Gegeben(10.0))
        schritte.Enqueue(Sub() Anzeige.BezahlVorgangAbgeschlossen(QRBild()))

        Dim takt As New Timer With {.Interval = 2000}
        AddHandler takt.Tick, Sub()
                                  If schritte.Count > 0 Then
                                      schritte.Dequeue().Invoke()
                                  Else
                                      takt.Stop()
                                  End If
                              End Sub
        takt.Start()
        Application.Run()
    End Sub

    ''' <summary>
    ''' A black and white square pattern standing in for the payment QR code.
    ''' </summary>
    Private Function QRBild() As Image
        Dim bild As New Bitmap(150, 150)
        For x = 0 To 149
            For y = 0 To 149
                bild.SetPixel(x, y, If((x \ 15 + y \ 15) Mod 2 = 0, Color.Black, Color.White))
            Next
        Next
        Return bild
    End Function
End Module
