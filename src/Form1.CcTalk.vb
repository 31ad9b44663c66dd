Imports System.IO 'Necessario per leggere i percorsi
Imports System.IO.Ports 'Necessario per gestire porta seriale
Imports System.Drawing.Drawing2D
Imports Ionic.Zip

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Public flag_ho_ricevuto_eco_tx As Boolean
    Private tipo_di_dispositivo_da_aggiornare As TIPI_DI_DISPOSITIVI_GESTITI
    Public lenParteDati As Integer
    Public flag_en_broadcast_con_risposte_multiple As Boolean
    Public SlaveAddress As String
    Public SonoMaster As Boolean
    Public TimeTx As UInteger
    Public TimeRx As UInteger
    Public Risposta As String
    Public Buffer As String
    Public MyCommand As String
    Public RxByte() As Byte
    Public RxData() As Byte
    Public RispostaAscii As String
    Public NonRisponde As Boolean
    Public TimedOut As Boolean
    Public PrimaEraInMonitor As Boolean
    Public UpgradeDaInserire As String
    Public TipoScheda As String
    Public ProgTx() As Byte
    Public RispostaPronta As Boolean
    Public BufferRx As String
    Public ccTalkRx() As Byte
    Public TurnOnLamp As Byte
    Public DisplayStatus As Byte

    Friend WithEvents FlashUpgrade As System.Windows.Forms.Button
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents TitoloScheda As System.Windows.Forms.TextBox

#Region " Dichiarazioni CCTalk "


    ''' <summary>
    ''' Answers frames from the board as if the PC were the addressed device. bufferIn holds hex
    ''' bytes separated by spaces, and each "?" matches one character, so "??" stands for one byte.
    ''' The first match wins, so a new pattern must not sit behind a broader earlier one.
    ''' </summary>
    Private Sub GeneraRispostaPC(ByVal bufferIn As String)
        If bufferIn Like "65 00 01 FE ??" Then ' 3.a.1 Scritta in HEADER|Richiesta Address
            Ack()
            AddChkSum()
        ElseIf bufferIn Like "65 01 01 FF FF ??" Then    'LEGGI STATO DELLE LINEE (2.a.15 FFH)(apre ed chiude comunicazione) LINEE(1 val) 
            ReDim ccTalkTx(4) '"65 02 01 FF FF XX CK
            ccTalkTx(0) = 1 'Scrivere 1
            ' Length 1, so one data byte follows the header at index 4. The source field copies
            ' byte 0 of the received frame, its destination, so the reply comes from the address
            ' that was asked.
            ccTalkTx(1) = Val("&h01")
            ccTalkTx(2) = ccTalkRx(0)
            ccTalkTx(3) = 0
            ccTalkTx(4) = TipoTestHW
            'bit0= 1; lampa luce-\
            'bit1= 1; lampa luce/
            'bit2= 1; lampa acc. 100%
            'bit3= 1; lampa vert. 100%
            'bit2÷3= 01; lampa vert. 50%
            'bit4= 1; spia bianca stato normale
            'bit5= 1; spia bianca allarme
            'bit6= 1; spia rossa stato ok
            'bit7= 1; spia rossa in allarme
            AddChkSum()
            PacchettoInviato = True
        ElseIf bufferIn Like "65 02 01 FF FE ?? ??" Then    'LEGGI STATO DELLE LINEE (2.a.15 FFH)(apre ed chiude comunicazione) LINEE(1 val) 
            Ack()
            AddChkSum()
        ElseIf bufferIn Like "65 01 01 FF FD ??" Then    'LEGGI STATO DELLE LINEE (2.a.15 FFH)(apre ed chiude comunicazione) LINEE(1 val) 
            ReDim ccTalkTx(4) '"65 02 01 FF FF XX CK
            ccTalkTx(0) = 1 'Scrivere 1
            ccTalkTx(1) = Val("&h01")
            ccTalkTx(2) = ccTalkRx(0)
            ccTalkTx(3) = 0
            ccTalkTx(4) = TurnOnLamp
            'bit0= 1; lampa luce-\
            'bit1= 1; lampa luce/
            'bit2= 1; lampa acc. 100%
            'bit3= 1; lampa vert. 100%
            'bit2÷3= 01; lampa vert. 50%
            'bit4= 1; spia bianca stato normale
            'bit5= 1; spia bianca allarme
            'bit6= 1; spia rossa stato ok
            'bit7= 1; spia rossa in allarme
            AddChkSum()
        ElseIf bufferIn Like "65 01 01 FF FC ??" Then    'LEGGI STATO DELLE LINEE (2.a.15 FFH)(apre ed chiude comunicazione) LINEE(1 val) 
            ReDim ccTalkTx(4) '"65 02 01 FF FF XX CK
            ccTalkTx(0) = 1 'Scrivere 1
            ccTalkTx(1) = Val("&h01")
            ccTalkTx(2) = ccTalkRx(0)
            ccTalkTx(3) = 0
            ccTalkTx(4) = DisplayStatus
            'bit0= 1; lampa luce-\
            'bit1= 1; lampa luce/
            'bit2= 1; lampa acc. 100%
            'bit3= 1; lampa vert. 100%
            'bit2÷3= 01; lampa vert. 50%
            'bit4= 1; spia bianca stato normale
            'bit5= 1; spia bianca allarme
            'bit6= 1; spia rossa stato ok
            'bit7= 1; spia rossa in allarme
            AddChkSum()
        ElseIf bufferIn Like "65 03 01 FF FB ?? ?? ??*" Then   'Abilita scrittura in EEPROM SE=46 FA 55
            Ack()
            AddChkSum()
        ElseIf bufferIn Like "65 03 01 FF FA ?? ?? ??*" Then    'Disabilita scrittura in EEPROM"DI
            Ack()
            AddChkSum()     'checksum
        ElseIf bufferIn Like "65 01 01 FF 03 ??*" Then  'Richiesta trasferimento file LD  Inizio 5
            ' Waits with no time limit until RispostaPronta is set elsewhere. ProgTx is then sent
            ' as it is, with no AddChkSum, so it must already be a complete frame.
            While True
                Application.DoEvents()
                If RispostaPronta Then Exit While
            End While
            ReDim ccTalkTx(ProgTx.Length - 1)
            For ccTx As Integer = 0 To ProgTx.Length - 1
                ccTalkTx(ccTx) = ProgTx(ccTx)
            Next
            PacchettoInviato = True
        ElseIf bufferIn Like "65 01 01 FF 02 ??*" Then  'Richiesta trasferimento file FW  Inizio   
            While True
                Application.DoEvents()
                If RispostaPronta Then Exit While
            End While
            ReDim ccTalkTx(ProgTx.Length - 1)
            For ccTx As Integer = 0 To ProgTx.Length - 1
                ccTalkTx(ccTx) = ProgTx(ccTx)
            Next
            PacchettoInviato = True
        ElseIf BufferRx Like "*65 02 01 FF 03 00 ??*" Then  'Scrittura ok sul file ld
            Ack()
            AddChkSum()
        ElseIf BufferRx Like "*65 02 01 FF 03 05 ??*" Then  'Fine scrittura ok sul file ld
            Ack()
            AddChkSum()
        ElseIf BufferRx Like "*65 ?? 01 FF 02 ?? ??*" Then  'Scrittura ok sul file FW
            ' The firmware write is acknowledged only when RxCompleta is set; otherwise ccTalkTx
            ' is left as it was.
            If RxCompleta = True Then
                Ack()
                AddChkSum()
            End If

        Else
            ' Clearing RispostaPronta makes the transfer branches wait for a new ProgTx.
            RispostaPronta = False
        End If
    End Sub
#End Region

    Private Sub FlashUpgrade_Click(ByVal sender As Object, ByVal e As EventArgs) Handles FlashUpgrade.Click
        ForzaUpgrade()
    End Sub

    Private Function ForzaUpgrade() As Boolean
        Dim Esito As Boolean
        ForzaUpgrade = False

        If SerialPort1.IsOpen = False Then
            Status_Bar(Color.Red, "Devi prima aprire una porta seriale")
            Exit Function
        End If
        ProgressBar1.Maximum = 100
        FlashUpgrade.Enabled = False

        SonoMaster = True
        If Not IsEmpty(UpgradeDaInserire) Then
            TitoloScheda.Text = EstraiFile(UpgradeDaInserire)
            Log.Msg(String.Format("UpgradeDaInserire={0}", UpgradeDaInserire), True)
        Else
            TitoloScheda.Text = ""
        End If
        ' Without a logo or image job a firmware file is required; with none chosen the button is
        ' re-enabled and nothing is sent.
        If pacchettoCMT.aggiornamentoLogo Or pacchettoCMT.aggiornamentoImmagini Then
        Else
            If UpgradeDaInserire = "" Then
                GoTo uscita
            End If
        End If

        AlimentaChange(False, "", False)
        Aspetta(500)
        TipoScheda = CheckCard()
        If NonRisponde Then 'Controllo se la scheda risponde
            GoTo uscita
        End If
        ' Firmware, then logo, then images, each only if the previous step succeeded. Esito
        ' starts True, so logo and images still run when no firmware is requested.
        If pacchettoCMT.aggiornamentoLogo Or pacchettoCMT.aggiornamentoImmagini Then
            Esito = True
            If pacchettoCMT.aggiornamentoFw Then Esito = InserFirmware(False)
            If Esito And pacchettoCMT.aggiornamentoLogo Then
                TitoloScheda.Text = EstraiFile(pacchettoCMT.file_logo)
                Esito = ScriviLogoH7(pacchettoCMT.file_logo, -1)
            End If
            If Esito And pacchettoCMT.aggiornamentoImmagini Then
                TitoloScheda.Text = ""
                Esito = ScriviImmaginiH7(pacchettoCMT.path_immagini, -1, False)
            End If
            ' The restart is sent only after every requested step succeeded.
            If Esito Then
                Log.Msg("Restart!", True)
                Tx_Monitor_X()
                Status_Bar(Color.Green, "Restart...")

                Aspetta(1000)
            End If
            If Esito Then
                Status_Bar(Color.Green, "Procedure completed: Ok!")
            Else
                Status_Bar(Color.Red, "Error!")
            End If
        Else
            Esito = InserFirmware(True)
        End If
        ForzaUpgrade = Esito
        SonoMaster = False
        ' Reached only when the board answered; the jumps to uscita leave SonoMaster and the baud
        ' rate as they are.
        SerialPort1.BaudRate = 9600
uscita:
        FlashUpgrade.Enabled = True
    End Function
#Region " Funzioni Principali "

    ''' <summary>
    ''' Builds an empty-data reply: destination 01, length 0, source taken from byte 0 of the
    ''' received frame, header 0. Callers append the checksum with AddChkSum.
    ''' </summary>
    Private Sub Ack()
        ReDim ccTalkTx(3)
        ccTalkTx(0) = 1
        ccTalkTx(1) = 0
        ccTalkTx(2) = ccTalkRx(0)
        ccTalkTx(3) = 0
    End Sub

    ''' <summary>
    ''' Returns what the board sends back to the single byte 86, without its first byte, or "" when
    ''' SendHeader gets no answer, the port cannot be reopened or every attempt times out.
    ''' </summary>
    Public Function CheckCard() As String
        Dim NumRx As Short
        Dim Carattere As String
        Dim RispostaChr As String
        Dim Tentativo As Integer
        Dim TempoInizio As UInteger = 0
        Dim TempoAttuale As UInteger = 0
        Dim TempoFine As UInteger = 0
        Dim TempoUltimoByte As UInteger = 0
        Dim Comando() As Byte
        CheckCard = ""
        PrimaEraInMonitor = False
        If SlaveAddress = "" Then
            If Not tipo_di_dispositivo_da_aggiornare = TIPI_DI_DISPOSITIVI_GESTITI.CMT_ARM1 Then AlimentaChange(True, "Premi questo messaggio e accendi la scheda immediatamente dopo!", False)
        Else
            AlimentaChange(True, "Alimenta la scheda e premi questo messaggio immediatamente dopo!", False)
        End If
        ' Retries up to 150 times with a 50 timeout while the user powers the board; no answer
        ' ends the check with "".
        Risposta = SendHeader("FA", "FF", "06", 50, False, 150)
        If Risposta = "" Then Exit Function

        ' CMT_ARM1 gets its port closed and reopened with pauses around it; a failure to close is
        ' ignored, one to reopen ends the check as if the board had not answered.
        If tipo_di_dispositivo_da_aggiornare = TIPI_DI_DISPOSITIVI_GESTITI.CMT_ARM1 Then
            Aspetta(100)
            Try
                SerialPort1.Close()
            Catch ex As Exception
            End Try
            Aspetta(1000)
            Try
                SerialPort1.Open()
            Catch ex As Exception
                Status_Bar(Color.Red, "Impossibile aprire la " & SerialPort1.PortName)
                NonRisponde = True
                Exit Function
            End Try
        End If
        Status_Bar(Color.Yellow, "Wait, please...")
        ReDim Comando(0)
        Comando(0) = 86
        Tentativo = 0
        Do
            NumRx = -1
            Carattere = ""
            RispostaChr = ""
            Buffer = ""
            SerialPort1.DiscardInBuffer()
            SerialPort1.DiscardOutBuffer()
            ' NumRx is -1, so this leaves RxByte empty for the new attempt.
            ReDim RxByte(NumRx)
            TempoInizio = MyTimer()
            Counter = Counter + 1
            ScriviNelTerminal(0, " > " & HexConv(Comando(0), 2, False))
            SerialPort1.Write(Comando, 0, Comando.Length)
            While True
                Application.DoEvents()
                If SerialPort1.BytesToRead > 0 Then
                    While True
                        Application.DoEvents()
                        NumRx = NumRx + 1
                        TempoUltimoByte = MyTimer()
                        ReDim Preserve RxByte(NumRx)
                        RxByte(NumRx) = CByte(SerialPort1.ReadByte())
                        Carattere = HexConv(RxByte(NumRx), 2, False)
                        Buffer &= Carattere
                        RispostaChr &= Chr(RxByte(NumRx))
                        If SerialPort1.BytesToRead = 0 Then
                            ' Restarting TempoInizio after each burst makes the 100 timeout count
                            ' from the last byte received rather than from the send.
                            TempoInizio = MyTimer()
                            Exit While
                        End If
                    End While
                ElseIf SerialPort1.BytesToRead = 0 And RxByte.Length > Comando.Length Then
                    TempoFine = MyTimer()
                    If Not TempoTrascorso(TempoUltimoByte, TempoFine) < 50 Then
                        RispostaChr = Mid(RispostaChr, 2)
                        CheckCard = RispostaChr
                        Exit Do
                    End If
                End If
                TempoAttuale = MyTimer()
                If Not TempoTrascorso(TempoInizio, TempoAttuale) < 100 Then
                    TimedOut = True
                    Exit While
                End If
            End While
            Tentativo = Tentativo + 1
        Loop While Tentativo <= 50
        Counter = Counter + 1
        ScriviNelTerminal(0, " < " & Buffer)
        Application.DoEvents()
    End Function

    Private Sub SelezionaFwManualmente(Optional ByVal PerInit As String = "", Optional ByVal MyExt As String = "u19")
        OpenFileDialog1.FileName = ""
        OpenFileDialog1.Title = "Selezionare un file per l'upgrade"
        OpenFileDialog1.Filter = "File upgrade (*." & MyExt & ")|*." & MyExt & "|Tutti i file (*.*)|*.*"
        If PerInit <> "" Then OpenFileDialog1.InitialDirectory = PerInit Else OpenFileDialog1.InitialDirectory = PercorsoEXE
        OpenFileDialog1.ShowDialog()
        ' Cancelling the dialog leaves FileName empty, which ForzaUpgrade treats as no firmware
        ' selected.
        UpgradeDaInserire = OpenFileDialog1.FileName
    End Sub

    Public Function CheckAck(Optional ByVal MyAdd As String = Nothing) As Boolean
        Dim MyAck As String
        ' Senza indirizzo si cerca l'ack del destinatario dell'ultimo SendHeader
        If MyAdd Is Nothing Then MyAdd = DestCcTalkPrec
        ' An ack is destination 01, length 00, source MyAdd, header 00, then the checksum; for
        ' MyAdd "FA" the pattern is "*0100FA00??". With no trailing wildcard the ack must be the
        ' last bytes received.
        MyAck = "*0100" & MyAdd & "00??"
        If Risposta Like MyAck Then
            Return True
        Else
            Return False
        End If
    End Function
    Private Function ControlloErrore(ByVal DatiDaVerificare As String) As Boolean
        Dim ck As String
        ControlloErrore = False
        If DatiDaVerificare = "" Then
            Exit Function
        End If
        ' Drops the last two hex digits, the received checksum, recomputes it over the rest and
        ' compares the whole string, so any wrong byte gives False.
        ck = Mid(DatiDaVerificare, 1, DatiDaVerificare.Length - 2)
        ck = AddChkSumSTR(ck)
        If ck = DatiDaVerificare Then ControlloErrore = True Else ControlloErrore = False
    End Function
#End Region
#Region " Terminale di programma "

    Private Sub Terminal_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Terminal.SelectedIndexChanged

    End Sub
#End Region
#Region " Interfaccia Seriale "
    Private DestCcTalkPrec As String
    Public Function SendHeader(ByVal Dest As String, ByVal Header As String, Optional ByVal Data As String = "", Optional ByVal MyRxTimeOut As Short = 500, Optional ByVal Broadcast As Boolean = False, Optional ByVal Tentmax As Byte = 5) As String
        Dim OutDataByte() As Byte
        Dim ByteToSend As Byte
        Dim MyLenghtToSend As Short
        Dim k As Short
        Dim i As Integer
        Dim a As Short
        Dim TempString As String
        Dim RispostaHx As String
        Dim ByteHx As String
        Dim c, cs As Integer
        Dim tmp() As Byte
        Dim LenRisp As Short
        Dim CountT As Short
        Dim QuantiByteStimati As Short
        Dim TxStart As Integer
        Try 'Mi assicuro che se il prossimo messaggio abbia cambiato il desctinatario mi sia messa una regizione di 50 ms in mezzo 
            ' A 50 pause goes in whenever the destination differs from the last one used. The
            ' first call always pauses, since DestCcTalkPrec starts empty.
            If DestCcTalkPrec <> Dest Then Aspetta(50)
            DestCcTalkPrec = Dest
        Catch ex As Exception
        End Try
        Risposta = ""
        NonRisponde = False
        lenParteDati = 0
        If SerialPort1.IsOpen = False Then Return ""
        '        * @details All the byte of the message except the checksum should add up to zero.
        CountT = 1
        While True
            TimedOut = False
            NonRisponde = False
            ' The frame is destination, data length in bytes, source 01, header, data, then the
            ' checksum. Data is a hex string, so it must hold an even number of digits; "06"
            ' counts as one byte.
            MyCommand = Dest & HexConv(Data.Length / 2, 2, False) & "01" & Header & Data
            MyCommand = AddChkSumSTR(MyCommand)

            MyLenghtToSend = MyCommand.Length
            'Tramsformo la stringa presente in MyCommand in un array di byte: ossia 2 sole La gestione della seriale richiede un array di dati da trasmettere
            ReDim OutDataByte(0)

            k = 0
            ' Each pair of hex digits becomes one byte; a pair that is not hex makes the
            ' conversion throw.
            For i = 1 To MyLenghtToSend Step 2
                ByteToSend = CType("&H" & Mid(MyCommand, i, 2), Byte)
                ReDim Preserve OutDataByte(k)
                OutDataByte(k) = ByteToSend
                k = k + 1
            Next
            ' Discarding right before the write keeps bytes left from the previous exchange from
            ' being read as this reply.
            SerialPort1.DiscardInBuffer() 'Svuoto i Buffer seriali all'ultimo momento
            SerialPort1.DiscardOutBuffer()
            RispostaHx = ""
            a = -1
            QuantiByteStimati = MyCommand.Length / 2
            ReDim RxByte(0)
            ReDim RxData(0)
            RxByte(0) = 0
            RxData(0) = 0
            RispostaAscii = ""
            Counter = Counter + 1
            ScriviNelTerminal(0, " > " & MyCommand)
            Try
                FormCollaudoHopper.TxTerminal.Text = MyCommand
            Catch ex As Exception
            End Try
            TimeRx = 0
            TimeTx = MyTimer()
            TxStart = TimeTx
            SerialPort1.Write(OutDataByte, 0, OutDataByte.Length) 'trasmetto
            ' A zero timeout sends the frame and returns "" at once, without reading anything.
            If MyRxTimeOut = 0 Then Return ""
            Dim LenEffettiva As Integer = 0
            Dim NBT As Integer = 0
            Dim StartFound As Integer = 0
            Dim ByteLetti() As Byte = Nothing
            flag_ho_ricevuto_eco_tx = False

            Dim Multiply_Factor As Integer = 1 ' da impostare ad uno per altre rogrammazioni
            Dim LenParteDatiStr As String = ""
            While 1
                If SerialPort1.BytesToRead Then
                    Try
                        ByteToSend = SerialPort1.ReadByte
                        ReDim Preserve ByteLetti(NBT)
                        ByteLetti(NBT) = ByteToSend
                        tmp = ByteLetti
                        ByteHx = HexConv(ByteLetti(NBT), 2, False)
                        RispostaHx += ByteHx
                        LenParteDatiStr = LenParteDatiStr & ByteHx & " "
                        If StartFound Then
                            ReDim Preserve RxByte(LenEffettiva)
                            RxByte(LenEffettiva) = ByteToSend
                            ' Byte 1 of a reply is its data length. A frame is destination,
                            ' length, source, header, data, checksum, so LenRisp is the index of
                            ' the checksum. For an ack 01 00 FA 00 cs, RxByte(1) is 0, LenRisp is
                            ' 4, and the loop stops once LenEffettiva reaches 5, the whole frame.
                            If LenEffettiva >= 1 Then LenRisp = (Multiply_Factor * RxByte(1)) + 4

                            LenEffettiva = LenEffettiva + 1
                        Else
                            ' Without local echo the very first byte read starts the reply. NBT is
                            ' 0 here, so one byte is copied and LenEffettiva becomes 1.
                            If CheckBoxLocalEcho.Checked = False Then
                                StartFound = 1
                                ReDim Preserve RxByte(NBT) 'NECESSARIO PER POTER usare il buffer ridotto già al primo passo
                                c = 0
                                While (1)
                                    RxByte(c) = tmp(c)
                                    If c = NBT Then
                                        cs = c + 1
                                        Exit While
                                    Else
                                        c = c + 1
                                    End If
                                End While
                                LenEffettiva = cs
                            Else
                                ' With local echo on, the line returns our own command first. The
                                ' first OutDataByte.Length bytes are counted and dropped without
                                ' being compared, and the reply starts at RxByte(0) after them.
                                If (NBT + 1) >= OutDataByte.Length Then
                                    flag_ho_ricevuto_eco_tx = True 'ossia siamo a fine tx
                                    flag_ho_ricevuto_eco_tx_almeno_una_volta = True
                                    StartFound = 1
                                    LenEffettiva = 0
                                End If

                            End If
                        End If
                        NBT = NBT + 1
                        'Esco se ho superato il buffer max
                        If LenRisp > 0 Then
                            If LenEffettiva > LenRisp Then
                                Exit While
                            End If
                        End If
                        'Mio algortimo per uscire se dopo il tx ho NBT>=1 e lo stream é pari all'Header: ovvero ho ricevuto qualcosuno di diveso dal master
                        If LenEffettiva > 0 Then
                            ' For header FD the exchange ends at the first reply byte unless
                            ' flag_en_broadcast_con_risposte_multiple is set. That flag is cleared
                            ' after every exchange, so it must be set again before each call.
                            If (Header = "FD") Then
                                If flag_en_broadcast_con_risposte_multiple Then
                                Else
                                    Exit While
                                End If

                            End If
                        End If

                    Catch ex As Exception
                        Log.Ex("SendHeaderCKSChiaro/#2", ex)
                        SerialPort1.DiscardInBuffer()
                        Log.Msg("SendHeaderCKSChiaro/#3", True)
                        Exit While
                    End Try
                End If
                ' The timeout counts from the start of transmission, not from the last byte, so a
                ' whole reply must arrive within MyRxTimeOut, also across midnight.
                If TempoTrascorso(TxStart, MyTimer()) > MyRxTimeOut Then
                    TimedOut = True
                    NonRisponde = True
                    Exit While
                End If
            End While
            Try
                FormCollaudoHopper.RxTerminal.Text = RispostaHx
            Catch ex As Exception
            End Try
            Counter = Counter + 1
            ScriviNelTerminal(0, " < " & RispostaHx)
            flag_en_broadcast_con_risposte_multiple = False


            ' Broadcast replies get no checksum check and no retry. The returned string drops as
            ' many hex pairs as the command has bytes, which removes the echoed command when local
            ' echo is on.
            If Broadcast Then
                If LenEffettiva <= 0 Then  'Se non ha rispsoti
                    RispostaHx = ""
                    ReDim RxData(0)
                    NonRisponde = True
                Else
                    Risposta = RispostaHx
                    For i = 0 To LenEffettiva - 1
                        ReDim Preserve RxData(i)
                        RxData(i) = RxByte(i)
                        If RxByte(i) = 0 Then
                            RispostaAscii += Chr(1) 'In questo modo la risposta sara 01 e non 00
                        Else
                            RispostaAscii += Chr(RxByte(i))
                        End If
                    Next
                End If
                SendHeader = Mid(RispostaHx, 2 * OutDataByte.Length + 1)
                GoTo FINE
            End If
            If TimedOut Then 'Se nonrisponde
                SendHeader = ""
                ' Attempts count from CountT = 1. With Tentmax 5, six attempts are made when every
                ' one times out, but only five when every reply fails the checksum below.
                If CountT <= Tentmax Then
                    CountT = CountT + 1
                    Aspetta(100)
                Else
                    NonRisponde = True
                    GoTo FINE
                End If
                Continue While
            End If
            TempString = ""
            For i = 0 To LenEffettiva - 1
                TempString &= HexConv(RxByte(i), 2, False)
            Next
            If ControlloErrore(TempString) Then
                a = 0
                ReDim RxData(a)
                RispostaAscii = "" 'Dichiaro la stringa che conterra la risposta del buffer RxData convertita in ASCII
                ' Data bytes run from RxByte(4) to LenRisp - 1, skipping destination, length,
                ' source and header and leaving out the checksum. With length 3, LenRisp is 7 and
                ' bytes 4 to 6 are kept.
                For k = 4 To LenRisp - 1
                    ReDim Preserve RxData(a)
                    RxData(a) = RxByte(k)
                    lenParteDati += 1
                    a = a + 1
                    RispostaAscii += Chr(RxByte(k))
                Next
                ' Risposta and the return value keep the full received hex, including any echoed
                ' command, which is why CheckAck matches with a leading wildcard.
                Risposta = RispostaHx
                SendHeader = RispostaHx
                GoTo FINE
            Else
                'Se mi é arrivata una risposta che pero non corrisponde al checksum calcolato o se non ho dato una risposta
                CountT = CountT + 1
                If CountT > Tentmax Then
                    GoTo failed
                End If
                Aspetta(100)
            End If

        End While
failed:
        SendHeader = ""
        RispostaHx = ""
        NonRisponde = True
FINE:
        If SendHeader <> "" Then NonRisponde = False
    End Function
#End Region
End Class
