''' <summary>
''' I lavori sulla linea ccTalk, con lo stand-in delle schede di stubs/schede.txt su COM1.
''' </summary>
Public Class LineaSerialeTest

    ''' <summary>
    ''' The doubled braces are literal braces for String.Format, and {0} receives the first hex
    ''' byte; for example, "12" yields the bits 0x12, 0xFF.
    ''' </summary>
    Private Const XBM As String = "#define a_width 8" & vbLf & "static unsigned char a_bits[] = {{" & vbLf & " 0x{0}, 0xFF }};" & vbLf

    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test starts on the schede.txt line with
    ''' local echo on, automatic scan off and an empty status.
    ''' </summary>
    Public Sub New()
        LineaConSchede("schede.txt")
        Esegui(Sub(f)
                   f.CheckBoxLocalEcho.Checked = True
                   f.CheckBoxScansioneAutomatica.Checked = False
                   f.Status.Text = ""
               End Sub)
    End Sub

    <Fact>
    Public Sub ApriPortaSeriale()
        Esegui(Sub(f)
                   ' The program can open COM1, where SchedeCcTalk listens, but COM9 fails to
                   ' open, so the status turns from green to red.
                   f.ComboBoxCom.SelectedItem = "COM1"
                   f.ConfermaSeriale1.PerformClick()
                   Assert.StartsWith("In uso COM1", f.Status.Text)
                   Assert.Equal(Color.Green, f.Status.BackColor)
                   f.ComboBoxCom.SelectedItem = "COM9"
                   f.ConfermaSeriale1.PerformClick()
                   Assert.StartsWith("Impossibile aprire la COM9", f.Status.Text)
                   Assert.Equal(Color.Red, f.Status.BackColor)
               End Sub)
    End Sub

    <Fact>
    Public Sub CercaDaSolaLInterfacciaCcTalk()
        ' ":00000001FF" is an Intel HEX end-of-file record: no data, address 0000, type 01,
        ' checksum FF.
        CreaPacchetto("altro hex", False, "x.hex", ":00000001FF")
        ' This queues "Yes" as the answer to the first message box the run shows.
        RisposteMessaggi.Enqueue("Yes")
        Esegui(Sub(f)
                   ' The port is closed first, so the asserts prove that Start reopens it on COM1
                   ' by itself.
                   f.SerialPort1.Close()
                   Start(f, "altro hex")
                   Assert.True(f.SerialPort1.IsOpen)
                   Assert.Contains("In uso COM1", f.Status.Text)
               End Sub)
    End Sub

    <Fact>
    Public Sub AggiornaLaSchedaInLineaEScriveLaEeprom()
        CreaPacchetto("scheda linea", True, "1.xbm", String.Format(XBM, "12"), "2.xbm", String.Format(XBM, "34"))
        Esegui(Sub(f)
                   Start(f, "scheda linea")
                   Assert.Contains("Fine aggiornamento", f.Status.Text)
                   Assert.StartsWith("Update eeprom terminato", f.Status.Text)
                   Assert.Equal(f.ProgressBar1.Maximum, f.ProgressBar1.Value)
                   ' L'immagine dei due .xbm, in ordine di nome, riletta dalla scheda
                   f.SendHeader("FA", "FF", "02000004")
                   ' The bytes are 1.xbm (12 FF) followed by 2.xbm (34 FF).
                   Assert.Equal(New Byte() {&H12, &HFF, &H34, &HFF}, f.RxData)
               End Sub)
    End Sub

    <Theory>
    <InlineData("slave 03", "SlaveAddress=03", "Fine aggiornamento")>
    <InlineData("ACS ARM lettore", "SlaveAddress=20", "Fine aggiornamento")>
    <InlineData("LYNX3 lettore", "SlaveAddress=20", "Fine aggiornamento")>
    <InlineData("hopper_PULSE_1", "SlaveAddress=31", "Fine aggiornamento")>
    <InlineData("LIBRA_ bilancia", "SlaveAddress=30", "fw: LIBRA 3.1")>
    <InlineData("modulo gsm", "SlaveAddress=50|ip=127.0.0.1|url=collaudo.locale|porta=5000|minutitx=0010", "Fine aggiornamento")>
    Public Sub AggiornaUnoSlaveAlSuoIndirizzo(ByVal Articolo As String, ByVal Impostazioni As String, ByVal Atteso As String)
        CreaPacchetto(Articolo, True, "Impostazioni.txt", Impostazioni.Replace("|", vbCrLf))
        ' "SlaveAddress=" is 13 characters long, so characters 14 and 15 are the first address,
        ' for example "50" in the GSM case.
        Dim Indirizzo As String = Mid(Impostazioni, 14, 2)
        Esegui(Sub(f)
                   Start(f, Articolo)
                   Assert.Contains(Atteso, f.Status.Text)
                   ' The FF 06 boot command must have been sent to that address, with source 01
                   ' and one data byte.
                   Assert.Contains(f.Terminal.Items.Cast(Of String), Function(r) r Like "* > " & Indirizzo & "0101FF06*")
                   If Indirizzo = "50" Then
                       ' RiconfiguraGSM ha scritto i parametri del pacchetto nello slave
                       Assert.True(f.EsitoAggiornamenti)
                       f.SendHeader("50", "FF", "02010009")
                       Assert.Equal("127.0.0.1", f.RispostaAscii)
                   End If
               End Sub)
    End Sub

    <Fact>
    Public Sub SceltaDiUnIndirizzoTraPiu()
        ' Addresses are written as consecutive two-digit pairs: 0304 gives 03 and 04, and
        ' IndirizzoDaScegliere answers the selection with 04.
        CreaPacchetto("due hopper", True, "Impostazioni.txt", "SlaveAddress=0304")
        IndirizzoDaScegliere = "04"
        Esegui(Sub(f)
                   Start(f, "due hopper", False)
                   Assert.Contains("Selezionato l'indirizzo 04", f.Status.Text)
                   Assert.Contains("Fine aggiornamento", f.Status.Text)
                   Assert.False(f.ListAddress.Visible)
                   Assert.Contains(f.Terminal.Items.Cast(Of String), Function(r) r Like "* > 040101FF06*")
               End Sub)
    End Sub

    <Fact>
    Public Sub ScansioneAutomaticaDegliSlave()
        ' The settings name 03 and 05, but the configuration maps the board codes HOPPER-03 and
        ' HOPPER-04 to firmware files, and the scan lists what the line reports, namely 04 and 03.
        Dim Cartella As String = CreaPacchetto("hopper monomoneta", False, "Impostazioni.txt", "SlaveAddress=0305",
                                               "configurazione delle programmazioni.txt", "HOPPER-03=f03.u19" & vbCrLf & "HOPPER-04=f04.u19")
        File.WriteAllLines(Path.Combine(Cartella, "f03.u19"), Firmware(3))
        File.WriteAllLines(Path.Combine(Cartella, "f04.u19"), Firmware(4))
        Esegui(Sub(f)
                   Start(f, "hopper monomoneta")
                   Assert.True(f.CheckBoxScansioneAutomatica.Checked)
                   Assert.StartsWith("Termine aggiornamenti automatici!", f.Status.Text)
                   Assert.Equal(Color.Green, f.Status.BackColor)
                   Assert.Equal({"04 = 1.2.0", "03 = 1.1.0", "04 = HOPPER-04 ccTalk criptato", "03 = HOPPER-03 ccTalk chiaro"}, f.ListBoxElencoSlave.Items.Cast(Of String).ToArray)
                   ' The files are in the order 03 then 04, which differs from the list box order
                   ' above.
                   Assert.Equal({"f03.u19", "f04.u19"}, f.SlaveIdentificati.Select(Function(s) Path.GetFileName(s.FileUpgrade)).ToArray)
               End Sub)
    End Sub

    <Fact>
    Public Sub SeparatoreAutomaticoEManuale()
        ' The record is length 04, address 0000, type 00, data 01 02 03 04; 04+01+02+03+04 = 0Eh,
        ' and adding F2 gives 100h, which is 0 mod 256, as the 0A E1 check in SchedeCcTalk
        ' requires.
        Dim Automatico As String = CreaPacchetto("separator spi 3 vie", False, "Impostazioni.txt", "SlaveAddress=02",
                                                 "configurazione delle programmazioni.txt", "SEP-3V-01=sep.hex",
                                                 "sep.hex", ":0400000001020304F2" & vbCrLf & ":00000001FF")
        ' Same layout, with 04+05+06+07+08 = 1Eh and E2 bringing the sum to 100h.
        CreaPacchetto("separator spi a mano", False, "Impostazioni.txt", "SlaveAddress=0203",
                      "configurazione delle programmazioni.txt", "SEP-3V-01=sep.hex",
                      "sep.hex", ":0400000005060708E2" & vbCrLf & ":00000001FF")
        IndirizzoDaScegliere = "02"
        Esegui(Sub(f)
                   Start(f, "separator spi 3 vie")
                   Assert.Contains("Aggiornamento separatore completato: SN000002 SEP 1.0 crc=", f.Status.Text)
                   Assert.Contains("02 = SEP 1.0", f.ListBoxElencoSlave.Items.Cast(Of String))
                   ' This is the reply 01 01 02 00 80 with checksum 7C: destination 01, one byte,
                   ' from 02, header 00, data 80 for success; 01+01+02+80 = 84h and 100h-84h =
                   ' 7Ch.
                   Assert.Contains(f.Terminal.Items.Cast(Of String), Function(r) r Like "*01010200807C")
                   Start(f, "separator spi a mano", False)
                   Assert.StartsWith("Aggiornamento del separatore avvenuto correttamente", f.Status.Text)
                   ' "3vie" matches the reply to 0A CC, which SchedeCcTalk computes as 80h plus
                   ' the digit after "separatore".
                   Assert.Contains("Individuato separatore a 3vie", f.Status.Text)
                   Assert.Contains("Aggiornamento del separatore completato.", f.Status.Text)
                   ' Un separatore che non risponde non entra in monitor: l'aggiornamento non riesce
                   f.SlaveAddress = "07"
                   Assert.False(f.InserFirmwareSeparatoreSPI(Path.Combine(Automatico, "sep.hex")))
               End Sub)
    End Sub

    <Fact>
    Public Sub AggiornaITrascinatori()
        ' Addresses here are separated by ";", and __ritardo_frenata 012C is hex for 300, the
        ' value the status reports for address 12.
        CreaPacchetto("trascinatori motor", True, "Impostazioni.txt",
                      "SlaveAddress=10;11;12" & vbCrLf & "fw_desiderato=u1.2 A3.4.6" & vbCrLf & "__timeout_erogazione=05" & vbCrLf &
                      "__ritardo_frenata=012C" & vbCrLf & "filtro_product_code=AD-MTV-1")
        Esegui(Sub(f)
                   Start(f, "trascinatori motor")
                   Assert.StartsWith("OK! Procedura completata con successo!", f.Status.Text)
                   Dim Log As String = File.ReadAllText(Global.AggiornamentoSchede.Log.NomeFileLog())
                   ' At least one board already has fw_desiderato, so its firmware step is
                   ' skipped.
                   Assert.Contains("Non eseguo aggiornamento fw: il dispositivo risulta già aggiornato fw=u1.2 A3.4.6", Log)
                   ' ARM: firmware e parametri in eeprom; Freescale: ritardo di frenata riletto
                   Assert.Contains(f.Terminal.Items.Cast(Of String), Function(r) r Like "* > 100101FF06*")
                   ' FF 03 writes 05, the __timeout_erogazione value, at eeprom address 0308h on
                   ' board 10.
                   Assert.Contains(f.Terminal.Items.Cast(Of String), Function(r) r Like "* > 100401FF03030805*")
                   ' On board 11 the write puts 2C 01 at 0310h: 300 with the low byte first.
                   Assert.Contains(f.Terminal.Items.Cast(Of String), Function(r) r Like "* > 110501FF0303102C01*")
                   Assert.True(f.Status.Text Like "*Indirizzo=12;  Fw=1.0.4 *;  Rit.Frenata=300 *")
               End Sub)
    End Sub

    <Fact>
    Public Sub RifiutaLaCorrezioneSpeedyColFileScaduto()
        CreaPacchetto("correzione speedy", False, "parametri.ini",
                      "1000000000" & vbCrLf & "cardanswer=AH34MC_02" & vbCrLf & "03FC=firma" & vbCrLf & "P=0021:7")
        Esegui(Sub(f)
                   ' This FF 03 write stores the single byte 00 at address 0020h before the run.
                   f.SendHeader("02", "FF", "03002000")
                   Start(f, "correzione speedy")
                   Assert.StartsWith("Termine aggiornamenti automatici!", f.Status.Text)
                   Assert.Equal(Color.Red, f.Status.BackColor)
                   ' La coppia 20/21 della scheda resta com'era
                   f.SendHeader("02", "FF", "02002101")
                   Assert.Equal(0, f.RxData(0))
               End Sub)
    End Sub

    <Fact>
    Public Sub ImpostaIlBaudRateConComandiAT()
        ' SchedeCcTalk echoes each line and answers OK only to text starting with AT and ending in
        ' a carriage return, so the two commands give two OKs and the blank line none.
        CreaPacchetto("modem baud", False, "ipr.at", "AT+IPR=38400" & vbCrLf & vbCrLf & "AT&W" & vbCrLf)
        Esegui(Sub(f)
                   Start(f, "modem baud")
                   Assert.StartsWith("Aggiornamento boudrate completato!", f.Status.Text)
                   Assert.Equal(2, f.Terminal.Items.Cast(Of String).Count(Function(r) r Like "* < *OK"))
               End Sub)
    End Sub

    <Fact>
    Public Sub LeggeLImeiELoTrasmetteViaFtp()
        Dim Ricevuti As String = Path.Combine(CartellaTest, "ftp-ricevuti")
        Esegui(Sub(f)
                   f.LeggiImei.PerformClick()
                   Assert.Equal("CODICE IMEI: 356938035643809", f.TitoloScheda.Text)
                   ' SchedeCcTalk's first IMEI read returns fifteen zero bytes and only later ones
                   ' return the serial, so this passes only if the program reads again.
                   Assert.StartsWith("356938035643809;", File.ReadAllLines(f.NomeFileImeiFTP).Last)
                   Dim Nome As String = Path.GetFileName(f.NomeFileImeiFTP)
                   Assert.Matches("^Imei_\d\d_\d\d_.+\.csv$", Nome)
                   f.ImeiFTP.PerformClick()
                   ' After the upload the .csv is found under ftp-ricevuti and removed locally,
                   ' leaving a .txt with the same name.
                   Assert.Contains("356938035643809;", File.ReadAllText(Path.Combine(Ricevuti, Nome)))
                   Assert.False(File.Exists(f.NomeFileImeiFTP))
                   Assert.True(File.Exists(Path.ChangeExtension(f.NomeFileImeiFTP, ".txt")))
               End Sub)
    End Sub

    <Fact>
    Public Sub ImeiDiAltraLunghezzaNonValido()
        LineaConSchede("schede-gsm.txt")
        Esegui(Sub(f)
                   f.LeggiImei.PerformClick()
                   Assert.StartsWith("Lettura Imei non valida!", f.Status.Text)
                   Assert.Equal(Color.Red, f.Status.BackColor)
               End Sub)
    End Sub

    <Fact>
    Public Sub SenzaDatiDiAccessoNonTrasmette()
        Esegui(Sub(f)
                   ' Campo gives reflective access to the field; the old value is put back before
                   ' the asserts, so a failing assert does not leave the user name empty for later
                   ' tests.
                   Dim Utente = Campo(f, "UsernameFTP")
                   Dim Prima As Object = Utente.GetValue(f)
                   Utente.SetValue(f, "")
                   f.ImeiFTP.PerformClick()
                   Utente.SetValue(f, Prima)
                   Assert.StartsWith("Impossibile proseguire con l'upload FTP: dati di accesso mancanti", f.Status.Text)
                   Assert.Equal(Color.Red, f.Status.BackColor)
               End Sub)
    End Sub

    <Fact>
    Public Sub CollaudoHopperMostraLUltimoScambio()
        Esegui(Sub(f)
                   f.CollaudoHopper.PerformClick()
                   ' Single also checks that exactly one test window is open.
                   Dim Collaudo = Application.OpenForms.OfType(Of Global.AggiornamentoSchede.FormCollaudoHopper).Single
                   f.SendHeader("03", "FE")
                   ' The checksum is FE because 03+00+01+FE = 102h.
                   Assert.Equal("030001FEFE", Collaudo.TxTerminal.Text)
                   ' The received text is the echo of the request followed by the reply 01 00 03
                   ' 00 FC, with 01+03 = 04 and 100h-04 = FCh.
                   Assert.Equal("030001FEFE01000300FC", Collaudo.RxTerminal.Text)
                   Collaudo.Close()
               End Sub)
    End Sub

    <Theory>
    <InlineData("03", KnownColor.Green)>
    <InlineData("07", KnownColor.Red)>
    Public Sub DebugDiceSeLoSlaveHaRisposto(ByVal Indirizzo As String, ByVal Colore As KnownColor)
        Esegui(Sub(f)
                   f.SlaveAddress = Indirizzo
                   ' PerformClick on a hidden button does nothing, so the button is shown only for
                   ' the click.
                   f.ButtonDebug.Visible = True
                   f.ButtonDebug.PerformClick()
                   f.ButtonDebug.Visible = False
                   ' 03 answers and gives green, while 07 has no board and gives red.
                   Assert.Equal(Color.FromKnownColor(Colore), f.Status.BackColor)
                   Assert.Contains("slave " & Indirizzo, f.Status.Text)
               End Sub)
    End Sub

    <Fact>
    Public Sub NessunaRispostaNonEAckNeHopperVuoto()
        Esegui(Sub(f)
                   f.SlaveAddress = "07"
                   ' With no reply there is neither an ACK nor an empty hopper; at 03,
                   ' SchedeCcTalk answers the A6 status with four zero bytes.
                   Assert.False(f.AspettaFineSpalettamento())
                   Assert.False(f.TxFactoryPwd(New Byte(5) {}, True))
                   f.SlaveAddress = "03"
                   Assert.True(f.AspettaFineSpalettamento())
               End Sub)
    End Sub

    <Fact>
    Public Sub NakDelSeparatoreSenzaPassword()
        Esegui(Sub(f)
                   f.SlaveAddress = "02"
                   ' Header 01 clears the password in SchedeCcTalk, so the next 0A CC receives
                   ' header 05, a NAK.
                   f.SendHeader("02", "01")
                   f.SendHeader("02", "FF", "0ACC00")
                   Assert.True(f.CheckNack())
                   Assert.False(f.CheckAck())
                   ' Six password bytes with FF 01 or FA set the password, after which 0A CC on
                   ' this "separatore3" board returns 80h+3 = 83h.
                   Assert.True(f.TxFactoryPwd(New Byte(5) {}, True))
                   f.SendHeader("02", "FF", "0ACC00")
                   Assert.False(f.CheckNack())
                   Assert.Equal(&H83, f.RxData(0))
               End Sub)
    End Sub

    <Fact>
    Public Sub SRecordErratoRipetutoFinoAlRifiuto()
        Dim Cartella As String = CreaPacchetto("firmware errato", False)
        ' The bad line sends 53 31 05 00 10 01 02 03 E0: nine bytes where the count 05 allows
        ' eight, and the bytes from the count onwards sum to FBh rather than FFh.
        File.WriteAllLines(Path.Combine(Cartella, "errato.u19"), {SRecord(0, {1, 2, 3}), "S1050010010203E0"})
        Esegui(Sub(f)
                   Start(f, "firmware errato")
                   Assert.StartsWith("Impossibile aggiornare l'articolo selezionato", f.Status.Text)
                   ' La riga con checksum errato ha risposta 32h ed è reinviata fino a dieci volte
                   Assert.Equal(10, f.Terminal.Items.Cast(Of String).Count(Function(r) r Like "* > 5331050010010203E0*"))
                   ' There are nine lines ending in "]", one fewer than the ten sends counted
                   ' above.
                   Assert.Equal(9, f.Terminal.Items.Cast(Of String).Count(Function(r) r Like "*]"))
               End Sub)
    End Sub

End Class
