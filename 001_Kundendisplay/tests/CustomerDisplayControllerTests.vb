''' <summary>
''' Each member of CustomerDisplayController once, as the point-of-sale program calls it, then the
''' rules the receipt models rest on.
''' </summary>
Public Class CustomerDisplayControllerTests

    <Fact>
    Public Sub Initialisieren_ZeigtBegruessungMitDatumUndUhrUndBautZeilen()
        ' Neu creates the controller with currency "EUR" and calls Initialisieren(1, 4) on the
        ' message-loop thread, so the form and its controls belong to that thread. Every later
        ' read therefore goes through Lesen.
        Dim anzeige = Neu(4)
        Assert.True(Lesen(Function() anzeige.KundenDisplay.Visible))
        Assert.Equal("PanelGutenTag", Vorne(anzeige))
        ' The expected date is taken when the assertion runs. A run that crosses midnight between
        ' Initialisieren and this line would compare two different days.
        Assert.Equal(DateTime.Now.ToLongDateString, Lesen(Function() anzeige.KundenDisplay.LabelGutenTagDatum.Text))
        ' Only a non-empty clock text is required. The exact time is not compared, since it can
        ' change between setting and reading.
        Assert.NotEqual("", Lesen(Function() anzeige.KundenDisplay.LabelGutenTagUhrzeit.Text))
        ' Row labels are numbered from 0. Four rows therefore end at LabelPreis3, and a
        ' LabelPreis4 must not exist.
        Assert.True(Lesen(Function() anzeige.KundenDisplay.PanelKundenGrid.Controls.ContainsKey("LabelPreis3")))
        Assert.False(Lesen(Function() anzeige.KundenDisplay.PanelKundenGrid.Controls.ContainsKey("LabelPreis4")))
        Beenden(anzeige)
    End Sub

    <Fact>
    Public Sub Initialisieren_FehlenderBildschirm_MeldetUndNimmtBildschirmEins()
        Dim anzeige As New Kundendisplay.CustomerDisplayController
        ' One past the number of attached screens can never be a valid screen number. Exactly one
        ' message box is expected, which MitMeldung counts and closes, and afterwards the form
        ' sits at the first screen's location.
        Assert.Equal(1, MitMeldung(Sub() anzeige.Initialisieren(Screen.AllScreens.Length + 1, 3)))
        Assert.Equal(Screen.AllScreens(0).Bounds.Location, Lesen(Function() anzeige.KundenDisplay.Location))
        Beenden(anzeige)
    End Sub

    <Fact>
    Public Sub Add_HaengtZeileAnUndSummiert()
        Dim anzeige = Neu(3)
        Ausfuehren(Sub()
                       anzeige.add(2, "Brot", 2)
                       anzeige.add(1, "Milch", 3)
                   End Sub)
        ' The price column shows the price as passed, not multiplied by the quantity. The total is
        ' 2 + 3 = 5, not 2·2 + 3 = 7.
        Assert.Equal({"2|Brot|2.00 EUR", "1|Milch|3.00 EUR"}, Zeilen(anzeige))
        Assert.Equal("PanelKundenGrid", Vorne(anzeige))
        ' The total goes through Format, so it follows the current culture's decimal separator.
        ' The row prices above are compared with a fixed point.
        Assert.Equal(Format(5, "0.00"), Summe(anzeige))
        Beenden(anzeige)
    End Sub

    <Fact>
    Public Sub Add_MehrZeilenAlsPlatz_ZeigtDieNeuestenUntenUndSummiertAlle()
        Dim anzeige = Neu(2)
        Ausfuehren(Sub()
                       anzeige.add(1, "A", 1)
                       anzeige.add(1, "B", 2)
                       anzeige.add(1, "C", 4)
                   End Sub)
        ' With two rows and three items, the oldest item A is no longer shown and the newest two
        ' fill the rows top to bottom. The total still counts all three: 1 + 2 + 4 = 7.
        Assert.Equal({"1|B|2.00 EUR", "1|C|4.00 EUR"}, Zeilen(anzeige))
        Assert.Equal(Format(7, "0.00"), Summe(anzeige))
        Beenden(anzeige)
    End Sub

    <Fact>
    Public Sub Remove_LoeschtZeileOderAntwortetMinusEins()
        Dim anzeige = Neu(3)
        Ausfuehren(Sub()
                       anzeige.add(1, "A", 1)
                       anzeige.add(1, "B", 2)
                   End Sub)
        ' Positions are counted from 1 in the order the items were added. Removing position 1 (A)
        ' answers 1 and leaves only B.
        Assert.Equal(1, Lesen(Function() anzeige.remove(1)))
        Assert.Equal({"1|B|2.00 EUR"}, Zeilen(anzeige))
        Assert.Equal(Format(2, "0.00"), Summe(anzeige))
        ' Both 5, past the last item, and 0, below the first, answer -1 and change nothing.
        Assert.Equal(-1, Lesen(Function() anzeige.remove(5)))
        Assert.Equal(-1, Lesen(Function() anzeige.remove(0)))
        Beenden(anzeige)
    End Sub

    <Fact>
    Public Sub Remove_StrichBleibtBeiSeinerZeile()
        Dim anzeige = Neu(3)
        Ausfuehren(Sub()
                       anzeige.add(1, "A", 1)
                       anzeige.add(1, "B", 2)
                       anzeige.add(1, "C", 4)
                       ' An empty article number strikes the row through instead of changing it.
                       ' C's 4 leaves the total: 1 + 2 = 3.
                       anzeige.edit("", 3, 1, "C", 4)
                   End Sub)
        Assert.Equal(Format(3, "0.00"), Summe(anzeige))
        Assert.Equal(1, Lesen(Function() anzeige.remove(2)))
        ' After B is removed, C moves up to position 2 and keeps its strike, so the mark follows
        ' the item, not the row slot. The total drops to 1.
        Assert.Equal({"1|A|1.00 EUR", "~1|C|4.00 EUR"}, Zeilen(anzeige))
        Assert.Equal(Format(1, "0.00"), Summe(anzeige))
        Ausfuehren(Sub()
                       anzeige.add(1, "D", 8)
                       ' Position 2 is now the struck C, so removing it leaves A and D. D, which
                       ' moved into that position, is not struck, and the total is 1 + 8 = 9.
                       anzeige.remove(2)
                   End Sub)
        Assert.Equal({"1|A|1.00 EUR", "1|D|8.00 EUR"}, Zeilen(anzeige))
        Assert.Equal(Format(9, "0.00"), Summe(anzeige))
        Beenden(anzeige)
    End Sub

    <Fact>
    Public Sub Edit_AendertZeileUndStreichtMitLeererArtikelnummer()
        Dim anzeige = Neu(3)
        Ausfuehren(Sub()
                       anzeige.add(1, "Brot", 2)
                       anzeige.add(1, "Milch", 3)
                   End Sub)
        ' A non-empty article number replaces quantity, name and price at position 1 and answers
        ' 1.
        Assert.Equal(1, Lesen(Function() anzeige.edit("4711", 1, 2, "Vollkornbrot", 4)))
        Assert.Equal({"2|Vollkornbrot|4.00 EUR", "1|Milch|3.00 EUR"}, Zeilen(anzeige))
        ' Editing position 2 with an empty article number strikes Milch. The total falls from 7 to
        ' 4.
        Ausfuehren(Sub() anzeige.edit("", 2, 1, "Milch", 3))
        Assert.Equal({"2|Vollkornbrot|4.00 EUR", "~1|Milch|3.00 EUR"}, Zeilen(anzeige))
        Assert.Equal(Format(4, "0.00"), Summe(anzeige))
        ' An edit with an article number on a struck row removes the strike and counts the row
        ' again, so the total returns to 4 + 3 = 7.
        Ausfuehren(Sub() anzeige.edit("4712", 2, 1, "Milch", 3))
        Assert.Equal({"2|Vollkornbrot|4.00 EUR", "1|Milch|3.00 EUR"}, Zeilen(anzeige))
        Assert.Equal(Format(7, "0.00"), Summe(anzeige))
        ' Position 9 does not exist: the answer is -1 and the rows stay as they were.
        Assert.Equal(-1, Lesen(Function() anzeige.edit("4711", 9, 1, "Tee", 1)))
        Assert.Equal({"2|Vollkornbrot|4.00 EUR", "1|Milch|3.00 EUR"}, Zeilen(anzeige))
        Beenden(anzeige)
    End Sub

    <Fact>
    Public Sub Edit_NeuesteZeileBeiMehrZeilenAlsPlatz_WirdGestrichenUndGeaendert()
        Dim anzeige = Neu(4)
        Ausfuehren(Sub()
                       anzeige.add(2, "Wasser", 0.89)
                       anzeige.add(1, "Brezel", 0.75)
                       anzeige.add(1, "Kaffee", 2.2)
                       anzeige.add(1, "Zeitung", 1.5)
                       anzeige.add(3, "Schokolade", 1.29)
                   End Sub)
        ' Five items on four rows leave position 5 in the bottom row, and striking it marks only
        ' that row. The total is 0.89 + 0.75 + 2.2 + 1.5 = 5.34; Wasser counts once despite its
        ' quantity 2.
        Assert.Equal(1, Lesen(Function() anzeige.edit("", 5, 3, "Schokolade", 1.29)))
        Assert.Equal({False, False, False, True}, Zeilen(anzeige).Select(Function(z) z.StartsWith("~")).ToArray())
        Assert.Equal(Format(5.34, "0.00"), Summe(anzeige))
        ' Editing the same position with an article number clears the strike and replaces the row.
        ' The total becomes 5.34 + 1 = 6.34.
        Assert.Equal(1, Lesen(Function() anzeige.edit("4711", 5, 1, "Tee", 1)))
        Assert.Equal("1|Tee|1.00 EUR", Zeilen(anzeige).Last)
        Assert.Equal(Format(6.34, "0.00"), Summe(anzeige))
        Beenden(anzeige)
    End Sub

    <Fact>
    Public Sub Edit_ZeileUeberDenSichtbaren_ZeigtAenderung()
        Dim anzeige = Neu(2)
        Ausfuehren(Sub()
                       For i = 1 To 4
                           anzeige.add(1, "Art" & i, i)
                       Next
                   End Sub)
        ' Only positions 3 and 4 are in the two rows, so this changes a row the customer cannot
        ' see.
        Ausfuehren(Sub() anzeige.edit("1", 2, 5, "Neu", 9))
        ' The popup is waited for until it is both visible and below the form's top edge, since it
        ' needs time to get there.
        Assert.True(Warten(Function() anzeige.KundenDisplay.PanelPopUp.Visible And anzeige.KundenDisplay.PanelPopUp.Top > 0, 10))
        Assert.Equal("Änderung!", Lesen(Function() anzeige.KundenDisplay.LabelTitel.Text))
        ' Old and new values appear as quantity, name and price, joined by commas, before and
        ' after the change.
        Assert.Equal("Von: 1,Art2,2" & vbNewLine & "In: 5,Neu,9", Lesen(Function() anzeige.KundenDisplay.LabelNachricht.Text))
        ' The hidden row's new price counts in the total: 1 + 9 + 3 + 4 = 17.
        Assert.Equal(Format(1 + 9 + 3 + 4, "0.00"), Summe(anzeige))
        Beenden(anzeige)
    End Sub

    <Fact>
    Public Sub Edit_AenderungWaehrendDasPanelHinausfaehrt_BleibtSichtbar()
        Dim anzeige = Neu(2)
        Dim typ = GetType(Kundendisplay.CustomerDisplayController)
        ' The non-public worker is read by reflection so the test can wait until it is no longer
        ' busy.
        Dim worker = CType(typ.GetProperty("bgwPanelPopUp", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(anzeige), ComponentModel.BackgroundWorker)
        Ausfuehren(Sub()
                       For i = 1 To 4
                           anzeige.add(1, "Art" & i, i)
                       Next
                       anzeige.edit("1", 1, 5, "Neu", 9)
                   End Sub)
        Assert.True(Warten(Function() anzeige.KundenDisplay.PanelPopUp.Top > 0 And Not worker.IsBusy, 10))
        ' The popup's timer handler is invoked directly instead of waiting for the timer to fire.
        Ausfuehren(Sub() typ.GetMethod("TimerPanelPopUp_elapse", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(anzeige, Nothing))
        ' The panel counts as gone once its top is above the form, that is, negative.
        Assert.True(Warten(Function() anzeige.KundenDisplay.PanelPopUp.Top < 0, 10))
        ' A second change to a hidden row arrives after the first popup has left the screen.
        Ausfuehren(Sub() anzeige.edit("1", 2, 7, "Neu2", 8))
        Assert.True(Warten(Function() Not worker.IsBusy, 10))
        Assert.True(Lesen(Function() anzeige.KundenDisplay.PanelPopUp.Visible))
        ' The panel must show the second change, not the first.
        Assert.Equal("Von: 1,Art2,2" & vbNewLine & "In: 7,Neu2,8", Lesen(Function() anzeige.KundenDisplay.LabelNachricht.Text))
        Beenden(anzeige)
    End Sub

    <Fact>
    Public Sub Edit_ZweiGestricheneZeilen_BeideGestrichenUndNichtSummiert()
        Dim anzeige = Neu(4)
        Ausfuehren(Sub()
                       anzeige.add(1, "Brot", 2.5)
                       anzeige.add(1, "Milch", 1.98)
                       anzeige.add(1, "Apfel", 0.5)
                       anzeige.add(1, "Kaese", 3)
                       anzeige.edit("", 1, 1, "Brot", 2.5)
                       anzeige.edit("", 2, 1, "Milch", 1.98)
                   End Sub)
        ' Each strike stays on its own row. Only Apfel and Kaese count: 0.5 + 3 = 3.5.
        Assert.Equal(Format(3.5, "0.00"), Summe(anzeige))
        Assert.Equal({True, True, False, False}, Zeilen(anzeige).Select(Function(z) z.StartsWith("~")).ToArray())
        Beenden(anzeige)
    End Sub

    <Fact>
    Public Sub Position_ZeigtHoechstePositionenAufsteigendUndSummiertAlle()
        Dim anzeige = Neu(3)
        Ausfuehren(Sub()
                       For Each p In {2, 10, 9, 1}
                           ' Positions arrive out of order (2, 10, 9, 1) and are passed as
                           ' strings.
                           anzeige.position(CStr(p), "1", "Art" & p, CStr(p))
                       Next
                   End Sub)
        ' The three rows show the three highest positions in ascending numeric order, so 10 comes
        ' after 9. Position 1 is not shown, yet the total is 2 + 10 + 9 + 1 = 22.
        Assert.Equal({"1|Art2|2.00 EUR", "1|Art9|9.00 EUR", "1|Art10|10.00 EUR"}, Zeilen(anzeige))
        Assert.Equal(Format(22, "0.00"), Summe(anzeige))
        ' A position that already exists is replaced, not added again. The total becomes 22 − 9 +
        ' 18 = 31.
        Ausfuehren(Sub() anzeige.position("9", "2", "Art9", "18"))
        Assert.Equal({"1|Art2|2.00 EUR", "2|Art9|18.00 EUR", "1|Art10|10.00 EUR"}, Zeilen(anzeige))
        Assert.Equal(Format(31, "0.00"), Summe(anzeige))
        Beenden(anzeige)
    End Sub

    <Fact>
    Public Sub Position_AenderungAusserhalbDerZeilen_ZeigtAlteUndNeueWerte()
        Dim anzeige = Neu(3)
        Ausfuehren(Sub()
                       For p = 1 To 14
                           ' Fourteen positions on three rows leave 12, 13 and 14 on screen.
                           anzeige.position(CStr(p), "1", "Art" & p, CStr(p))
                       Next
                   End Sub)
        Ausfuehren(Sub() anzeige.position("2", "3", "Art2", "6"))
        Assert.True(Warten(Function() anzeige.KundenDisplay.PanelPopUp.Visible, 5))
        Assert.Equal("Von: 1,Art2,2" & vbNewLine & "In: 3,Art2,6", Lesen(Function() anzeige.KundenDisplay.LabelNachricht.Text))
        ' After this call with False, the next change reports 12 as Art11's old price. The call
        ' therefore stored its values.
        Ausfuehren(Sub() anzeige.position("11", "1", "Art11", "12", False))
        Ausfuehren(Sub() anzeige.position("11", "2", "Art11", "22"))
        Assert.Equal("Von: 1,Art11,12" & vbNewLine & "In: 2,Art11,22", Lesen(Function() anzeige.KundenDisplay.LabelNachricht.Text))
        ' The total is the sum 1 to 14, which is 105, plus 4 for position 2 (from 2 to 6) plus 11
        ' for position 11 (from 11 to 22), giving 120.
        Assert.Equal(Format(105 + 4 + 11, "0.00"), Summe(anzeige))
        Ausfuehren(Sub() anzeige.position("0", "1", "Art0", "1"))
        ' A position not yet on the receipt shows empty old values, with only the commas left.
        Assert.Equal("Von: ,," & vbNewLine & "In: 1,Art0,1", Lesen(Function() anzeige.KundenDisplay.LabelNachricht.Text))
        Beenden(anzeige)
    End Sub

    <Fact>
    Public Sub NeuerAbverkauf_LeertBonUndKehrtZurBegruessungZurueck()
        Dim anzeige = Neu(3)
        ' The 30-second countdown is checked and then cut to 300 ms, so the wait at 282 stays
        ' short.
        Verkuerzen(anzeige, "timerNeuerAbverkaufAbbruch", 30000)
        Ausfuehren(Sub()
                       anzeige.add(1, "Brot", 2.5)
                       anzeige.add(1, "Milch", 1.98)
                       anzeige.edit("", 1, 1, "Brot", 2.5)
                       anzeige.position("1", "1", "Kaese", "3")
                       anzeige.Neuer_Abverkauf()
                   End Sub)
        ' The rows empty at once, while the grid stays in front until the countdown ends.
        Assert.Empty(Zeilen(anzeige))
        Assert.Equal("PanelKundenGrid", Vorne(anzeige))
        Assert.True(Warten(Function() Vorne(anzeige) = "PanelGutenTag", 5))
        Ausfuehren(Sub() anzeige.add(1, "Apfel", 0.5))
        Assert.Equal({"1|Apfel|0.50 EUR"}, Zeilen(anzeige))
        ' A new item after the reset starts a fresh total. Nothing struck or earlier is carried
        ' over.
        Assert.Equal(Format(0.5, "0.00"), Summe(anzeige))
        Beenden(anzeige)
    End Sub

    <Fact>
    Public Sub BonParken_LeertBonUndKehrtZurBegruessungZurueck()
        Dim anzeige = Neu(3)
        Verkuerzen(anzeige, "timerNeuerAbverkaufAbbruch", 30000)
        Ausfuehren(Sub()
                       anzeige.add(1, "Brot", 2)
                       anzeige.BonParken()
                   End Sub)
        Assert.Empty(Zeilen(anzeige))
        Assert.True(Warten(Function() Vorne(anzeige) = "PanelGutenTag", 5))
        Ausfuehren(Sub() anzeige.BonZurueck(New ArrayList From {1}, New ArrayList From {"Brot"}, New ArrayList From {2}))
        ' Restoring a parked receipt keeps the welcome panel away for at least a second, although
        ' the countdown was shortened to 300 ms.
        Assert.False(Warten(Function() Vorne(anzeige) = "PanelGutenTag", 1))
        Beenden(anzeige)
    End Sub

    <Fact>
    Public Sub Bezahlen_ZeigtZahlungMitSummeUndMeldetAbweichung()
        Dim anzeige = Neu(3)
        Ausfuehren(Sub()
                       anzeige.add(1, "Brot", 1.1)
                       anzeige.add(1, "Milch", 2.2)
                   End Sub)
        ' As Doubles, 1.1 + 2.2 is not exactly 3.3, yet no message is expected. The payment panel
        ' comes to the front showing the amount.
        Assert.Equal(0, MitMeldung(Sub() anzeige.Bezahlen(3.3)))
        Assert.Equal("PanelGegebenZurueck", Vorne(anzeige))
        Assert.Equal(Format(3.3, "0.00"), Lesen(Function() anzeige.KundenDisplay.LabelGegebenZurueckPreis.Text))
        ' An amount that differs from the total brings exactly one message. The panel still shows
        ' the amount that was passed.
        Assert.Equal(1, MitMeldung(Sub() anzeige.Bezahlen(3)))
        Assert.Equal(Format(3, "0.00"), Lesen(Function() anzeige.KundenDisplay.LabelGegebenZurueckPreis.Text))
        Beenden(anzeige)
    End Sub

    <Fact>
    Public Sub Gegeben_ZeigtBetragUndRueckgeld()
        Dim anzeige = Neu(3)
        Ausfuehren(Sub()
                       anzeige.add(1, "Brot", 13.5)
                       anzeige.Bezahlen(13.5)
                       anzeige.Gegeben(20)
                   End Sub)
        Assert.Equal(Format(20, "0.00"), Lesen(Function() anzeige.KundenDisplay.LabelGegebenZurueckGegeben.Text))
        ' The change shown is given minus paid: 20 − 13.5 = 6.5.
        Assert.Equal(Format(6.5, "0.00"), Lesen(Function() anzeige.KundenDisplay.LabelGegebenZurueckZurueck.Text))
        Beenden(anzeige)
    End Sub

    <Fact>
    Public Sub BezahlVorgangAbgeschlossen_ZeigtQRUndDannBegruessung()
        Dim anzeige = Neu(3)
        Verkuerzen(anzeige, "timerStartDisplay", 10000)
        Dim qr As New Bitmap(40, 30)
        Ausfuehren(Sub()
                       anzeige.add(1, "Brot", 2)
                       anzeige.Bezahlen(2)
                       anzeige.BezahlVorgangAbgeschlossen(qr)
                   End Sub)
        Dim bild = Lesen(Function() anzeige.KundenDisplay.PanelGegebenZurueck.Controls("PictureBoxQR"))
        ' The picture box holds the same image object that was passed, not a copy.
        Assert.Same(qr, CType(bild, PictureBox).Image)
        ' The QR picture sits in the panel's bottom right corner: its right and bottom edges meet
        ' the panel's client size.
        Assert.Equal(Lesen(Function() anzeige.KundenDisplay.PanelGegebenZurueck.ClientSize), New Size(bild.Right, bild.Bottom))
        Assert.True(Warten(Function() Vorne(anzeige) = "PanelGutenTag", 5))
        Beenden(anzeige)
    End Sub

    <Fact>
    Public Sub QRerneutZeigen_ZeigtQRMittigUndBlendetEsAus()
        Dim anzeige = Neu(3)
        Verkuerzen(anzeige, "timerQRerneut", 30000)
        Ausfuehren(Sub() anzeige.QRerneutZeigen(New Bitmap(40, 30)))
        Dim bild = Lesen(Function() anzeige.KundenDisplay.Controls("pictureBoxQRerneut"))
        Dim form = Lesen(Function() anzeige.KundenDisplay.Size)
        ' A 40×30 image is centred: half the form's size minus half the image's, 20 and 15. The
        ' picture box therefore takes the image's size.
        Assert.Equal(New Point(form.Width \ 2 - 20, form.Height \ 2 - 15), Lesen(Function() bild.Location))
        Assert.True(Lesen(Function() bild.Visible))
        ' Child index 0 is the front of the z-order, so the picture covers every panel.
        Assert.Equal(0, Lesen(Function() anzeige.KundenDisplay.Controls.GetChildIndex(bild)))
        Assert.True(Warten(Function() Not bild.Visible, 5))
        Beenden(anzeige)
    End Sub

    <Fact>
    Public Sub BonZurueck_StelltBonWiederHer()
        Dim anzeige = Neu(3)
        Ausfuehren(Sub()
                       anzeige.add(1, "Alt", 9)
                       anzeige.edit("", 1, 1, "Alt", 9)
                       ' The three lists run in parallel: quantity, name and price at the same
                       ' index make one row.
                       anzeige.BonZurueck(New ArrayList From {2, 1}, New ArrayList From {"Brot", "Milch"}, New ArrayList From {2.5, 1.5})
                   End Sub)
        ' The earlier receipt, including its struck row, is replaced, not extended. The total is
        ' 2.5 + 1.5 = 4.
        Assert.Equal({"2|Brot|2.50 EUR", "1|Milch|1.50 EUR"}, Zeilen(anzeige))
        Assert.Equal(Format(4, "0.00"), Summe(anzeige))
        Assert.Equal("PanelKundenGrid", Vorne(anzeige))
        Beenden(anzeige)
    End Sub

    <Fact>
    Public Sub MitarbeiterUndBegruessung_WerdenGesetzt()
        Dim anzeige = Neu(3)
        Ausfuehren(Sub()
                       anzeige.MitarbeiterName_Setzen("Anna")
                       anzeige.BegruessungsText_Setzen("Guten Morgen")
                   End Sub)
        Assert.Equal("Anna", Lesen(Function() anzeige.KundenDisplay.LabelKundenGridMitarbeiterName.Text))
        Assert.Equal("Guten Morgen", Lesen(Function() anzeige.KundenDisplay.LabelGutenTagText.Text))
        Beenden(anzeige)
    End Sub

    <Fact>
    Public Sub KundenDisplayBeenden_GibtFormFreiUndInitialisierenBautNeu()
        Dim anzeige = Neu(3)
        Dim erste = anzeige.KundenDisplay
        Beenden(anzeige)
        ' Ending the display disposes the form itself, not just hides it.
        Assert.True(erste.IsDisposed)
        Ausfuehren(Sub() anzeige.Initialisieren(1, 2))
        ' Initialisieren on the same controller builds a new form, and the test then checks that
        ' the new form takes items.
        Assert.NotSame(erste, anzeige.KundenDisplay)
        Assert.True(Lesen(Function() anzeige.KundenDisplay.Visible))
        Ausfuehren(Sub() anzeige.add(1, "Brot", 2))
        Assert.Equal({"1|Brot|2.00 EUR"}, Zeilen(anzeige))
        Beenden(anzeige)
    End Sub
End Class
