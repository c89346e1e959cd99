<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One thread with a running message loop, as in the point-of-sale program. The tests hand their
''' calls to it, so the display's timers and worker find a loop for their Invoke calls.
''' </summary>
Module Oberflaeche
    Private ReadOnly Bote As Control = Starten()

    Private Function Starten() As Control
        Dim bereit As New ManualResetEvent(False)
        Dim ziel As Control = Nothing
        Dim faden As New Thread(Sub()
                                    ziel = New Control()
                                    ziel.CreateControl()
                                    Dim h = ziel.Handle
                                    bereit.Set()
                                    Application.Run()
                                End Sub)
        faden.IsBackground = True
        faden.Start()
        bereit.WaitOne()
        Return ziel
    End Function

    Public Sub Ausfuehren(aktion As Action)
        Bote.Invoke(aktion)
    End Sub

    Public Function Lesen(Of T)(abfrage As Func(Of T)) As T
        Return CType(Bote.Invoke(abfrage), T)
    End Function

    ''' <summary>
    ''' Runs the call and closes every message box that it opens; returns their number.
    ''' </summary>
    Public Function MitMeldung(aktion As Action) As Integer
        Dim gezeigt = 0
        Ausfuehren(Sub()
                       Dim schliesser As New Windows.Forms.Timer With {.Interval = 100}
                       AddHandler schliesser.Tick, Sub()
                                                       For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                                           If Not TypeOf f Is Kundendisplay.Kundendisplay Then
                                                               gezeigt += 1
                                                               f.Close()
                                                           End If
                                                       Next
                                                   End Sub
                       schliesser.Start()
                       aktion()
                       schliesser.Dispose()
                   End Sub)
        Return gezeigt
    End Function

    Public Function Warten(bedingung As Func(Of Boolean), sekunden As Double) As Boolean
        Dim ende = DateTime.Now.AddSeconds(sekunden)
        Do Until Lesen(bedingung)
            If DateTime.Now > ende Then Return False
            Thread.Sleep(50)
        Loop
        Return True
    End Function

    Public Function Neu(zeilen As Integer) As Kundendisplay.CustomerDisplayController
        Dim anzeige As New Kundendisplay.CustomerDisplayController With {.Waehrung = "EUR"}
        Ausfuehren(Sub() anzeige.Initialisieren(1, zeilen))
        Return anzeige
    End Function

    Public Sub Beenden(anzeige As Kundendisplay.CustomerDisplayController)
        Ausfuehren(Sub() anzeige.KundenDisplayBeenden())
    End Sub

    ''' <summary>
    ''' The visible rows from top to bottom as "menge|name|preis", struck rows marked with "~".
    ''' </summary>
    Public Function Zeilen(anzeige As Kundendisplay.CustomerDisplayController) As String()
        Return Lesen(Function()
                         Dim grid = anzeige.KundenDisplay.PanelKundenGrid
                         Dim liste As New List(Of String)
                         Dim i = 0
                         Do While grid.Controls.ContainsKey("Label" & i)
                             Dim name = grid.Controls("LabelArtikelname" & i)
                             If name.Visible Then
                                 liste.Add(If(name.Font.Strikeout, "~", "") & grid.Controls("Label" & i).Text & "|" & name.Text & "|" & grid.Controls("LabelPreis" & i).Text)
                             End If
                             i += 1
                         Loop
                         Return liste.ToArray()
                     End Function)
    End Function

    Public Function Summe(anzeige As Kundendisplay.CustomerDisplayController) As String
        Return Lesen(Function() anzeige.KundenDisplay.LabelKundenGridSummePreis.Text)
    End Function

    ''' <summary>
    ''' The panel in front of the others.
    ''' </summary>
    Public Function Vorne(anzeige As Kundendisplay.CustomerDisplayController) As String
        Return Lesen(Function() anzeige.KundenDisplay.Controls.OfType(Of Panel).First(Function(p) p.Dock = DockStyle.Fill).Name)
    End Function

    ''' <summary>
    ''' Shortens one of the display's countdowns after checking its length, so a test waits
    ''' less than the real 10 or 30 seconds.
    ''' </summary>
    Public Sub Verkuerzen(anzeige As Kundendisplay.CustomerDisplayController, name As String, millisekunden As Double)
        Dim timer = CType(GetType(Kundendisplay.CustomerDisplayController).GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(anzeige), Timers.Timer)
        Assert.Equal(millisekunden, timer.Interval)
        timer.Interval = 300
    End Sub
End Module
