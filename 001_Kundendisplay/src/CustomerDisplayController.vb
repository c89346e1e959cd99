''' <summary>
''' Drives a full-screen customer display form for a till: item rows with a running total, a payment
''' screen with amount given and change, a QR code, and a welcome screen with a clock.
''' Initialisieren must run first, because it creates the form, the timers and the row labels that
''' every other method uses. Items come in through two separate models that are rendered separately:
''' the ArtList path fed by position() and drawn by AnzeigeSchreiben2, and the three parallel
''' ArrayLists fed by add, remove, edit and BonZurueck and drawn by AnzeigeSchreiben. The
''' System.Timers timers fire on pool threads and reach the form through Invoke. A BackgroundWorker
''' slides a change pop-up in and out, and it coordinates with timerPanelPopUp and the callers
''' through the shared PanelDirection flag.
''' </summary>
Public Class CustomerDisplayController
    ''' <summary>
    ''' Stays Nothing until Initialisieren runs, and almost every method dereferences it.
    ''' KundenDisplayBeenden disposes it.
    ''' </summary>
    Public KundenDisplay As Kundendisplay
    ''' <summary>
    ''' Guards Initialisieren so the form, timers and labels are built once. KundenDisplayBeenden
    ''' sets it back to True so a later Initialisieren builds everything again.
    ''' </summary>
    Private FirstStart As Boolean = True
    ' Initialisiert das Objekt der Klasse KundenDisplay
    Private WithEvents timerUhr As System.Timers.Timer
    ' Aktualisiert die Anzeige der Uhr
    Private WithEvents timerStartDisplay As System.Timers.Timer
    ' Zeit wie lange das Dankeschön Display angezeigt wird
    Private WithEvents timerQRerneut As System.Timers.Timer
    ' Zeigt das QRcode wieder an, wenn innerhalb von 30 sec. noch einmal bezahlt wird
    Private WithEvents timerPanelPopUp As System.Timers.Timer
    ' Wie lange das Panel popup angezeigt wird
    Private WithEvents timerNeuerAbverkaufAbbruch As System.Timers.Timer
    ' Wie lange nach dem Abbruch oder Abverkauf angezeigt wird, dass ein Abbruch oder Abverkauf erfolgt ist
    Private WithEvents bgwPanelPopUp As System.ComponentModel.BackgroundWorker
    ' Manipuliert die Position des Panels
    Private PanelDirection As Boolean = True
    ''' <summary>
    ''' Number of visible item rows, taken from Initialisieren. The label arrays are resized to this
    ''' count, and both render methods show at most this many lines. It also divides the grid
    ''' height, so it must be at least 1.
    ''' </summary>
    Private ANZAHLDERZEILEN As Integer
    ' Anzahl der Arrays, in denen die Artikel gespeichert und angezeigt werden
    Private LabelArrayMenge(20) As Label
    ' Array von Label. Ein Label zeigt die Menge eines Artikels an
    Private LabelArrayArtikelname(20) As Label
    ' Array von Label. Ein Label zeigt den Artikelnamen an
    Private LabelArrayPreis(20) As Label
    ' Array von Label. Ein Label zeigt den Preis an
    Private ArrayMenge As New ArrayList
    ' Array. In dem Array Menge kein Limit gesetzt, da die maximale Menge von Einträgen durch POS gesteuert wird
    Private ArrayArtikelname As New ArrayList
    ' Array. In dem Array Artikelname kein Limit gesetzt, da die maximale Menge von Einträgen durch POS gesteuert wird
    Private ArrayPreis As New ArrayList
    ' Array. In dem Array Preis kein Limit gesetzt, da die maximale Menge von Einträgen durch POS gesteuert wird
    Private ArrayDurchgestrichen As New ArrayList
    ' Hier werden die zurückgegebenen Artikel gespeichert. 
    Private pictureBoxQR As PictureBox
    Private panelQR As Panel
    Private panelPopUp As Panel
    Private labelPopUp As Label
    ''' <summary>
    ''' Total handed to Bezahlen. Gegeben subtracts it to get the change, and it stays 0 until
    ''' Bezahlen has been called.
    ''' </summary>
    Private GESAMTPREISIntern As Double
    ''' <summary>
    ''' Background colours of the item rows: even row indexes get the first colour and odd ones the
    ''' second, in all three columns.
    ''' </summary>
    Dim SOLLAVIABLAU As Color = Color.FromArgb(2, 115, 195)
    Dim SOLLAVIAGRAU As Color = Color.FromArgb(48, 48, 48)
    ''' <summary>
    ''' Appended after every row price. If it is never set, the VB &amp; operator treats Nothing as
    ''' an empty string, so the price ends in a bare space.
    ''' </summary>
    Public Waehrung As String
    ''' <summary>
    ''' Total from the last render. Both render methods recompute it, and Bezahlen compares against
    ''' it.
    ''' </summary>
    Private Summe As Double = 0.0
    ''' <summary>
    ''' Model used by position(): one entry per position key, kept sorted by numeric position,
    ''' highest first.
    ''' </summary>
    Private ArtList As New List(Of Artikel)

    ''' <summary>
    ''' All fields are kept as the strings received. Because this is a Structure, ArtList.Item(i)
    ''' returns a copy, so changing an entry means building a whole new value and assigning it back.
    ''' </summary>
    Private Structure Artikel
        Public position As String
        Public menge As String
        Public artikelname As String
        Public preis As String
    End Structure

    ''' <summary>
    ''' Inserts or replaces the line with this position key and then redraws from ArtList. When a
    ''' changed line is outside the visible rows and ShowPopUp is True, the old and new values are
    ''' shown in the sliding pop-up.
    ''' </summary>
    Sub position(position As String, menge As String, Artikelname As String, preis As String, Optional ShowPopUp As Boolean = True)

        KundenDisplay.PanelKundenGrid.BringToFront()
        ' Stopping this timer keeps the welcome panel from coming back 30 s after Neuer_Abverkauf
        ' while items are still arriving.
        Me.timerNeuerAbverkaufAbbruch.Stop()
        ' Stellt sicher, dass nach dem Abbruch keine Nachricht angezeigt wird
        Dim PopUpMenge As String
        Dim PopUpArtikelname As String
        Dim PopUpPreis As String
        Dim AENDERUNG As Artikel
        ' An unknown key appends a new entry. A known key first captures the entry's old values
        ' for the pop-up text and then replaces the entry.
        If ArtList.Where(Function(art) art.position = position).Any = False Then
            ' Hinzufügen eines Artikels
            Dim art As New Artikel
            art.position = position
            art.menge = menge
            art.artikelname = Artikelname
            art.preis = preis
            ArtList.Add(art)
        Else
            ' Verändern eines Artikels
            For i As Integer = 0 To ArtList.Count - 1
                ' Überprüft, ob ein Eintrag mit der gegebenen Position vorhanden ist
                If ArtList.Item(i).position = position Then
                    Try
                        ' Old values are kept so the pop-up can show them on its "Von:" line.
                        PopUpMenge = ArtList.Item(i).menge.ToString
                        PopUpArtikelname = ArtList.Item(i).artikelname.ToString
                        PopUpPreis = ArtList.Item(i).preis.ToString
                    Catch ex As Exception
                    End Try

                    Try
                        AENDERUNG.position = position
                        AENDERUNG.menge = menge
                        AENDERUNG.artikelname = Artikelname
                        AENDERUNG.preis = preis

                        ' Writing the whole struct back is required, since changing a field of
                        ' ArtList.Item(i) would only change a copy.
                        ArtList.Item(i) = AENDERUNG
                    Catch ex As Exception
                    End Try
                End If
            Next
        End If

        ' Sorting uses the numeric value, so "10" comes before "9" and "2", unlike a string sort.
        ' A position that is not an integer makes Integer.Parse throw here.
        ArtList = ArtList.OrderByDescending(Function(a) Integer.Parse(a.position)).ToList

        ' ####################################################################################
        '
        ' Überprüfung, ob eine Änderung angezeit werden soll
        '
        ' ####################################################################################

        If ArtList.Count - Me.ANZAHLDERZEILEN > 0 And ShowPopUp = True Then

            ' Only runs when there are more lines than rows and ShowPopUp is True. Reversing puts
            ' the list in ascending order, and skipping Count - rows keeps the highest positions,
            ' which are the visible ones. Example: positions 1 to 8 with 5 rows skips 3, leaving 4
            ' to 8. A change to position 2 is therefore not on screen, and the pop-up explains it.
            Dim listeWeiterOben As List(Of Artikel) = Enumerable.Reverse(ArtList).Skip(ArtList.Count - Me.ANZAHLDERZEILEN).ToList

            If listeWeiterOben.Where(Function(l) l.position = position).Any = False Then


                KundenDisplay.LabelTitel.Text = "Änderung!"
                ' The first line holds the old amount, name and price, and the second line holds
                ' the new ones.
                KundenDisplay.LabelNachricht.Text = "Von: " + PopUpMenge + "," + PopUpArtikelname + "," + PopUpPreis + vbNewLine + "In: " + menge + "," + Artikelname + "," + preis

                ' True makes the worker slide the panel in. If the worker is idle, it starts the
                ' slide here.
                Me.PanelDirection = True
                If Me.bgwPanelPopUp.IsBusy = False Then
                    Me.bgwPanelPopUp.RunWorkerAsync()

                Else
                    ' The worker is still running, most likely sliding the panel out. Its
                    ' slide-out loop sees PanelDirection True and stops, and this loop pulls the
                    ' panel down 1 px per Invoke until it is fully visible.
                    Me.timerPanelPopUp.Stop()
                    Me.PanelDirection = True
                    Do Until KundenDisplay.PanelPopUp.Location.Y > 0
                        KundenDisplay.PanelPopUp.Invoke(Sub()
                                                            KundenDisplay.PanelPopUp.Location = New Point(KundenDisplay.PanelPopUp.Location.X, KundenDisplay.PanelPopUp.Location.Y + 1)
                                                        End Sub)
                    Loop
                End If
                ' Shows the panel and starts the 10 s countdown, after which
                ' TimerPanelPopUp_elapse slides it out again.
                KundenDisplay.PanelPopUp.Show()
                KundenDisplay.PanelPopUp.BringToFront()
                Me.timerPanelPopUp.Start()

            End If

        End If


        ' Redraws the rows and total from the updated ArtList.
        AnzeigeSchreiben2()
    End Sub

    ''' <summary>
    ''' Each run moves the panel in one direction only, chosen by PanelDirection. Sliding in moves
    ''' it down 1 px every 5 ms until its top is below the form edge. Starting from -Height as set
    ''' in AllesAusrichten, a 200 px panel takes about 200 steps, roughly one second, before
    ''' PanelDirection becomes False for the next run.
    ''' </summary>
    Private Sub bgwPanelPopUp_function() Handles bgwPanelPopUp.DoWork
        If Me.PanelDirection = True Then
            ' Hinein schieben des Pandels
            Do Until KundenDisplay.PanelPopUp.Location.Y > 0
                KundenDisplay.PanelPopUp.Invoke(Sub()
                                                    KundenDisplay.PanelPopUp.Location = New Point(KundenDisplay.PanelPopUp.Location.X, KundenDisplay.PanelPopUp.Location.Y + 1)
                                                End Sub)
                Threading.Thread.Sleep(5)
            Loop
            ' Heraus schieben des Panles
            Me.PanelDirection = False
        Else
            ' Slides up until the panel is fully above the top edge. A new change sets
            ' PanelDirection to True, which ends the loop early and leaves the panel shown.
            Do Until KundenDisplay.PanelPopUp.Location.Y < 0 - KundenDisplay.PanelPopUp.Height
                ' Checked on every step, so a new change arriving during the slide-out stops it at
                ' once.
                If Me.PanelDirection = False Then
                    KundenDisplay.PanelPopUp.Invoke(Sub()
                                                        KundenDisplay.PanelPopUp.Location = New Point(KundenDisplay.PanelPopUp.Location.X, KundenDisplay.PanelPopUp.Location.Y - 1)
                                                    End Sub)
                    Threading.Thread.Sleep(5)
                Else
                    Exit Do
                End If
            Loop
            ' Stopping the timer keeps it from starting another slide-out after the panel is
            ' hidden. Both run on the form's thread, where a new change sets PanelDirection, so
            ' a change that came in meanwhile keeps its panel and countdown.
            KundenDisplay.PanelPopUp.Invoke(Sub()
                                                ' Runs on the form's thread, so it cannot interleave
                                                ' with a change that sets PanelDirection back to
                                                ' True there.
                                                If Me.PanelDirection = False Then
                                                    Me.timerPanelPopUp.Stop()
                                                    KundenDisplay.PanelPopUp.Hide()
                                                End If
                                            End Sub)
            ' Resets the default so that the next run, started by a change, slides the panel in.
            Me.PanelDirection = True
        End If
        Me.bgwPanelPopUp.CancelAsync()
    End Sub


    ''' <summary>
    ''' Runs on a pool thread every 10 s, because the timer repeats until it is stopped. If the
    ''' worker is still sliding in, nothing starts and the next tick tries again. The worker stops
    ''' this timer only once the panel is hidden.
    ''' </summary>
    Private Sub TimerPanelPopUp_elapse() Handles timerPanelPopUp.Elapsed
        ' Sorgt dafür, dass sich das PanelPopUp nach einer bestimmten Zeit hinaus fährt
        Me.PanelDirection = False
        If Me.bgwPanelPopUp.IsBusy = False Then
            Me.bgwPanelPopUp.RunWorkerAsync()
        End If
    End Sub

    Private Sub TimerQRerneut_elapse() Handles timerQRerneut.Elapsed
        ' Sorgt dafür, dass der QRcode ausgeblendet wird, wenn 30sec seit dem letzten Bezahlvorgang vergehen
        pictureBoxQR.Invoke(Sub()
                                pictureBoxQR.Hide()
                            End Sub)
        Me.timerQRerneut.Stop()
    End Sub

    ''' <summary>
    ''' Fires every second and updates the date and time on both the item grid and the welcome
    ''' panel. AllesAusrichten also calls it directly so the labels are filled before the first
    ''' tick. Each label sits in its own Try so that a failed Invoke, for example on a disposed
    ''' form, does not skip the others.
    ''' </summary>
    Private Sub TimerUhr_elapse() Handles timerUhr.Elapsed

        ' Sobald vergangen wird der Text im Label geändert
        Try
            KundenDisplay.Invoke(Sub()
                                     KundenDisplay.LabelKundenGridDatum.Text = DateTime.Now.ToShortDateString
                                 End Sub)
        Catch ex As Exception
        End Try
        ' Sobald vergangen wird der Text im Label geändert
        Try
            KundenDisplay.Invoke(Sub()
                                     KundenDisplay.LabelKundenGridUhrzeit.Text = DateTime.Now.ToShortTimeString
                                 End Sub)
        Catch ex As Exception
        End Try
        ' Sobald vergangen wird der Text im Label geändert
        Try
            KundenDisplay.Invoke(Sub()
                                     KundenDisplay.LabelGutenTagDatum.Text = DateTime.Now.ToLongDateString
                                 End Sub)
        Catch ex As Exception
        End Try
        ' Sobald vergangen wird der Text im Label geändert
        Try
            KundenDisplay.Invoke(Sub()
                                     KundenDisplay.LabelGutenTagUhrzeit.Text = DateTime.Now.ToLongTimeString
                                 End Sub)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Bildschirmnummer counts screens from 1. ZeileAnzahl sets the row count and must be at least
    ''' 1, because AllesAusrichten divides by it and reads the last row label. Calls made after the
    ''' first one do nothing until KundenDisplayBeenden resets FirstStart.
    ''' </summary>
    Sub Initialisieren(Bildschirmnummer As Integer, ZeileAnzahl As Integer)

        ' ######################################################################################
        '
        ' Sorgt dafür, dass der Code nur einmal ausgeführt wird
        '
        ' ######################################################################################

        If FirstStart = True Then
            KundenDisplay = New Kundendisplay
            ' Timers are created stopped, with intervals of 1 s for the clock, 10 s for the
            ' thank-you switch, 30 s for the QR code, 10 s for the pop-up and 30 s for returning
            ' to the welcome panel.
            Me.timerUhr = New Timers.Timer(1000)
            Me.timerStartDisplay = New Timers.Timer(10000)
            Me.timerQRerneut = New Timers.Timer(30000)
            Me.timerPanelPopUp = New Timers.Timer(10000)
            Me.timerNeuerAbverkaufAbbruch = New Timers.Timer(30000)
            Me.bgwPanelPopUp = New System.ComponentModel.BackgroundWorker
            ANZAHLDERZEILEN = ZeileAnzahl
            ' Replaces the declared arrays with exactly ZeileAnzahl slots, indexes 0 to
            ' ZeileAnzahl - 1.
            ReDim LabelArrayMenge(ANZAHLDERZEILEN - 1)
            ReDim LabelArrayArtikelname(ANZAHLDERZEILEN - 1)
            ReDim LabelArrayPreis(ANZAHLDERZEILEN - 1)

            Me.bgwPanelPopUp.WorkerSupportsCancellation = True

            ' Diese Funktion sorgt dafür, dass die Uhr gleich angezeigt wird sobald Sie gestartet wurde
            Me.timerUhr.Start()
            Try
                ' Screen 2 maps to AllScreens(1). A number beyond the attached screens throws, and
                ' the form falls back to the first screen after the message.
                KundenDisplay.Location = Screen.AllScreens(Bildschirmnummer - 1).Bounds.Location
            Catch ex As Exception
                MsgBox("Der angegebene Bildschirm ist nicht vorhanden. Das Kundendisplay  wird auf dem Bildschirm 1 angezeigt.")
                KundenDisplay.Location = Screen.AllScreens(0).Bounds.Location
            End Try

            KundenDisplay.WindowState = FormWindowState.Maximized
            ' The welcome panel is the first thing shown.
            KundenDisplay.PanelGutenTag.BringToFront()
            KundenDisplay.Show()
            FirstStart = False
            ' Runs after Show and after the window is maximized, because every font and size in it
            ' is computed from the form's Width and Height.
            Me.AllesAusrichten()
            ' Limits the welcome text to the form width and a single line of its font height.
            KundenDisplay.LabelGutenTagText.MaximumSize = New Size(KundenDisplay.Width, KundenDisplay.LabelGutenTagText.Font.Height)
        End If
    End Sub

    ''' <summary>
    ''' Lays out all panels for the current form size. Fonts scale with the form height; at 1080 px,
    ''' for example, the title gets 1080/25 = 43.2 pt and the grid date 1080/20 = 54 pt. The order
    ''' matters: the row labels must exist before the date, time and total labels are placed beneath
    ''' the last row.
    ''' </summary>
    Private Sub AllesAusrichten()

        ' ######################################################################################
        '
        ' Sorgt dafür, dass sich jedes Steuerelement des Forms wie gewünscht anordnet
        '
        ' ######################################################################################

        TimerUhr_elapse()
        KundenDisplay.LabelTitel.Font = New Font("Verdana", KundenDisplay.Height / 25)
        KundenDisplay.LabelNachricht.Font = New Font("Verdana", KundenDisplay.Height / 40)
        ' Puts the message directly under the title.
        KundenDisplay.LabelNachricht.Location = New Point(KundenDisplay.LabelNachricht.Location.X, KundenDisplay.LabelTitel.Location.Y + KundenDisplay.LabelTitel.Height)
        ' The pop-up is half the form's width and tall enough to hold the title and message
        ' labels.
        KundenDisplay.PanelPopUp.Size = New Size(KundenDisplay.Width / 2, (KundenDisplay.LabelTitel.Location.Y + KundenDisplay.LabelTitel.Height) + KundenDisplay.LabelNachricht.Location.Y + KundenDisplay.LabelNachricht.Height)
        ' Centred horizontally with Y = -Height, so the panel starts fully above the top edge,
        ' which is where the worker's slide-in begins.
        KundenDisplay.PanelPopUp.Location = New Point(KundenDisplay.Width / 2 - KundenDisplay.PanelPopUp.Width / 2, 0 - KundenDisplay.PanelPopUp.Height)
        KundenDisplay.PanelKundenGridLogo.Size = New Size(KundenDisplay.Width, KundenDisplay.Height / 10)
        KundenDisplay.LabelKundenGridMitarbeiter.Invoke(Sub()
                                                            KundenDisplay.LabelKundenGridMitarbeiter.Font = New Font("Verdana", KundenDisplay.Height / 30)
                                                        End Sub)
        KundenDisplay.LabelKundenGridMitarbeiterName.Font = New Font("Verdana", KundenDisplay.Height / 30)
        KundenDisplay.LabelKundenGridDatum.Font = New Font("Verdana", KundenDisplay.Height / 20)
        KundenDisplay.LabelKundenGridUhrzeit.Font = New Font("Verdana", KundenDisplay.Height / 20)
        KundenDisplay.LabelKundenGridSumme.Font = New Font("Verdana", KundenDisplay.Height / 20)
        KundenDisplay.LabelKundenGridSummePreis.Font = New Font("Verdana", KundenDisplay.Height / 20)

        ' Within each row the Menge label must be built first, then Artikelname, then Preis.
        ' Artikelname takes its X and font from the Menge label, and Preis takes its X from
        ' Artikelname.
        For i As Integer = 0 To ANZAHLDERZEILEN - 1
            ' Entsprechende Anzahl an Labeln wird erzeugt
            LabelMengeErstellen(i)
            LabelArtikelnameErstellen(i)
            LabelPreisErstellen(i)
        Next
        ' Entsprechende Anzahl an Labeln wird ausgeblendet
        For Each Element As Label In LabelArrayMenge
            Element.Hide()
        Next
        ' Entsprechende Anzahl an Labeln wird ausgeblendet
        For Each Element As Label In LabelArrayArtikelname
            Element.Hide()
        Next
        ' Entsprechende Anzahl an Labeln wird ausgeblendet
        For Each Element As Label In LabelArrayPreis
            Element.Hide()
        Next

        KundenDisplay.Invoke(Sub()
                                 KundenDisplay.LabelKundenGridMitarbeiter.Location = New Point(0, KundenDisplay.PanelKundenGridLogo.Height)
                             End Sub)
        KundenDisplay.LabelKundenGridMitarbeiterName.Location = New Point(KundenDisplay.LabelKundenGridMitarbeiter.Width, KundenDisplay.PanelKundenGridLogo.Height)
        ' The bottom bar sits right below the last row label, so its Y depends on all rows having
        ' been stacked.
        KundenDisplay.LabelKundenGridDatum.Location = New Point(0, LabelArrayArtikelname(LabelArrayArtikelname.Length - 1).Location.Y + LabelArrayArtikelname(LabelArrayArtikelname.Length - 1).Height)
        KundenDisplay.LabelKundenGridUhrzeit.Location = New Point(KundenDisplay.LabelKundenGridDatum.Width, LabelArrayArtikelname(LabelArrayArtikelname.Length - 1).Location.Y + LabelArrayArtikelname(LabelArrayArtikelname.Length - 1).Height)
        ' The total is right-aligned to the form edge, and its caption is placed directly to its
        ' left.
        KundenDisplay.LabelKundenGridSummePreis.Location = New Point(KundenDisplay.Width - KundenDisplay.LabelKundenGridSummePreis.Width, LabelArrayArtikelname(LabelArrayArtikelname.Length - 1).Location.Y + LabelArrayArtikelname(LabelArrayArtikelname.Length - 1).Height)
        KundenDisplay.LabelKundenGridSumme.Location = New Point(KundenDisplay.LabelKundenGridSummePreis.Location.X - KundenDisplay.LabelKundenGridSumme.Width, LabelArrayArtikelname(LabelArrayArtikelname.Length - 1).Location.Y + LabelArrayArtikelname(LabelArrayArtikelname.Length - 1).Height)

        KundenDisplay.LabelGutenTagText.Font = New Font("Verdana", KundenDisplay.Height / 12)
        KundenDisplay.LabelGutenTagDatum.Font = New Font("Verdana", KundenDisplay.Height / 20)
        KundenDisplay.LabelGutenTagUhrzeit.Font = New Font("Verdana", KundenDisplay.Height / 20)
        ' Centres the greeting horizontally, with its bottom edge at a quarter of the panel
        ' height.
        KundenDisplay.LabelGutenTagText.Location = New Point(KundenDisplay.PanelGutenTag.Width / 2 - KundenDisplay.LabelGutenTagText.Width / 2, KundenDisplay.PanelGutenTag.Height / 4 - KundenDisplay.LabelGutenTagText.Height)
        KundenDisplay.LabelGutenTagDatum.Location = New Point(KundenDisplay.PanelGutenTag.Width / 2 - KundenDisplay.LabelGutenTagDatum.Width / 2, KundenDisplay.PanelGutenTag.Height / 3)
        KundenDisplay.LabelGutenTagUhrzeit.Location = New Point(KundenDisplay.PanelGutenTag.Width / 2 - KundenDisplay.LabelGutenTagUhrzeit.Width / 2, KundenDisplay.LabelGutenTagDatum.Location.Y + KundenDisplay.LabelGutenTagUhrzeit.Height)


        KundenDisplay.LabelGegebenZurueckPreisText.Font = New Font("Verdana", KundenDisplay.Height / 15)
        KundenDisplay.LabelGegebenZurueckPreis.Font = New Font("Verdana", KundenDisplay.Height / 15)
        KundenDisplay.LabelGegebenZurueckGegebenText.Font = New Font("Verdana", KundenDisplay.Height / 15)
        KundenDisplay.LabelGegebenZurueckGegeben.Font = New Font("Verdana", KundenDisplay.Height / 15)
        KundenDisplay.LabelGegebenZurueckZurueckText.Font = New Font("Verdana", KundenDisplay.Height / 15)
        KundenDisplay.LabelGegebenZurueckZurueck.Font = New Font("Verdana", KundenDisplay.Height / 15)
        KundenDisplay.LabelGegebenZurueckTrennung.Font = New Font("Verdana", KundenDisplay.Height / 15)

        ' The "given" caption ends at the panel's horizontal centre and is centred vertically. The
        ' other captions are stacked above and below it, and each value label starts where its
        ' caption ends.
        KundenDisplay.LabelGegebenZurueckGegebenText.Location = New Point(KundenDisplay.PanelGegebenZurueck.Width / 2 - KundenDisplay.LabelGegebenZurueckGegebenText.Width, KundenDisplay.PanelGegebenZurueck.Height / 2 - KundenDisplay.LabelGegebenZurueckGegebenText.Height / 2)
        ' Adding the width difference right-aligns a narrower caption. Example: "given" 300 px
        ' wide and this caption 250 px wide gives an offset of 50, so both right edges are at X +
        ' 300.
        KundenDisplay.LabelGegebenZurueckPreisText.Location = New Point(KundenDisplay.LabelGegebenZurueckGegebenText.Location.X + Math.Abs(KundenDisplay.LabelGegebenZurueckPreisText.Width - KundenDisplay.LabelGegebenZurueckGegebenText.Width), KundenDisplay.LabelGegebenZurueckGegebenText.Location.Y - KundenDisplay.LabelGegebenZurueckPreisText.Height)
        KundenDisplay.LabelGegebenZurueckZurueckText.Location = New Point(KundenDisplay.LabelGegebenZurueckGegebenText.Location.X + Math.Abs(KundenDisplay.LabelGegebenZurueckZurueckText.Width - KundenDisplay.LabelGegebenZurueckGegebenText.Width), KundenDisplay.LabelGegebenZurueckGegebenText.Location.Y + KundenDisplay.LabelGegebenZurueckZurueckText.Height + KundenDisplay.LabelGegebenZurueckTrennung.Height)
        KundenDisplay.LabelGegebenZurueckPreis.Location = New Point(KundenDisplay.LabelGegebenZurueckPreisText.Location.X + KundenDisplay.LabelGegebenZurueckPreisText.Width, KundenDisplay.LabelGegebenZurueckPreisText.Location.Y)
        KundenDisplay.LabelGegebenZurueckGegeben.Location = New Point(KundenDisplay.LabelGegebenZurueckGegebenText.Location.X + KundenDisplay.LabelGegebenZurueckGegebenText.Width, KundenDisplay.LabelGegebenZurueckGegebenText.Location.Y)
        KundenDisplay.LabelGegebenZurueckZurueck.Location = New Point(KundenDisplay.LabelGegebenZurueckZurueckText.Location.X + KundenDisplay.LabelGegebenZurueckZurueckText.Width, KundenDisplay.LabelGegebenZurueckZurueckText.Location.Y)
        ' Places the separator directly above the change amount.
        KundenDisplay.LabelGegebenZurueckTrennung.Location = New Point(KundenDisplay.LabelGegebenZurueckZurueck.Location.X, KundenDisplay.LabelGegebenZurueckZurueck.Location.Y - KundenDisplay.LabelGegebenZurueckTrennung.Height)


    End Sub

    ''' <summary>
    ''' Creates the price label of row i in the right-hand quarter of the grid.
    ''' LabelArtikelnameErstellen(i) must run first, because this label's X is taken from it.
    ''' </summary>
    Private Sub LabelPreisErstellen(i As Integer)
        ' Erstellt Preis Label

        LabelArrayPreis(i) = New Label
        LabelArrayPreis(i).Name = "LabelPreis" & i
        ' Row height is the grid height minus the logo, staff and total bars, divided by the row
        ' count. Example: (1000 - 100 - 50 - 50) / 10 = 80 px, which gives a 20 pt font on the
        ' next line.
        LabelArrayPreis(i).Size = New Size(KundenDisplay.PanelKundenGrid.Width * 0.25, (KundenDisplay.PanelKundenGrid.Height - KundenDisplay.PanelKundenGridLogo.Height - KundenDisplay.LabelKundenGridMitarbeiter.Height - KundenDisplay.LabelKundenGridSumme.Height) / ANZAHLDERZEILEN)
        LabelArrayPreis(i).Font = New Font("Verdana", LabelArrayPreis(i).Size.Height / 4)
        LabelArrayPreis(i).TextAlign = ContentAlignment.MiddleRight
        LabelArrayPreis(i).ForeColor = Color.White

        If i = 0 Then
            ' Row 0 starts under the logo and staff bars, and each later row starts where the row
            ' above ends.
            LabelArrayPreis(i).Location = New Point(LabelArrayArtikelname(i).Width + LabelArrayArtikelname(i).Location.X, KundenDisplay.PanelKundenGridLogo.Height + KundenDisplay.LabelKundenGridMitarbeiter.Height)
        Else
            LabelArrayPreis(i).Location = New Point(LabelArrayArtikelname(i).Width + LabelArrayArtikelname(i).Location.X, LabelArrayPreis(i - 1).Location.Y + LabelArrayPreis(i - 1).Height)
        End If

        If i Mod 2 = 0 Then
            LabelArrayPreis(i).BackColor = SOLLAVIABLAU
        Else
            LabelArrayPreis(i).BackColor = SOLLAVIAGRAU
        End If

        KundenDisplay.PanelKundenGrid.Controls.Add(LabelArrayPreis(i))
    End Sub

    Private Sub LabelArtikelnameErstellen(i As Integer)
        ' Erstellt Artikelname Label
        LabelArrayArtikelname(i) = New Label
        LabelArrayArtikelname(i).Name = "LabelArtikelname" & i
        ' The 7/12 width, together with the 1/6 of the amount column and the 1/4 of the price
        ' column, adds up to the full grid width.
        LabelArrayArtikelname(i).Size = New Size(KundenDisplay.PanelKundenGrid.Width * 0.5833333333333334, (KundenDisplay.PanelKundenGrid.Height - KundenDisplay.PanelKundenGridLogo.Height - KundenDisplay.LabelKundenGridMitarbeiter.Height - KundenDisplay.LabelKundenGridSumme.Height) / ANZAHLDERZEILEN)
        ' Reuses the font size of row 0's amount label, so LabelMengeErstellen(0) must already
        ' have run.
        LabelArrayArtikelname(i).Font = New Font("Verdana", LabelArrayMenge(0).Font.Size)
        LabelArrayArtikelname(i).FlatStyle = FlatStyle.Flat
        LabelArrayArtikelname(i).TextAlign = ContentAlignment.MiddleCenter
        LabelArrayArtikelname(i).ForeColor = Color.White
        ' Names too long for the column are cut off with an ellipsis instead of wrapping.
        LabelArrayArtikelname(i).AutoEllipsis = True

        If i = 0 Then
            LabelArrayArtikelname(i).Location = New Point(LabelArrayMenge(i).Width, KundenDisplay.PanelKundenGridLogo.Height + KundenDisplay.LabelKundenGridMitarbeiter.Height)
        Else
            LabelArrayArtikelname(i).Location = New Point(LabelArrayMenge(i).Width, LabelArrayArtikelname(i - 1).Location.Y + LabelArrayArtikelname(i - 1).Height)
        End If

        If i Mod 2 = 0 Then
            LabelArrayArtikelname(i).BackColor = SOLLAVIABLAU
        Else
            LabelArrayArtikelname(i).BackColor = SOLLAVIAGRAU
        End If


        KundenDisplay.PanelKundenGrid.Controls.Add(LabelArrayArtikelname(i))

    End Sub

    Private Sub LabelMengeErstellen(i As Integer)
        ' Erstellt Mengenlabel
        LabelArrayMenge(i) = New Label
        LabelArrayMenge(i).Name = "Label" & i
        ' The amount column takes the leftmost sixth of the grid width and uses the same row
        ' height formula as the other columns.
        LabelArrayMenge(i).Size = New Size(KundenDisplay.PanelKundenGrid.Width * 0.16666666666666666, (KundenDisplay.PanelKundenGrid.Height - KundenDisplay.PanelKundenGridLogo.Height - KundenDisplay.LabelKundenGridMitarbeiter.Height - KundenDisplay.LabelKundenGridSumme.Height) / ANZAHLDERZEILEN)
        ' Font size in points is a quarter of the row height in pixels.
        LabelArrayMenge(i).Font = New Font("Verdana", LabelArrayMenge(i).Size.Height / 4)
        LabelArrayMenge(i).TextAlign = ContentAlignment.MiddleCenter
        LabelArrayMenge(i).ForeColor = Color.White
        If i = 0 Then
            LabelArrayMenge(i).Location = New Point(0, KundenDisplay.PanelKundenGridLogo.Height + KundenDisplay.LabelKundenGridMitarbeiter.Height)
        Else
            LabelArrayMenge(i).Location = New Point(0, LabelArrayMenge(i - 1).Location.Y + LabelArrayMenge(i - 1).Height)
        End If


        ' Die Farben wechseln zeilenweise
        If i Mod 2 = 0 Then
            LabelArrayMenge(i).BackColor = SOLLAVIABLAU
        Else
            LabelArrayMenge(i).BackColor = SOLLAVIAGRAU
        End If


        KundenDisplay.PanelKundenGrid.Controls.Add(LabelArrayMenge(i))

    End Sub

    ''' <summary>
    ''' Switches back to the welcome panel. The timer is not stopped here, so it keeps firing every
    ''' 30 s until add, position, remove, edit or BonZurueck stops it.
    ''' </summary>
    Private Sub timerNeuerAbverkaufAbbruch_elapsed() Handles timerNeuerAbverkaufAbbruch.Elapsed
        ' Elapsed runs on a pool thread, so the panel switch goes through Invoke to the form's
        ' thread.
        KundenDisplay.Invoke(Sub()
                                 KundenDisplay.PanelGutenTag.BringToFront()

                             End Sub)
    End Sub

    ''' <summary>
    ''' Clears both item models and every row label, shows the empty grid, and starts the 30 s timer
    ''' that later brings back the welcome panel. BonParken uses the same routine.
    ''' </summary>
    Public Sub Neuer_Abverkauf()

        ' ######################################################################################
        '
        ' Dient zum leeren der Label
        '
        ' ######################################################################################

        For Each Element As Label In LabelArrayMenge
            Element.Text = ""
            Element.Hide()
        Next
        For Each Element As Label In LabelArrayArtikelname
            Element.Text = ""
            Element.Hide()
        Next
        For Each Element As Label In LabelArrayPreis
            Element.Text = ""
            Element.Hide()
        Next

        Me.ArtList.Clear()
        Me.ArrayMenge.Clear()
        Me.ArrayArtikelname.Clear()
        Me.ArrayPreis.Clear()
        Me.ArrayDurchgestrichen.Clear()
        ' These texts are literal strings with a decimal comma and are not formatted from a
        ' number.
        KundenDisplay.LabelGegebenZurueckGegeben.Text = "0,00"
        KundenDisplay.LabelKundenGridSummePreis.Text = "0,00"
        KundenDisplay.PanelKundenGrid.BringToFront()

        ' pictureBoxQR is Nothing until the first QR code has been shown. The resulting exception
        ' is swallowed, so a new sale before any payment still works.
        Try
            pictureBoxQR.Image = Nothing
        Catch ex As Exception
        End Try

        ' The next add, position, remove, edit or BonZurueck stops this timer again.
        Me.timerNeuerAbverkaufAbbruch.Start()

    End Sub

    ''' <summary>
    ''' Appends one line at the same index in all three parallel lists. The line's 1-based position
    ''' for remove and edit is therefore the list count after the append.
    ''' </summary>
    Sub add(ByVal menge As Double, ByVal artikelname As String, ByVal preis As Double)

        ' ######################################################################################
        '
        ' Fügt neue Elemente hinzu
        '
        ' ######################################################################################

        KundenDisplay.PanelKundenGrid.BringToFront()
        ' Stops the return to the welcome panel once items arrive.
        Me.timerNeuerAbverkaufAbbruch.Stop()
        Me.ArrayMenge.Add(menge)
        Me.ArrayArtikelname.Add(artikelname)
        Me.ArrayPreis.Add(preis)
        Me.AnzeigeSchreiben()
    End Sub

    ''' <summary>
    ''' Deletes the line at the 1-based position from all three lists and redraws. Returns -1 when
    ''' RemoveAt throws for an out-of-range position, and 1 otherwise.
    ''' </summary>
    Function remove(ByVal position As Integer)

        ' ######################################################################################
        '
        ' Löschen ganzer Elemente
        '
        ' ######################################################################################

        KundenDisplay.PanelKundenGrid.BringToFront()
        Me.timerNeuerAbverkaufAbbruch.Stop()
        ' ArrayDurchgestrichen holds 0-based indexes while position is 1-based, so the removed
        ' line has index position - 1. Its own strike goes with it, and struck entries stored
        ' after it are moved down by one so they stay aligned with the shortened lists.
        Me.ArrayDurchgestrichen.Remove(position - 1)
        For i = 0 To Me.ArrayDurchgestrichen.Count - 1
            If Me.ArrayDurchgestrichen(i) > position - 1 Then
                Me.ArrayDurchgestrichen(i) -= 1
            End If
        Next

        Try
            ' The first RemoveAt is the one that throws for a bad position, before any list has
            ' changed, so the three lists keep equal lengths.
            Me.ArrayMenge.RemoveAt(position - 1)
            Me.ArrayArtikelname.RemoveAt(position - 1)
            Me.ArrayPreis.RemoveAt(position - 1)
        Catch ex As Exception
            Return -1
        End Try
        Me.AnzeigeSchreiben()
        Return 1
    End Function

    ''' <summary>
    ''' An empty Artikelnummer strikes the row out and leaves its values unchanged. Otherwise the
    ''' strike is removed, the pop-up shows if the line is off screen and changed, and the values
    ''' are overwritten. Returns -1 when the position of a changed line is out of range, otherwise 1.
    ''' </summary>
    Function edit(ByVal Artikelnummer As String, ByVal position As Integer, ByVal menge As Double, ByVal artikelname As String, ByVal preis As Double)

        ' ######################################################################################
        '
        ' Elemente bearbeiten
        '
        ' ######################################################################################

        KundenDisplay.PanelKundenGrid.BringToFront()
        ' Keeps the welcome panel away while lines are being edited.
        Me.timerNeuerAbverkaufAbbruch.Stop()

        ' An empty article number only records the 0-based index as struck out. AnzeigeSchreiben
        ' then strikes that row and leaves its price out of the total.
        If Artikelnummer = "" Then
            ' Sobald eine leere Artikelnummer eingegeben wurde, wird der Text des Label durchgestrichen
            Me.ArrayDurchgestrichen.Add(position - 1)
        Else
            ' Clears any strike recorded for this line so it shows in regular style and counts in
            ' the total again.
            Try
                For i = 0 To Me.ArrayDurchgestrichen.Count
                    If Me.ArrayDurchgestrichen(i) = position - 1 Then
                        Me.ArrayDurchgestrichen.RemoveAt(i)
                    End If
                Next
            Catch ex As Exception
            End Try
            Try
                ' Count - position >= rows means at least that many newer lines exist, so this
                ' line is above the visible window. Example: with 12 lines and 10 rows, position 2
                ' gives 10 and shows the pop-up, while position 3 gives 9 and is still on screen.
                If (Me.ArrayMenge(position - 1) <> menge.ToString Or Me.ArrayArtikelname(position - 1) <> artikelname Or Me.ArrayPreis(position - 1) <> preis.ToString) And Me.ArrayMenge.Count - position >= Me.ANZAHLDERZEILEN Then
                    KundenDisplay.LabelTitel.Text = "Änderung!"
                    ' The old values come from the lists before they are overwritten on the lines
                    ' below.
                    KundenDisplay.LabelNachricht.Text = "Von: " & Me.ArrayMenge(position - 1) & "," & Me.ArrayArtikelname(position - 1) & "," & Me.ArrayPreis(position - 1) & vbNewLine & "In: " & menge & "," & artikelname & "," & preis

                    Me.PanelDirection = True
                    If Me.bgwPanelPopUp.IsBusy = False Then
                        Me.bgwPanelPopUp.RunWorkerAsync()

                    Else
                        Me.timerPanelPopUp.Stop()
                        Me.PanelDirection = True
                        Do Until KundenDisplay.PanelPopUp.Location.Y > 0
                            KundenDisplay.PanelPopUp.Invoke(Sub()
                                                                KundenDisplay.PanelPopUp.Location = New Point(KundenDisplay.PanelPopUp.Location.X, KundenDisplay.PanelPopUp.Location.Y + 1)
                                                            End Sub)
                        Loop
                    End If
                    KundenDisplay.PanelPopUp.Show()
                    KundenDisplay.PanelPopUp.BringToFront()
                    Me.timerPanelPopUp.Start()
                End If
                ' An out-of-range position throws on the first comparison above, so nothing is
                ' written and the method returns -1.
                Me.ArrayMenge(position - 1) = menge
                Me.ArrayArtikelname(position - 1) = artikelname
                Me.ArrayPreis(position - 1) = preis
            Catch ex As Exception
                Return -1
            End Try
        End If
        Me.AnzeigeSchreiben()
        Return 1
    End Function


    ''' <summary>
    ''' Renders ArtList. Lines with an empty amount or price are skipped, and the first rows-count
    ''' entries are taken, which are the highest positions. They are reversed so row 0 holds the
    ''' oldest visible line and the newest sits lowest.
    ''' </summary>
    Private Sub AnzeigeSchreiben2()

        Summe = 0

        ' Example: positions 1 to 12 with 10 rows takes 12 down to 3, and after reversing, row 0
        ' shows position 3.
        Dim AktuelleArtikel = ArtList.Where(Function(a) a.menge <> "" And a.preis <> "").Take(ANZAHLDERZEILEN).Reverse
        ' Array wird von Hinten bis vorne abgearbeitet. Somit werden Sie dann von vorne nach hinten ausgedruckt
        For i = 0 To AktuelleArtikel.Count - 1

            Dim menge As String
            ' Picks the i-th entry of the reversed sequence, so row i and the entry index stay in
            ' step.
            menge = AktuelleArtikel.Select(Function(po) po.menge.ToString()).ElementAtOrDefault(i).ToString()

            Dim artikelname As String
            Try
                artikelname = AktuelleArtikel.Select(Function(po) po.artikelname.ToString()).ElementAtOrDefault(i).ToString()
            Catch ex As Exception

            End Try


            Dim preis As String
            preis = AktuelleArtikel.Select(Function(po) po.preis.ToString()).ElementAtOrDefault(i).ToString()

            LabelArrayMenge(i).Text = menge
            LabelArrayArtikelname(i).Text = artikelname
            ' The price string is parsed with Double.Parse under the current culture, so a price
            ' text that does not parse that way throws here.
            LabelArrayPreis(i).Text = Format(Double.Parse(preis), "0.00") & " " & Waehrung

            LabelArrayMenge(i).Show()
            LabelArrayArtikelname(i).Show()
            LabelArrayPreis(i).Show()
        Next

        ' The total covers every line with an amount and price, not only the visible rows.
        Summe = ArtList.Where(Function(a) a.menge <> "" And a.preis <> "").Sum(Function(po) Double.Parse(po.preis))


        KundenDisplay.LabelKundenGridSummePreis.Text = Format(Summe, "0.00")
        ' Recomputes the X from the label's current width after the text change, so the total
        ' stays flush with the form's right edge, with its caption to the left.
        KundenDisplay.LabelKundenGridSummePreis.Location = New Point(KundenDisplay.Width - KundenDisplay.LabelKundenGridSummePreis.Width, KundenDisplay.LabelKundenGridSummePreis.Location.Y)
        KundenDisplay.LabelKundenGridSumme.Location = New Point(KundenDisplay.LabelKundenGridSummePreis.Location.X - KundenDisplay.LabelKundenGridSumme.Width, KundenDisplay.LabelKundenGridSumme.Location.Y)


        ' Nicht Benötigte Label werden ausgeblendet.
        For i = AktuelleArtikel.Count To ANZAHLDERZEILEN - 1
            ' Rows below the filled ones are hidden when the list has fewer lines than rows.
            LabelArrayMenge(i).Hide()
            LabelArrayArtikelname(i).Hide()
            LabelArrayPreis(i).Hide()
        Next

    End Sub


    ''' <summary>
    ''' Renders the parallel lists, filling rows from the bottom row upward. Row i gets a line only
    ''' if the lists are long enough to reach it, and teiler counts the lines already placed from
    ''' the newest one. Example: 3 lines and 5 rows leaves rows 4 and 3 empty and fills rows 2, 1
    ''' and 0 with indexes 2, 1 and 0. With 8 lines, rows 4 down to 0 show indexes 7 down to 3.
    ''' </summary>
    Private Sub AnzeigeSchreiben()

        Me.Summe = 0
        Dim teiler As Integer = 0
        For i = ANZAHLDERZEILEN - 1 To 0 Step -1
            ' ANZAHLDERZEILEN ist die Höchstmenge an Labeln. Es muss aber nicht immer die angemerkte Menge an Zeilen vorhanden und ausgefüllt sein.
            ' Array wird also von hinten angefangen "abgearbeitet"
            If Me.ArrayMenge.Count - 1 - i < 0 Or Me.ArrayArtikelname.Count - 1 - i < 0 Or Me.ArrayPreis.Count - 1 - i < 0 Then
                ' LabelArrayLösch Funktion. Notwendig, wenn ein Artikel gestrichen wurde.
                Me.LabelArrayMenge(i).Text = ""
                ' Clearing the text as well keeps a shortened list from leaving old text in a
                ' reused row.
                Me.LabelArrayMenge(i).Hide()
                Me.LabelArrayArtikelname(i).Text = ""
                Me.LabelArrayArtikelname(i).Hide()
                Me.LabelArrayPreis(i).Text = ""
                Me.LabelArrayPreis(i).Hide()
            Else
                ' Der gelöschte Text soll durchgestrichen werden
                Try
                    ' ArrayArtikelname.Count - 1 - teiler is the list index of the line in this
                    ' row. The style is set either way, so a row that shows an unstruck line drops
                    ' an earlier strikeout.
                    If Me.ArrayDurchgestrichen.Contains(ArrayArtikelname.Count - 1 - teiler) Then
                        Me.LabelArrayArtikelname(i).Font = New Font(Me.LabelArrayArtikelname(i).Font, FontStyle.Strikeout)
                        Me.LabelArrayMenge(i).Font = New Font(Me.LabelArrayMenge(i).Font, FontStyle.Strikeout)
                        Me.LabelArrayPreis(i).Font = New Font(Me.LabelArrayPreis(i).Font, FontStyle.Strikeout)
                    Else
                        Me.LabelArrayArtikelname(i).Font = New Font(Me.LabelArrayArtikelname(i).Font, FontStyle.Regular)
                        Me.LabelArrayMenge(i).Font = New Font(Me.LabelArrayMenge(i).Font, FontStyle.Regular)
                        Me.LabelArrayPreis(i).Font = New Font(Me.LabelArrayPreis(i).Font, FontStyle.Regular)
                    End If
                Catch ex As Exception

                End Try


                Me.LabelArrayMenge(i).Text = Me.ArrayMenge(Me.ArrayMenge.Count - 1 - teiler)
                Me.LabelArrayMenge(i).Show()
                Me.LabelArrayArtikelname(i).Text = Me.ArrayArtikelname(Me.ArrayArtikelname.Count - 1 - teiler).ToString
                Me.LabelArrayArtikelname(i).Show()
                ' Indexed by the name list's count, which matches the price list as long as the
                ' three lists stay the same length.
                Me.LabelArrayPreis(i).Text = Format(Me.ArrayPreis(Me.ArrayArtikelname.Count - 1 - teiler), "0.00") & " " & Waehrung

                Me.LabelArrayPreis(i).Show()
                teiler += 1
            End If
        Next


        ' Struck-out line indexes are left out of the total. Example: prices 2.50, 1.00 and 3.00
        ' with index 1 struck out give 5.50.
        For i As Integer = 0 To Me.ArrayPreis.Count - 1
            If Me.ArrayDurchgestrichen.Count = 0 Then
                Me.Summe += Me.ArrayPreis(i)
            Else
                If Not Me.ArrayDurchgestrichen.Contains(i) Then
                    ' Wenn ein Artikel durchgestrichen ist, so wird er nicht summiert
                    Me.Summe += Me.ArrayPreis(i)
                End If
            End If
        Next

        ' Re-anchors the total and its caption to the right edge after the new text is set.
        KundenDisplay.LabelKundenGridSummePreis.Text = Format(Summe, "0.00")
        KundenDisplay.LabelKundenGridSummePreis.Location = New Point(KundenDisplay.Width - KundenDisplay.LabelKundenGridSummePreis.Width, KundenDisplay.LabelKundenGridSummePreis.Location.Y)
        KundenDisplay.LabelKundenGridSumme.Location = New Point(KundenDisplay.LabelKundenGridSummePreis.Location.X - KundenDisplay.LabelKundenGridSumme.Width, KundenDisplay.LabelKundenGridSumme.Location.Y)

    End Sub

    ''' <summary>
    ''' A mismatch with the last computed Summe, compared in whole cents, only shows a message.
    ''' The payment panel appears regardless.
    ''' </summary>
    Sub Bezahlen(gesamtpreis As Double)

        ' ######################################################################################
        '
        ' Preis wird angezeigt. Gesamtpreis muss optimalerweise die angezeigte Summe am Terminal sein. Zum Überprüfen, ob alles korrekt läuft.
        '
        ' ######################################################################################

        If Math.Round(gesamtpreis, 2) <> Math.Round(Me.Summe, 2) Then
            MsgBox("Summen stimmen nicht überein. Bitte überprüfen Sie die Ergebnisse.")
        End If

        ' Switches to the payment panel and keeps the amount for Gegeben to compute the change
        ' from.
        KundenDisplay.PanelGegebenZurueck.BringToFront()
        KundenDisplay.LabelGegebenZurueckPreis.Text = Format(gesamtpreis, "0.00")
        GESAMTPREISIntern = gesamtpreis

    End Sub

    ''' <summary>
    ''' Change is the amount given minus the total from Bezahlen. Example: 20 - 12.50 shows 7.50,
    ''' and giving less than the total shows a negative value.
    ''' </summary>
    Sub Gegeben(gegeben As Double)
        ' ######################################################################################
        '
        ' Der gegebene Betrag wird reguliert und die Zurückgegebene Menge wird berechnet
        '
        ' ######################################################################################

        KundenDisplay.LabelGegebenZurueckGegeben.Text = Format(gegeben, "0.00")
        KundenDisplay.LabelGegebenZurueckZurueck.Text = Format(gegeben - GESAMTPREISIntern, "0.00")

    End Sub

    ''' <summary>
    ''' Replaces the QR code's PictureBox with a new one on the payment panel. After 10 s
    ''' timerStartDisplay brings the welcome panel to the front.
    ''' </summary>
    Sub BezahlVorgangAbgeschlossen(QRcode As Image)

        ' ######################################################################################
        '
        ' Nachdem Bezahlvorgang wird der QRCode erstellt und ein Timer eingestellt, wann das Label DankeSchön angezeigt werden soll
        '
        ' ######################################################################################

        If Me.pictureBoxQR IsNot Nothing Then Me.pictureBoxQR.Dispose()
        ' Disposing the old PictureBox removes it from the form, so only one QR code is shown at a
        ' time.
        Me.pictureBoxQR = New PictureBox
        Me.pictureBoxQR.Name = "PictureBoxQR"
        KundenDisplay.PanelGegebenZurueck.Controls.Add(Me.pictureBoxQR)
        Me.pictureBoxQR.BringToFront()
        Me.pictureBoxQR.Image = QRcode
        ' AutoSize sets the box to the image size, which the placement below needs in order to put
        ' it in the panel's bottom-right corner.
        Me.pictureBoxQR.SizeMode = PictureBoxSizeMode.AutoSize
        Me.pictureBoxQR.Location = New Point(KundenDisplay.PanelGegebenZurueck.Width - pictureBoxQR.Width, KundenDisplay.PanelGegebenZurueck.Height - pictureBoxQR.Height)
        ' The thank-you switch happens once, because the elapsed handler stops this timer.
        Me.timerStartDisplay.Start()
    End Sub


    ''' <summary>
    ''' Stopping the timer keeps it from repeating, so each payment triggers a single switch to the
    ''' welcome panel.
    ''' </summary>
    Private Sub timerStartDisplay_Elapsed() Handles timerStartDisplay.Elapsed
        ' Anzeige Panel DankeSchön
        KundenDisplay.PanelGutenTag.Invoke(Sub()
                                               KundenDisplay.PanelGutenTag.BringToFront()
                                           End Sub)
        Me.timerStartDisplay.Stop()
    End Sub


    ''' <summary>
    ''' Replaces the parallel lists with the given lines and clears all strikes, so a recalled
    ''' receipt shows every line unstruck. The three lists must have equal lengths, because
    ''' AnzeigeSchreiben reads them at the same index. ArtList is not touched.
    ''' </summary>
    Sub BonZurueck(ByVal arrayMengeUeber As ArrayList, ByVal arrayArtikelnameUeber As ArrayList, ByVal arrayPreisUeber As ArrayList)

        ' ######################################################################################
        '
        ' Funktion, mit der ein Bon wieder zurückgeholt wird.
        '
        ' ######################################################################################

        Me.ArrayMenge.Clear()
        Me.ArrayArtikelname.Clear()
        Me.ArrayPreis.Clear()
        Me.ArrayDurchgestrichen.Clear()
        ' Each element is added to this class's own lists, so later changes to the caller's
        ' ArrayLists do not change the display.
        For Each Element As Object In arrayMengeUeber
            Me.ArrayMenge.Add(Element)
        Next

        For Each Element As Object In arrayArtikelnameUeber
            Me.ArrayArtikelname.Add(Element)
        Next

        For Each Element As Object In arrayPreisUeber
            Me.ArrayPreis.Add(Element)
        Next
        Me.AnzeigeSchreiben()
        KundenDisplay.PanelKundenGrid.BringToFront()
        ' Stops any pending return to the welcome panel left over from Neuer_Abverkauf.
        Me.timerNeuerAbverkaufAbbruch.Stop()

    End Sub

    Sub BonParken()
        ' Clears the display just as a new sale does, including the 30 s return to the welcome
        ' panel.
        Me.Neuer_Abverkauf()
    End Sub

    ''' <summary>
    ''' Shows the QR code centred on the whole form, in front of the panels, in place of the
    ''' last one. timerQRerneut hides it 30 s later.
    ''' </summary>
    Sub QRerneutZeigen(QRCode As Image)
        If Me.pictureBoxQR IsNot Nothing Then Me.pictureBoxQR.Dispose()
        Me.pictureBoxQR = New PictureBox
        pictureBoxQR.Name = "pictureBoxQRerneut"
        ' The box is added to the form itself, not to a panel, so it stays visible whichever panel
        ' is in front.
        Me.pictureBoxQR.Show()
        KundenDisplay.Controls.Add(Me.pictureBoxQR)
        Me.pictureBoxQR.BringToFront()
        Me.pictureBoxQR.SizeMode = PictureBoxSizeMode.AutoSize
        ' Legt die Größe des PictureBox automatisch an die Größe es Bildes an
        Me.pictureBoxQR.Image = QRCode
        ' Centres the box on the form. Example: a 300 px image on a 1920 x 1080 form lands at
        ' (810, 390).
        Me.pictureBoxQR.Location = New Point(KundenDisplay.Width / 2 - Me.pictureBoxQR.Width / 2, KundenDisplay.Height / 2 - Me.pictureBoxQR.Height / 2)
        ' Zentriert die pictureBox
        Me.timerQRerneut.Start()
    End Sub

    Sub MitarbeiterName_Setzen(mitarbeiter As String)
        ' Sets the staff name shown next to the staff caption on the item grid.
        KundenDisplay.LabelKundenGridMitarbeiterName.Text = mitarbeiter
    End Sub

    Sub BegruessungsText_Setzen(Begruessung As String)
        ' Re-centres the greeting with the same formula as AllesAusrichten, because its width can
        ' change with the new text.
        KundenDisplay.LabelGutenTagText.Text = Begruessung
        KundenDisplay.LabelGutenTagText.TextAlign = ContentAlignment.MiddleCenter
        KundenDisplay.LabelGutenTagText.Location = New Point(KundenDisplay.PanelGutenTag.Width / 2 - KundenDisplay.LabelGutenTagText.Width / 2, KundenDisplay.PanelGutenTag.Height / 4 - KundenDisplay.LabelGutenTagText.Height)
    End Sub

    ''' <summary>
    ''' Stops and disposes every timer, the worker and the form. It must follow an Initialisieren.
    ''' Resetting FirstStart lets a later Initialisieren build a fresh form, timers and row labels.
    ''' </summary>
    Sub KundenDisplayBeenden()
        FirstStart = True
        Me.timerUhr.Stop()
        Me.timerUhr.Dispose()
        Me.timerStartDisplay.Stop()
        Me.timerStartDisplay.Dispose()
        Me.timerQRerneut.Stop()
        Me.timerQRerneut.Dispose()
        Me.timerPanelPopUp.Stop()
        Me.timerPanelPopUp.Dispose()
        Me.timerNeuerAbverkaufAbbruch.Stop()
        Me.timerNeuerAbverkaufAbbruch.Dispose()
        Me.bgwPanelPopUp.WorkerSupportsCancellation = True
        Me.bgwPanelPopUp.CancelAsync()
        Me.bgwPanelPopUp.Dispose()
        KundenDisplay.Dispose()
    End Sub
End Class
