Imports Microsoft.VisualBasic.FileIO
Imports System.IO.Ports
Imports System.Text

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '
    '   Routine per comunicare con tutti i trascinatori
#Region "ComunicazioniEOS"


    Public Function InizializzaComunicazioneConTrascinatore(ByVal indirizzoHex As String,
                                                            ByRef flagForseInMonitor As Boolean)

        flagForseInMonitor = False

        Risposta = SendHeader(indirizzoHex, "FE", "", 500, False, 3)
        If CheckAck() = False Then
            ' Only a missing ack to the first FE sets this flag. Every later failure returns False
            ' with the flag still False.
            flagForseInMonitor = True
            Return False
        End If

        Risposta = SendHeader(indirizzoHex, "FF", "01020C287C83FA", 500, False, 3)
        If CheckAck() = False Then
            Return False
        End If

        Risposta = SendHeader(indirizzoHex, "F1", "", 500, False, 3)
        If Risposta = "" Then               ' Check CmdR1 ascii answer 
            Return False
        End If

        ' Each ? matches exactly one character, so "u1.2 A3.4.5" passes but a two-digit field such
        ' as "u10.2 ..." does not.
        If RispostaAscii.Trim Like "u?.? A?.?.?" = False Then
            Return False
        End If

        Risposta = SendHeader(indirizzoHex, "F4", "", 500, False, 3)    ' Check CmdR4 ascii answer (hw code)
        If Risposta = "" Then
            Return False
        End If

        ' The hardware code must equal this text after trimming and upper-casing. Any other board
        ' type is rejected.
        If RispostaAscii.Trim.ToUpper Like "AD-MTV-1" = False Then
            Return False
        End If

        Return True

    End Function


    Private Function TestDbgComunicazione() As Boolean

        ' Only the FE ack is tested. No version or hardware check is made.
        Risposta = SendHeader(SlaveAddress, "FE", "", 500, False, 3)
        If CheckAck() = False Then
            Return False
        End If

        Return True

    End Function


    Private Function RiconfiguraTrascinatoriFreescale() As Boolean

        '
        ' Configura ritardo frenata
        '
        If __ritardo_frenata <> "" Then

            ' The value must be exactly four hex digits. The first two go with sub-index 03 and
            ' the last two with 04.
            If (IsValidHex(__ritardo_frenata) = False) Or ((__ritardo_frenata.Length <> 4)) Then
                Return False
            End If

            Aspetta(50)

            Risposta = SendHeader(SlaveAddress, "D6", String.Format("03{0}", __ritardo_frenata.Substring(0, 2)), 2000, False, 5)      'CMD_TRAS_SET_DELAY_ANSWER_HP_idx indirizzo del trascinatore AD; ritardo frenata 00 - 255
            If CheckAck() = False Then
                Return False
            End If

            Aspetta(50)

            Risposta = SendHeader(SlaveAddress, "D6", String.Format("04{0}", __ritardo_frenata.Substring(2, 2)), 2000, False, 5)
            If CheckAck() = False Then
                Return False
            End If

        End If

        '
        ' Reset  slave
        '
        Aspetta(200)

        ' The reset reply is not checked, so the result depends only on the delay writes.
        Risposta = SendHeader(SlaveAddress, "01", "", 500, False, 5)    ' Reset slave

        Return True

    End Function


    Private Function RiconfiguraTrascinatoriArm() As Boolean

        Dim settatoQualcosaInterno As Boolean

        Dim flagForseInMonitor As Boolean

        '
        ' Inizializza comunicazione
        '
        settatoQualcosaInterno = False

        ' If the handshake fails, nothing is written and the slave is not reset.
        If Not InizializzaComunicazioneConTrascinatore(SlaveAddress, flagForseInMonitor) Then
            Return False
        End If

        '
        ' Configura intervallo tra le erogazioni
        '

        If __timeout_erogazione <> "" Then

            ' Only exactly two hex digits are accepted.
            If (IsValidHex(__timeout_erogazione) = False) Or ((__timeout_erogazione.Length <> 2)) Then
                Return False
            End If

            Risposta = SendHeader(SlaveAddress, "FF", String.Format("030308{0}", __timeout_erogazione), 500, False, 5)
            If CheckAck() = False Then
                Return False
            End If

            settatoQualcosaInterno = True

        End If

        '
        ' Configura ritardo frenata
        '
        Dim s As String

        If __ritardo_frenata <> "" Then

            ' Only exactly four hex digits are accepted. Anything else returns False before any
            ' configuration command is sent.
            If (IsValidHex(__ritardo_frenata) = False) Or ((__ritardo_frenata.Length <> 4)) Then
                Return False
            End If

            ' Swaps the two bytes before sending: "0102" goes out as "0201". The Freescale path
            ' sends the same two bytes unswapped, as separate D6 writes.
            s = __ritardo_frenata.Substring(2, 2) & __ritardo_frenata.Substring(0, 2)

            Risposta = SendHeader(SlaveAddress, "FF", String.Format("030310{0}", s), 500, False, 5)
            If CheckAck() = False Then
                Return False
            End If

            settatoQualcosaInterno = True

        End If

        '
        ' Salva in eeprom
        '
        If settatoQualcosaInterno = True Then
            Risposta = SendHeader(SlaveAddress, "FF", "03", 2000, False, 3)
            If CheckAck() = False Then
                Return False
            End If
        End If

        '
        ' Reset  slave
        '
        Aspetta(200)

        ' The reset reply is not checked, so the function returns True once the earlier steps
        ' succeeded.
        Risposta = SendHeader(SlaveAddress, "01", "", 500, False, 5)    ' Reset slave

        Return True

    End Function

#End Region

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '
    '   Routine principali


    Private Sub Terminal_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Terminal.MouseDoubleClick
        ClsTerminal()

    End Sub


    Public Function InizializzaComunicazionePassword(ByVal indirizzoHex As String,
                                                            ByRef flagForseInMonitor As Boolean, ByVal sPasswordHex As String)

        flagForseInMonitor = False

        Risposta = SendHeader(indirizzoHex, "FE", "", 500, False, 3)
        If CheckAck() = False Then
            flagForseInMonitor = True
            Return False
        End If

        Risposta = SendHeader(indirizzoHex, "FF", sPasswordHex, 500, False, 3)
        ' A failed ack here does not stop the sequence. The F1 and F4 replies below decide the
        ' result.
        If CheckAck() = False Then          ' Don't wait response, just write last cmd
        End If

        Risposta = SendHeader(indirizzoHex, "F1", "", 500, False, 3)
        If Risposta = "" Then               ' Check CmdR1 ascii answer 
            Return False
        End If

        If RispostaAscii.Trim Like "u?.? A?.?.?" = False Then
            Return False
        End If

        Risposta = SendHeader(indirizzoHex, "F4", "", 500, False, 3)    ' Check CmdR4 ascii answer (hw code)
        If Risposta = "" Then
            Return False
        End If

        ' This variant expects a different hardware code from
        ' InizializzaComunicazioneConTrascinatore.
        If RispostaAscii.Trim.ToUpper Like "LT LNX 01" = False Then
            Return False
        End If

        Return True

    End Function

    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing

        ' An error while saving the configuration is shown, and closing the form still proceeds.
        Try
            SaveFileConfig()

        Catch ex As Exception
            MsgBox("Configurazione non salvata: " & ex.Message)
        End Try

    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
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

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.SerialPort1 = New System.IO.Ports.SerialPort(Me.components)
        Me.TimerTestHw = New System.Windows.Forms.Timer(Me.components)
        Me.CheckCTS = New System.Windows.Forms.Timer(Me.components)
        Me.ConfermaSeriale1 = New System.Windows.Forms.Button()
        Me.FlashUpgrade = New System.Windows.Forms.Button()
        Me.SlaveUpgrade = New System.Windows.Forms.Button()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.Terminal = New System.Windows.Forms.ListBox()
        Me.Status = New System.Windows.Forms.TextBox()
        Me.ElencoArticoli = New System.Windows.Forms.ListBox()
        Me.StartUpgrade = New System.Windows.Forms.Button()
        Me.TitoloScheda = New System.Windows.Forms.TextBox()
        Me.ListAddress = New System.Windows.Forms.ListBox()
        Me.IstruzioniListBox = New System.Windows.Forms.Label()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.ProduciAggiornamenti = New System.Windows.Forms.Button()
        Me.CheckAggVeloce = New System.Windows.Forms.CheckBox()
        Me.ListBoxElencoSlave = New System.Windows.Forms.ListBox()
        Me.CicloAutomaticoButton = New System.Windows.Forms.Button()
        Me.CheckBoxScansioneAutomatica = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.CollaudoHopper = New System.Windows.Forms.Button()
        Me.LeggiImei = New System.Windows.Forms.Button()
        Me.ImeiFTP = New System.Windows.Forms.Button()
        Me.SerialPort2 = New System.IO.Ports.SerialPort(Me.components)
        Me.ButtonDebug = New System.Windows.Forms.Button()
        Me.CheckBoxLoopImei = New System.Windows.Forms.CheckBox()
        Me.CheckBoxLocalEcho = New System.Windows.Forms.CheckBox()
        Me.ComboBoxCom = New System.Windows.Forms.ComboBox()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'SerialPort1
        '
        Me.SerialPort1.ReadTimeout = 1000
        Me.SerialPort1.WriteBufferSize = 1024
        Me.SerialPort1.WriteTimeout = 1000
        '
        'TimerTestHw
        '
        Me.TimerTestHw.Interval = 10
        '
        'CheckCTS
        '
        Me.CheckCTS.Interval = 50
        '
        'ConfermaSeriale1
        '
        Me.ConfermaSeriale1.Location = New System.Drawing.Point(11, 25)
        Me.ConfermaSeriale1.Name = "ConfermaSeriale1"
        Me.ConfermaSeriale1.Size = New System.Drawing.Size(186, 30)
        Me.ConfermaSeriale1.TabIndex = 27
        Me.ConfermaSeriale1.Text = "Apri porta seriale        >"
        Me.ConfermaSeriale1.UseVisualStyleBackColor = True
        '
        'FlashUpgrade
        '
        Me.FlashUpgrade.Location = New System.Drawing.Point(1113, 44)
        Me.FlashUpgrade.Name = "FlashUpgrade"
        Me.FlashUpgrade.Size = New System.Drawing.Size(261, 30)
        Me.FlashUpgrade.TabIndex = 59
        Me.FlashUpgrade.Text = "Upgrade Flash"
        Me.FlashUpgrade.UseVisualStyleBackColor = True
        Me.FlashUpgrade.Visible = False
        '
        'SlaveUpgrade
        '
        Me.SlaveUpgrade.Location = New System.Drawing.Point(1113, 73)
        Me.SlaveUpgrade.Name = "SlaveUpgrade"
        Me.SlaveUpgrade.Size = New System.Drawing.Size(261, 30)
        Me.SlaveUpgrade.TabIndex = 62
        Me.SlaveUpgrade.Text = "Upgrade Slave (display)"
        Me.SlaveUpgrade.UseVisualStyleBackColor = True
        Me.SlaveUpgrade.Visible = False
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(13, 356)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(759, 18)
        Me.ProgressBar1.TabIndex = 15
        '
        'Terminal
        '
        Me.Terminal.Font = New System.Drawing.Font("Lucida Console", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Terminal.FormattingEnabled = True
        Me.Terminal.ItemHeight = 12
        Me.Terminal.Location = New System.Drawing.Point(279, 87)
        Me.Terminal.Margin = New System.Windows.Forms.Padding(2)
        Me.Terminal.Name = "Terminal"
        Me.Terminal.Size = New System.Drawing.Size(493, 256)
        Me.Terminal.TabIndex = 55
        '
        'Status
        '
        Me.Status.Font = New System.Drawing.Font("Lucida Console", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Status.Location = New System.Drawing.Point(12, 380)
        Me.Status.Multiline = True
        Me.Status.Name = "Status"
        Me.Status.ReadOnly = True
        Me.Status.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.Status.ShortcutsEnabled = False
        Me.Status.Size = New System.Drawing.Size(760, 99)
        Me.Status.TabIndex = 56
        '
        'ElencoArticoli
        '
        Me.ElencoArticoli.FormattingEnabled = True
        Me.ElencoArticoli.Location = New System.Drawing.Point(11, 73)
        Me.ElencoArticoli.Margin = New System.Windows.Forms.Padding(2)
        Me.ElencoArticoli.Name = "ElencoArticoli"
        Me.ElencoArticoli.Size = New System.Drawing.Size(262, 212)
        Me.ElencoArticoli.TabIndex = 57
        '
        'StartUpgrade
        '
        Me.StartUpgrade.Location = New System.Drawing.Point(11, 285)
        Me.StartUpgrade.Name = "StartUpgrade"
        Me.StartUpgrade.Size = New System.Drawing.Size(263, 65)
        Me.StartUpgrade.TabIndex = 63
        Me.StartUpgrade.Text = "START"
        Me.StartUpgrade.UseVisualStyleBackColor = True
        '
        'TitoloScheda
        '
        Me.TitoloScheda.Location = New System.Drawing.Point(279, 57)
        Me.TitoloScheda.Name = "TitoloScheda"
        Me.TitoloScheda.Size = New System.Drawing.Size(493, 20)
        Me.TitoloScheda.TabIndex = 64
        Me.TitoloScheda.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'ListAddress
        '
        Me.ListAddress.FormattingEnabled = True
        Me.ListAddress.Location = New System.Drawing.Point(11, 216)
        Me.ListAddress.Margin = New System.Windows.Forms.Padding(2)
        Me.ListAddress.Name = "ListAddress"
        Me.ListAddress.Size = New System.Drawing.Size(262, 69)
        Me.ListAddress.TabIndex = 65
        Me.ListAddress.Visible = False
        '
        'IstruzioniListBox
        '
        Me.IstruzioniListBox.AutoSize = True
        Me.IstruzioniListBox.Location = New System.Drawing.Point(88, 58)
        Me.IstruzioniListBox.Name = "IstruzioniListBox"
        Me.IstruzioniListBox.Size = New System.Drawing.Size(90, 13)
        Me.IstruzioniListBox.TabIndex = 66
        Me.IstruzioniListBox.Text = "Lista degli articoli:"
        '
        'ProduciAggiornamenti
        '
        Me.ProduciAggiornamenti.Location = New System.Drawing.Point(608, 446)
        Me.ProduciAggiornamenti.Name = "ProduciAggiornamenti"
        Me.ProduciAggiornamenti.Size = New System.Drawing.Size(138, 30)
        Me.ProduciAggiornamenti.TabIndex = 67
        Me.ProduciAggiornamenti.Text = "Produci Aggiornamenti"
        Me.ProduciAggiornamenti.UseVisualStyleBackColor = True
        Me.ProduciAggiornamenti.Visible = False
        '
        'CheckAggVeloce
        '
        Me.CheckAggVeloce.AutoSize = True
        Me.CheckAggVeloce.Checked = True
        Me.CheckAggVeloce.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckAggVeloce.Location = New System.Drawing.Point(11, 4)
        Me.CheckAggVeloce.Name = "CheckAggVeloce"
        Me.CheckAggVeloce.Size = New System.Drawing.Size(162, 17)
        Me.CheckAggVeloce.TabIndex = 69
        Me.CheckAggVeloce.Text = "Abilita aggiornamento veloce"
        Me.CheckAggVeloce.UseVisualStyleBackColor = True
        '
        'ListBoxElencoSlave
        '
        Me.ListBoxElencoSlave.FormattingEnabled = True
        Me.ListBoxElencoSlave.Location = New System.Drawing.Point(791, 30)
        Me.ListBoxElencoSlave.Margin = New System.Windows.Forms.Padding(2)
        Me.ListBoxElencoSlave.Name = "ListBoxElencoSlave"
        Me.ListBoxElencoSlave.Size = New System.Drawing.Size(262, 446)
        Me.ListBoxElencoSlave.TabIndex = 70
        '
        'CicloAutomaticoButton
        '
        Me.CicloAutomaticoButton.Location = New System.Drawing.Point(1113, 12)
        Me.CicloAutomaticoButton.Name = "CicloAutomaticoButton"
        Me.CicloAutomaticoButton.Size = New System.Drawing.Size(261, 33)
        Me.CicloAutomaticoButton.TabIndex = 71
        Me.CicloAutomaticoButton.Text = "START"
        Me.CicloAutomaticoButton.UseVisualStyleBackColor = True
        Me.CicloAutomaticoButton.Visible = False
        '
        'CheckBoxScansioneAutomatica
        '
        Me.CheckBoxScansioneAutomatica.AutoSize = True
        Me.CheckBoxScansioneAutomatica.Location = New System.Drawing.Point(189, 4)
        Me.CheckBoxScansioneAutomatica.Name = "CheckBoxScansioneAutomatica"
        Me.CheckBoxScansioneAutomatica.Size = New System.Drawing.Size(231, 17)
        Me.CheckBoxScansioneAutomatica.TabIndex = 72
        Me.CheckBoxScansioneAutomatica.Text = "Scansione automatica hopper monomoneta"
        Me.CheckBoxScansioneAutomatica.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(842, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(160, 13)
        Me.Label1.TabIndex = 73
        Me.Label1.Text = "Lista della scansione automatica"
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.InitialImage = Global.AggiornamentoSchede.My.Resources.Resources.Bratevia
        Me.PictureBox1.Location = New System.Drawing.Point(644, 4)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(128, 50)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 68
        Me.PictureBox1.TabStop = False
        '
        'CollaudoHopper
        '
        Me.CollaudoHopper.Location = New System.Drawing.Point(473, 12)
        Me.CollaudoHopper.Name = "CollaudoHopper"
        Me.CollaudoHopper.Size = New System.Drawing.Size(129, 39)
        Me.CollaudoHopper.TabIndex = 74
        Me.CollaudoHopper.Text = "Passa al collaudo Hopper"
        Me.CollaudoHopper.UseVisualStyleBackColor = True
        '
        'LeggiImei
        '
        Me.LeggiImei.Location = New System.Drawing.Point(608, 415)
        Me.LeggiImei.Name = "LeggiImei"
        Me.LeggiImei.Size = New System.Drawing.Size(138, 30)
        Me.LeggiImei.TabIndex = 75
        Me.LeggiImei.Text = "Leggi Imei"
        Me.LeggiImei.UseVisualStyleBackColor = True
        Me.LeggiImei.Visible = False
        '
        'ImeiFTP
        '
        Me.ImeiFTP.Location = New System.Drawing.Point(608, 382)
        Me.ImeiFTP.Name = "ImeiFTP"
        Me.ImeiFTP.Size = New System.Drawing.Size(138, 30)
        Me.ImeiFTP.TabIndex = 76
        Me.ImeiFTP.Text = "Trasmetti Imei FTP"
        Me.ImeiFTP.UseVisualStyleBackColor = True
        Me.ImeiFTP.Visible = False
        '
        'SerialPort2
        '
        Me.SerialPort2.ReadTimeout = 1000
        Me.SerialPort2.WriteBufferSize = 1024
        Me.SerialPort2.WriteTimeout = 1000
        '
        'ButtonDebug
        '
        Me.ButtonDebug.Location = New System.Drawing.Point(667, 299)
        Me.ButtonDebug.Name = "ButtonDebug"
        Me.ButtonDebug.Size = New System.Drawing.Size(98, 37)
        Me.ButtonDebug.TabIndex = 77
        Me.ButtonDebug.Text = "Debug"
        Me.ButtonDebug.UseVisualStyleBackColor = True
        Me.ButtonDebug.Visible = False
        '
        'CheckBoxLoopImei
        '
        Me.CheckBoxLoopImei.AutoSize = True
        Me.CheckBoxLoopImei.Location = New System.Drawing.Point(501, 319)
        Me.CheckBoxLoopImei.Name = "CheckBoxLoopImei"
        Me.CheckBoxLoopImei.Size = New System.Drawing.Size(135, 17)
        Me.CheckBoxLoopImei.TabIndex = 78
        Me.CheckBoxLoopImei.Text = "loop ""infinito"" leggi imei"
        Me.CheckBoxLoopImei.UseVisualStyleBackColor = True
        Me.CheckBoxLoopImei.Visible = False
        '
        'CheckBoxLocalEcho
        '
        Me.CheckBoxLocalEcho.AutoSize = True
        Me.CheckBoxLocalEcho.Location = New System.Drawing.Point(279, 27)
        Me.CheckBoxLocalEcho.Name = "CheckBoxLocalEcho"
        Me.CheckBoxLocalEcho.Size = New System.Drawing.Size(190, 17)
        Me.CheckBoxLocalEcho.TabIndex = 79
        Me.CheckBoxLocalEcho.Text = "Interfaccia ccTalk con Local Echo"
        Me.CheckBoxLocalEcho.UseVisualStyleBackColor = True
        '
        'ComboBoxCom
        '
        Me.ComboBoxCom.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxCom.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ComboBoxCom.FormattingEnabled = True
        Me.ComboBoxCom.Location = New System.Drawing.Point(203, 27)
        Me.ComboBoxCom.Name = "ComboBoxCom"
        Me.ComboBoxCom.Size = New System.Drawing.Size(70, 23)
        Me.ComboBoxCom.TabIndex = 80
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(777, 483)
        Me.Controls.Add(Me.ComboBoxCom)
        Me.Controls.Add(Me.CheckBoxLocalEcho)
        Me.Controls.Add(Me.CheckBoxLoopImei)
        Me.Controls.Add(Me.ButtonDebug)
        Me.Controls.Add(Me.ImeiFTP)
        Me.Controls.Add(Me.LeggiImei)
        Me.Controls.Add(Me.CollaudoHopper)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.CheckBoxScansioneAutomatica)
        Me.Controls.Add(Me.CicloAutomaticoButton)
        Me.Controls.Add(Me.ListBoxElencoSlave)
        Me.Controls.Add(Me.CheckAggVeloce)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.ProduciAggiornamenti)
        Me.Controls.Add(Me.IstruzioniListBox)
        Me.Controls.Add(Me.ListAddress)
        Me.Controls.Add(Me.TitoloScheda)
        Me.Controls.Add(Me.SlaveUpgrade)
        Me.Controls.Add(Me.FlashUpgrade)
        Me.Controls.Add(Me.ConfermaSeriale1)
        Me.Controls.Add(Me.StartUpgrade)
        Me.Controls.Add(Me.ElencoArticoli)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.Terminal)
        Me.Controls.Add(Me.Status)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Aggiornamento schede e hopper Bratevia  vX.x"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ConfermaSeriale1 As System.Windows.Forms.Button
    Friend WithEvents SlaveUpgrade As System.Windows.Forms.Button

End Class
