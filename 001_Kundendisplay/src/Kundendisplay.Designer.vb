<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Kundendisplay
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Kundendisplay))
        Me.PanelKundenGrid = New System.Windows.Forms.Panel()
        Me.LabelKundenGridMitarbeiterName = New System.Windows.Forms.Label()
        Me.PanelKundenGridLogo = New System.Windows.Forms.Panel()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.LabelKundenGridSummePreis = New System.Windows.Forms.Label()
        Me.LabelKundenGridSumme = New System.Windows.Forms.Label()
        Me.LabelKundenGridUhrzeit = New System.Windows.Forms.Label()
        Me.LabelKundenGridDatum = New System.Windows.Forms.Label()
        Me.LabelKundenGridMitarbeiter = New System.Windows.Forms.Label()
        Me.PanelGutenTag = New System.Windows.Forms.Panel()
        Me.LabelGutenTagUhrzeit = New System.Windows.Forms.Label()
        Me.PanelGutenTagLogo = New System.Windows.Forms.Panel()
        Me.PictureBoxGutenTag = New System.Windows.Forms.PictureBox()
        Me.LabelGutenTagDatum = New System.Windows.Forms.Label()
        Me.LabelGutenTagText = New System.Windows.Forms.Label()
        Me.PanelGegebenZurueck = New System.Windows.Forms.Panel()
        Me.LabelGegebenZurueckTrennung = New System.Windows.Forms.Label()
        Me.LabelGegebenZurueckZurueck = New System.Windows.Forms.Label()
        Me.LabelGegebenZurueckGegeben = New System.Windows.Forms.Label()
        Me.LabelGegebenZurueckPreis = New System.Windows.Forms.Label()
        Me.LabelGegebenZurueckZurueckText = New System.Windows.Forms.Label()
        Me.LabelGegebenZurueckGegebenText = New System.Windows.Forms.Label()
        Me.LabelGegebenZurueckPreisText = New System.Windows.Forms.Label()
        Me.PanelPopUp = New System.Windows.Forms.Panel()
        Me.LabelNachricht = New System.Windows.Forms.Label()
        Me.LabelTitel = New System.Windows.Forms.Label()
        Me.PanelKundenGrid.SuspendLayout()
        Me.PanelKundenGridLogo.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelGutenTag.SuspendLayout()
        Me.PanelGutenTagLogo.SuspendLayout()
        CType(Me.PictureBoxGutenTag, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelGegebenZurueck.SuspendLayout()
        Me.PanelPopUp.SuspendLayout()
        Me.SuspendLayout()
        '
        'PanelKundenGrid
        '
        Me.PanelKundenGrid.Controls.Add(Me.LabelKundenGridMitarbeiterName)
        Me.PanelKundenGrid.Controls.Add(Me.PanelKundenGridLogo)
        Me.PanelKundenGrid.Controls.Add(Me.LabelKundenGridSummePreis)
        Me.PanelKundenGrid.Controls.Add(Me.LabelKundenGridSumme)
        Me.PanelKundenGrid.Controls.Add(Me.LabelKundenGridUhrzeit)
        Me.PanelKundenGrid.Controls.Add(Me.LabelKundenGridDatum)
        Me.PanelKundenGrid.Controls.Add(Me.LabelKundenGridMitarbeiter)
        resources.ApplyResources(Me.PanelKundenGrid, "PanelKundenGrid")
        Me.PanelKundenGrid.Name = "PanelKundenGrid"
        '
        'LabelKundenGridMitarbeiterName
        '
        resources.ApplyResources(Me.LabelKundenGridMitarbeiterName, "LabelKundenGridMitarbeiterName")
        Me.LabelKundenGridMitarbeiterName.Name = "LabelKundenGridMitarbeiterName"
        '
        'PanelKundenGridLogo
        '
        Me.PanelKundenGridLogo.Controls.Add(Me.PictureBox1)
        resources.ApplyResources(Me.PanelKundenGridLogo, "PanelKundenGridLogo")
        Me.PanelKundenGridLogo.Name = "PanelKundenGridLogo"
        '
        'PictureBox1
        '
        resources.ApplyResources(Me.PictureBox1, "PictureBox1")
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.TabStop = False
        '
        'LabelKundenGridSummePreis
        '
        resources.ApplyResources(Me.LabelKundenGridSummePreis, "LabelKundenGridSummePreis")
        Me.LabelKundenGridSummePreis.Name = "LabelKundenGridSummePreis"
        '
        'LabelKundenGridSumme
        '
        resources.ApplyResources(Me.LabelKundenGridSumme, "LabelKundenGridSumme")
        Me.LabelKundenGridSumme.Name = "LabelKundenGridSumme"
        '
        'LabelKundenGridUhrzeit
        '
        resources.ApplyResources(Me.LabelKundenGridUhrzeit, "LabelKundenGridUhrzeit")
        Me.LabelKundenGridUhrzeit.Name = "LabelKundenGridUhrzeit"
        '
        'LabelKundenGridDatum
        '
        resources.ApplyResources(Me.LabelKundenGridDatum, "LabelKundenGridDatum")
        Me.LabelKundenGridDatum.Name = "LabelKundenGridDatum"
        '
        'LabelKundenGridMitarbeiter
        '
        resources.ApplyResources(Me.LabelKundenGridMitarbeiter, "LabelKundenGridMitarbeiter")
        Me.LabelKundenGridMitarbeiter.Name = "LabelKundenGridMitarbeiter"
        '
        'PanelGutenTag
        '
        Me.PanelGutenTag.Controls.Add(Me.LabelGutenTagUhrzeit)
        Me.PanelGutenTag.Controls.Add(Me.PanelGutenTagLogo)
        Me.PanelGutenTag.Controls.Add(Me.LabelGutenTagDatum)
        Me.PanelGutenTag.Controls.Add(Me.LabelGutenTagText)
        resources.ApplyResources(Me.PanelGutenTag, "PanelGutenTag")
        Me.PanelGutenTag.Name = "PanelGutenTag"
        '
        'LabelGutenTagUhrzeit
        '
        resources.ApplyResources(Me.LabelGutenTagUhrzeit, "LabelGutenTagUhrzeit")
        Me.LabelGutenTagUhrzeit.Name = "LabelGutenTagUhrzeit"
        '
        'PanelGutenTagLogo
        '
        Me.PanelGutenTagLogo.Controls.Add(Me.PictureBoxGutenTag)
        resources.ApplyResources(Me.PanelGutenTagLogo, "PanelGutenTagLogo")
        Me.PanelGutenTagLogo.Name = "PanelGutenTagLogo"
        '
        'PictureBoxGutenTag
        '
        resources.ApplyResources(Me.PictureBoxGutenTag, "PictureBoxGutenTag")
        Me.PictureBoxGutenTag.Name = "PictureBoxGutenTag"
        Me.PictureBoxGutenTag.TabStop = False
        '
        'LabelGutenTagDatum
        '
        resources.ApplyResources(Me.LabelGutenTagDatum, "LabelGutenTagDatum")
        Me.LabelGutenTagDatum.Name = "LabelGutenTagDatum"
        '
        'LabelGutenTagText
        '
        Me.LabelGutenTagText.AutoEllipsis = True
        resources.ApplyResources(Me.LabelGutenTagText, "LabelGutenTagText")
        Me.LabelGutenTagText.Name = "LabelGutenTagText"
        '
        'PanelGegebenZurueck
        '
        Me.PanelGegebenZurueck.Controls.Add(Me.LabelGegebenZurueckTrennung)
        Me.PanelGegebenZurueck.Controls.Add(Me.LabelGegebenZurueckZurueck)
        Me.PanelGegebenZurueck.Controls.Add(Me.LabelGegebenZurueckGegeben)
        Me.PanelGegebenZurueck.Controls.Add(Me.LabelGegebenZurueckPreis)
        Me.PanelGegebenZurueck.Controls.Add(Me.LabelGegebenZurueckZurueckText)
        Me.PanelGegebenZurueck.Controls.Add(Me.LabelGegebenZurueckGegebenText)
        Me.PanelGegebenZurueck.Controls.Add(Me.LabelGegebenZurueckPreisText)
        resources.ApplyResources(Me.PanelGegebenZurueck, "PanelGegebenZurueck")
        Me.PanelGegebenZurueck.Name = "PanelGegebenZurueck"
        '
        'LabelGegebenZurueckTrennung
        '
        resources.ApplyResources(Me.LabelGegebenZurueckTrennung, "LabelGegebenZurueckTrennung")
        Me.LabelGegebenZurueckTrennung.Name = "LabelGegebenZurueckTrennung"
        '
        'LabelGegebenZurueckZurueck
        '
        resources.ApplyResources(Me.LabelGegebenZurueckZurueck, "LabelGegebenZurueckZurueck")
        Me.LabelGegebenZurueckZurueck.Name = "LabelGegebenZurueckZurueck"
        '
        'LabelGegebenZurueckGegeben
        '
        resources.ApplyResources(Me.LabelGegebenZurueckGegeben, "LabelGegebenZurueckGegeben")
        Me.LabelGegebenZurueckGegeben.Name = "LabelGegebenZurueckGegeben"
        '
        'LabelGegebenZurueckPreis
        '
        resources.ApplyResources(Me.LabelGegebenZurueckPreis, "LabelGegebenZurueckPreis")
        Me.LabelGegebenZurueckPreis.Name = "LabelGegebenZurueckPreis"
        '
        'LabelGegebenZurueckZurueckText
        '
        resources.ApplyResources(Me.LabelGegebenZurueckZurueckText, "LabelGegebenZurueckZurueckText")
        Me.LabelGegebenZurueckZurueckText.Name = "LabelGegebenZurueckZurueckText"
        '
        'LabelGegebenZurueckGegebenText
        '
        resources.ApplyResources(Me.LabelGegebenZurueckGegebenText, "LabelGegebenZurueckGegebenText")
        Me.LabelGegebenZurueckGegebenText.Name = "LabelGegebenZurueckGegebenText"
        '
        'LabelGegebenZurueckPreisText
        '
        resources.ApplyResources(Me.LabelGegebenZurueckPreisText, "LabelGegebenZurueckPreisText")
        Me.LabelGegebenZurueckPreisText.Name = "LabelGegebenZurueckPreisText"
        '
        'PanelPopUp
        '
        Me.PanelPopUp.Controls.Add(Me.LabelNachricht)
        Me.PanelPopUp.Controls.Add(Me.LabelTitel)
        resources.ApplyResources(Me.PanelPopUp, "PanelPopUp")
        Me.PanelPopUp.Name = "PanelPopUp"
        '
        'LabelNachricht
        '
        resources.ApplyResources(Me.LabelNachricht, "LabelNachricht")
        Me.LabelNachricht.Name = "LabelNachricht"
        '
        'LabelTitel
        '
        resources.ApplyResources(Me.LabelTitel, "LabelTitel")
        Me.LabelTitel.Name = "LabelTitel"
        '
        'Kundendisplay
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ControlBox = False
        Me.Controls.Add(Me.PanelGegebenZurueck)
        Me.Controls.Add(Me.PanelKundenGrid)
        Me.Controls.Add(Me.PanelPopUp)
        Me.Controls.Add(Me.PanelGutenTag)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "Kundendisplay"
        Me.ShowIcon = False
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.PanelKundenGrid.ResumeLayout(False)
        Me.PanelKundenGrid.PerformLayout()
        Me.PanelKundenGridLogo.ResumeLayout(False)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelGutenTag.ResumeLayout(False)
        Me.PanelGutenTag.PerformLayout()
        Me.PanelGutenTagLogo.ResumeLayout(False)
        CType(Me.PictureBoxGutenTag, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelGegebenZurueck.ResumeLayout(False)
        Me.PanelGegebenZurueck.PerformLayout()
        Me.PanelPopUp.ResumeLayout(False)
        Me.PanelPopUp.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents PanelKundenGrid As Panel
    Friend WithEvents PanelKundenGridLogo As Panel
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents LabelKundenGridSummePreis As Label
    Friend WithEvents LabelKundenGridSumme As Label
    Friend WithEvents LabelKundenGridUhrzeit As Label
    Friend WithEvents LabelKundenGridDatum As Label
    Friend WithEvents LabelKundenGridMitarbeiter As Label
    Friend WithEvents PanelGutenTag As Panel
    Friend WithEvents LabelGutenTagText As Label
    Friend WithEvents LabelGutenTagDatum As Label
    Friend WithEvents PanelGutenTagLogo As Panel
    Friend WithEvents LabelGutenTagUhrzeit As Label
    Friend WithEvents PictureBoxGutenTag As PictureBox
    Friend WithEvents PanelGegebenZurueck As Panel
    Friend WithEvents LabelGegebenZurueckZurueckText As Label
    Friend WithEvents LabelGegebenZurueckGegebenText As Label
    Friend WithEvents LabelGegebenZurueckPreisText As Label
    Friend WithEvents LabelGegebenZurueckPreis As Label
    Friend WithEvents LabelGegebenZurueckGegeben As Label
    Friend WithEvents LabelGegebenZurueckZurueck As Label
    Friend WithEvents LabelGegebenZurueckTrennung As Label
    Friend WithEvents PanelPopUp As Panel
    Friend WithEvents LabelNachricht As Label
    Friend WithEvents LabelTitel As Label
    Friend WithEvents LabelKundenGridMitarbeiterName As Label
End Class
