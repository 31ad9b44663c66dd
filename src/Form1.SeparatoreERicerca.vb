' Updates the firmware of a sorting unit attached to a hopper over a ccTalk serial link, and finds
' the PC's ccTalk port and the boards on the bus. CercaSeriale opens each listed port and keeps
' the first one on which TestaEco sees its own bytes echoed back. CercaSlave then polls a range of
' addresses, records each board that replies in SlaveIdentificati, and picks its upgrade file
' through IdentiCardUpgrade, which reads the product's configuration file. aggiornaSeparatoreSPI
' needs an open port, a hopper of an accepted type at SlaveAddress and UpgradeDaInserire set. It
' then reads the old check code and version, enters monitor mode, streams the file line by line,
' closes flash access and reads back the new values. The shared fields Risposta, RxData and
' RispostaAscii are read after each SendHeader call, and SlaveAddress chooses the target of every
' command.
Imports AggiornamentoSchede.ModuleZalvazo
Imports System.IO
Imports System.Math

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Port names that CercaSeriale tries in order; its index is also used as the ComboBoxCom
    ''' index, so both lists must keep the same order.
    ''' </summary>
    Private listaPorteCom() As String
    ''' <summary>
    ''' Lines of the configuration file; IdentiCardUpgrade overwrites them from index 0 on every
    ''' call.
    ''' </summary>
    Public ParametriFile() As String

    ''' <summary>
    ''' Returns True only when the post-write poll sees a good status; every early exit and every
    ''' jump to cancellabuffer leaves the False set on the next line.
    ''' </summary>
    Private Function aggiornaSeparatoreSPI() As Boolean
        aggiornaSeparatoreSPI = False

        If SerialPort1.IsOpen = False Then
            Status_Bar(Color.Red, "Devi aprire una porta seriale")
            Exit Function
        End If
        Dim Indice As Integer = 0
        Dim versionebasso As String = ""
        Dim versionemedio As String = ""
        Dim versionealto As String = ""
        Dim checkcode As String = ""

        Risposta = SendHeader(SlaveAddress, "FF", "08", 500, False, 5)
        TipoScheda = RispostaAscii
        ' The And of three inequalities lets the update go on only when the board code equals one
        ' of the three accepted hopper codes.
        If (TipoScheda <> "AH34MC_02" And TipoScheda <> "AH34MC" And TipoScheda <> "AH44MC_01") Then
            Status_Bar(Color.Red, "Il separatore puo essere aggiornato solo se è collegato un hopper Evolution.")
            Exit Function
        End If

        AspettaFineSpalettamento() 'verifica che sia vuoto
        Dim NumeroNack As Byte = 0
        ' The separator queries below are sent only after this password, and CercaSlave sends the
        ' same one before its own separator read.
        TxFactoryPwd(New Byte() {&H0, &H0, &H0, &H0, &H0, &H0}, True) 'password del costruttore
        ' Up to 10 NACKs are retried 100 ms apart and the 11th gives up. Any non-NACK reply whose
        ' first byte is not one of the three known types ends the update.
        Do
            Application.DoEvents()
            Risposta = SendHeader(SlaveAddress, "FF", "0ACC00", 500, False, 5) 'Leggi il tipo di separatore
            If CheckNack() Then
                NumeroNack = NumeroNack + 1
                If NumeroNack > 10 Then Exit Function
                Aspetta(100)
                GoTo nextpolling
            End If
            If RxData(0) = Val("&H82") Then
                Status_Bar(Color.Yellow, "Individuato separatore a 2vie ")
                Exit Do
            End If
            If RxData(0) = Val("&H83") Then
                Status_Bar(Color.Yellow, "Individuato separatore a 3vie ")
                Exit Do
            End If
            If RxData(0) = Val("&H85") Then
                Status_Bar(Color.Yellow, "Individuato separatore a 5vie ")
                Exit Do
            End If
            Status_Bar(Color.Red, "Separatore non rilevato!")
            Exit Function
nextpolling:
        Loop
        Application.DoEvents()
        ' On a good reply, Mid(Risposta, Len-5, 4) keeps four hex digits before the last byte. For
        ' a 20-character reply that is characters 15 to 18.
        Risposta = SendHeader(SlaveAddress, "FF", "0AD003000002", 500, False, 5) 'Leggi il codice di controllo del software
        Try
            If RxData(0) = Val("&h80") Then
                checkcode = Mid(Risposta, Len(Risposta) - 5, 4)
            Else
                checkcode = ""
            End If
        Catch ex As Exception
            checkcode = ""
        End Try
        Risposta = SendHeader(SlaveAddress, "FF", "0AD003000003", 500, False, 5) 'Leggi la versione
        Try
            If RxData(0) = Val("&h80") Then
                versionealto = Mid(RispostaAscii, 2)
            Else
                versionealto = ""
            End If
        Catch ex As Exception
            versionealto = ""
        End Try
        ' A unit that reports a version but no check code is listed as not upgradable, and nothing
        ' is written.
        If checkcode = "" And versionealto <> "" Then
            Status_Bar(Color.Yellow, "Sep 2vie non aggiornabile: " & versionealto)
            Exit Function
        End If
        ' Unlike the call above, this result is checked, so a unit that is not empty stops the
        ' update before monitor mode.
        If AspettaFineSpalettamento() = False Then Exit Function
        ' Up to five attempts 50 ms apart. When none gets 0x80 the loop runs out with Indice = 6,
        ' which is the test just below.
        For Indice = 1 To 5
            Risposta = SendHeader(SlaveAddress, "FF", "0AE000", 500, False, 5) 'entrare in monitor
            If RxData(0) = Val("&h80") Then Exit For
            Aspetta(50)
        Next
        If Indice = 6 Then
            Status_Bar(Color.Red, "Il separatore non vuole entrare in monitor mode")
            aggiornaSeparatoreSPI = False
            Exit Function
        End If
        Risposta = SendHeader(SlaveAddress, "FF", "0AD003000000", 500, False, 5) 'Leggi il tipo di scheda
        Try
            ' Mid(..., 2) drops the first character of the ASCII reply, as the version reads above
            ' do.
            versionemedio = Mid(RispostaAscii, 2)
        Catch ex As Exception
            versionemedio = ""
        End Try
        Risposta = SendHeader(SlaveAddress, "FF", "0AD003000001", 500, False, 5) 'Leggi la versione del firmware SBT
        Try
            versionebasso = Mid(RispostaAscii, 2)
        Catch ex As Exception
            versionebasso = ""
        End Try

        'individua quale file di aggiornamento usare
        If UpgradeDaInserire = "" Then
            Status_Bar(Color.Red, "File non selezionato correttamente")
            Exit Function
        End If

        'inizio inserimento dati nella matrice
        Dim LineaAttuale As String = ""
        Dim NumeroLinee As Integer = -1
        Dim Indirizzo As String = ""
        Dim Fallimenti As Integer = 0
        Dim Dati() As String
        ' The second ReDim leaves Dati with no elements, so NumeroLinee and the array bounds stay
        ' in step as lines are added.
        ReDim Preserve Dati(0)
        ReDim Dati(-1)
        Try
            FileOpen(10, (UpgradeDaInserire), OpenMode.Input)
        Catch
            Status_Bar(Color.Magenta, ErrorToString(Err.Number))
            GoTo cancellabuffer
        End Try
        ' Blank lines are skipped, and each kept line loses its first character. A line "X1000AB"
        ' is stored as "1000AB".
        Do
            Application.DoEvents()
            If EOF(10) = True Then Exit Do
            LineaAttuale = LineInput(10)
            If LineaAttuale <> "" Then
                NumeroLinee = NumeroLinee + 1
                ReDim Preserve Dati(NumeroLinee)
                Dati(NumeroLinee) = Mid(LineaAttuale, 2)
            End If
        Loop
        FileClose()
        'fine

        If NumeroLinee < 0 Then GoTo cancellabuffer
        ProgressBar1.Value = 0
        ' The maximum is the index of the last line, so ProgressBar1.Value = Indice reaches it on
        ' the final line.
        ProgressBar1.Maximum = NumeroLinee

        Status_Bar(Color.White, "Vecchia versione: " & versionebasso & " " & versionealto & " crc=" & checkcode & " Aggiornamento del separatore " & versionemedio & " in corso.")

        ' Fallimenti counts consecutive failures on the current line and is reset only by an 0x80
        ' reply. No reply, 0x83 and 0x0F each retry the same line after 100 ms, and the fifth
        ' failure in a row aborts.
        For Indice = 0 To NumeroLinee 'scrivi il file sulla cpu
riprova:
            Application.DoEvents()
            ' The first two hex digits of the line plus 5 are passed to HexConv with width 2. For
            ' a line starting "10", &H10 = 16 and 16 + 5 = 21.
            Indirizzo = HexConv(Val("&H" & Mid(Dati(Indice), 1, 2)) + 5, 2, False)
            ' The 1000 ms timeout per line is double the one used for the queries.
            Risposta = SendHeader(SlaveAddress, "FF", "0AE1" & Indirizzo & Dati(Indice), 1000, False, 5) 'inserisci dati nel buffer della cpu
            If Risposta = "" Then
                Aspetta(100)
                Fallimenti = Fallimenti + 1
                If Fallimenti < 5 Then
                    GoTo riprova
                End If
                Status_Bar(Color.Red, "Il separatore non risponde all'aggiornamento")
                aggiornaSeparatoreSPI = False
                GoTo cancellabuffer
            End If
            ' 0x81, 0x82, 0x84 and 0x85 stop the update at once. Any other first byte falls
            ' through to the NACK check below.
            Select Case RxData(0)

                Case Val("&h80")
                    Fallimenti = 0
                    ProgressBar1.Value = Indice

                Case Val("&h81")
                    Status_Bar(Color.Red, "Verificare il file di aggiornamento del separatore. Wrong address")
                    aggiornaSeparatoreSPI = False
                    GoTo cancellabuffer

                Case Val("&h82")
                    Status_Bar(Color.Red, "Verificare il file di aggiornamento del separatore. Buffer overflow")
                    aggiornaSeparatoreSPI = False
                    GoTo cancellabuffer

                Case Val("&h83")
                    Aspetta(100)
                    Fallimenti = Fallimenti + 1
                    If Fallimenti < 5 Then
                        GoTo riprova
                    End If
                    Status_Bar(Color.Red, "Il separatore non si aggiorna. Flash write error")
                    GoTo cancellabuffer

                Case Val("&h84")
                    Status_Bar(Color.Red, "Verificare il file di aggiornamento del separatore. No match with separator")
                    aggiornaSeparatoreSPI = False
                    GoTo cancellabuffer

                Case Val("&h85")
                    Status_Bar(Color.Red, "Verificare il file di aggiornamento del separatore. File error")
                    aggiornaSeparatoreSPI = False
                    GoTo cancellabuffer

                Case Val("&h0F")
                    Aspetta(100)
                    Fallimenti = Fallimenti + 1
                    If Fallimenti < 5 Then
                        GoTo riprova
                    End If
                    Status_Bar(Color.Red, "Command or Checksum error")
                    GoTo cancellabuffer
            End Select
            ' This check runs after every reply, 0x80 included, so a NACK on any line aborts the
            ' whole write.
            If CheckNack() Then
                Status_Bar(Color.Red, "Interruzione dell'upgrade del separatore. Provare a ripetere il ciclo di aggiornamento.")
                aggiornaSeparatoreSPI = False
                GoTo cancellabuffer
            End If
        Next
        ' This is the same closing packet as cancellabuffer, sent here on the success path with a
        ' 50 ms timeout.
        Risposta = SendHeader(SlaveAddress, "FF", "0AEA00", 50, False, 1) 'chiusura dell'accesso al flash del separatore (necessario questo pacchetto!)
        ' Polls up to 11 times, 100 ms apart. If no pass sees status "80", the loop ends with
        ' Indice = 11.
        For Indice = 0 To 10
            Application.DoEvents()
            Aspetta(100)
            Risposta = SendHeader(SlaveAddress, "FF", "0AD003000002", 500, False, 5) 'Leggi il codice di controllo del software
            Try
                checkcode = Mid(Risposta, Len(Risposta) - 5, 4)
            Catch ex As Exception
                checkcode = ""
            End Try

            ' The reply's last eight hex digits are a two-digit status, the four-digit check code
            ' and a final byte. So Len-7 is the status and Len-5 the code taken above; a shorter
            ' reply is polled again.
            If Len(Risposta) >= 8 AndAlso Mid(Risposta, Len(Risposta) - 7, 2) = "80" Then
                ' On success the check code and version are read again with the same RxData test
                ' as before the write, so the status bar shows old and new values side by side.
                aggiornaSeparatoreSPI = True
                Risposta = SendHeader(SlaveAddress, "FF", "0AD003000002", 500, False, 5) 'Leggi il codice di controllo del software
                Try
                    If RxData(0) = Val("&h80") Then
                        checkcode = Mid(Risposta, Len(Risposta) - 5, 4)
                    Else
                        checkcode = ""
                    End If
                Catch ex As Exception
                    checkcode = ""
                End Try
                Risposta = SendHeader(SlaveAddress, "FF", "0AD003000003", 500, False, 5) 'Leggi la versione
                Try
                    If RxData(0) = Val("&h80") Then
                        versionealto = Mid(RispostaAscii, 2)
                    Else
                        versionealto = ""
                    End If
                Catch ex As Exception
                    versionealto = ""
                End Try
                Status_Bar(Color.White, "Nuova versione: " & versionebasso & " " & versionealto & " crc=" & checkcode & " Aggiornamento del separatore completato.")
                Exit For
            End If
        Next
        If Indice = 11 Then
            aggiornaSeparatoreSPI = False
        End If
        ' Both the success and the timeout path leave the bar full.
        ProgressBar1.Value = ProgressBar1.Maximum
        Exit Function
' The failure paths after the monitor was entered jump here, so the flash access is still
' closed, also after a partial write.
cancellabuffer:
        ' This runs for an empty or unreadable file and for every aborted line, so the separator
        ' does not stay with its flash open.
        Risposta = SendHeader(SlaveAddress, "FF", "0AEA00", 50, False, 1) 'chiusura dell'accesso al flash del separatore (necessario questo pacchetto!)
        ProgressBar1.Value = ProgressBar1.Maximum
    End Function
    ''' <summary>
    ''' Returns True when the bytes read back begin with the test pattern just sent, which is the
    ''' echo a ccTalk interface gives on its own line. It also fills Buffer and RxByte and may set
    ''' TimeRx.
    ''' </summary>
    Private Function TestaEco() As Boolean
        Dim ByteToSend() As Byte = {}
        Dim CommandLen As Integer = 0
        Dim IndiceByte As Integer = 0
        Dim Ripetizione As Integer = 0
        ScriviNelTerminal(0, " > Imposizione della fine delle trasmissioni del master...")
        ' The burst is 48 zero bytes, sent 11 times with 50 ms between bursts. Anything received
        ' is discarded, so the echo test starts from a quiet line.
        For Ripetizione = 0 To 10 'vedi cctalk manual 7.7 >= 4
            MyCommand = "00" & "00" & "00" & "00" & "00" & "00" & "00" & "00" & "00" & "00" &
                        "00" & "00" & "00" & "00" & "00" & "00" & "00" & "00" & "00" & "00" &
                        "00" & "00" & "00" & "00" & "00" & "00" & "00" & "00" & "00" & "00" &
                        "00" & "00" & "00" & "00" & "00" & "00" & "00" & "00" & "00" & "00" &
                        "00" & "00" & "00" & "00" & "00" & "00" & "00" & "00"
            CommandLen = MyCommand.Length
            ReDim ByteToSend(0)
            IndiceByte = 0
            ' Each pair of hex digits becomes one byte through CByte("&H" & pair). "55AA" gives
            ' &H55, &HAA.
            For stringaToD = 1 To CommandLen Step 2
                Dim tempStringa As String = "&H" & Mid$(MyCommand, stringaToD, 2)
                ReDim Preserve ByteToSend(IndiceByte)
                ByteToSend(IndiceByte) = CByte(tempStringa)
                IndiceByte = IndiceByte + 1
            Next
            SerialPort1.DiscardInBuffer()
            SerialPort1.DiscardOutBuffer()
            SerialPort1.Write(ByteToSend, 0, ByteToSend.Length)
            Aspetta(50)
            SerialPort1.DiscardInBuffer()
            SerialPort1.DiscardOutBuffer()
        Next
        MyCommand = "55" & "AA" & "55" & "AA" & "55" & "AA" & "55" & "AA" & "55" & "AA"
        CommandLen = MyCommand.Length
        ReDim ByteToSend(0)
        IndiceByte = 0
        For stringaToD = 1 To CommandLen Step 2
            Dim tempStringa As String = "&H" & Mid$(MyCommand, stringaToD, 2)
            ReDim Preserve ByteToSend(IndiceByte)
            ByteToSend(IndiceByte) = CByte(tempStringa)
            IndiceByte = IndiceByte + 1
        Next
        SerialPort1.DiscardInBuffer()
        SerialPort1.DiscardOutBuffer()
        ScriviNelTerminal(0, " > " & MyCommand & ": Test eco cctalk.")
        SerialPort1.Write(ByteToSend, 0, ByteToSend.Length)
        ' Only bytes already buffered after 50 ms are read, because the loop stops as soon as
        ' BytesToRead is zero.
        Aspetta(50)
        Dim index As Integer = 0
        Dim StrprovaHex As String = ""
        Buffer = ""
        Do While SerialPort1.BytesToRead > 0
            Try
                index = index + 1
                ' RxByte is filled from index 1, so index 0 is never written here.
                ReDim Preserve RxByte(index)
                RxByte(index) = SerialPort1.ReadByte
                StrprovaHex = HexConv(RxByte(index), 2, False)
                ' TimeRx is set once, at the first byte that makes RxByte longer than the bytes
                ' sent, and only while it is still 0.
                If RxByte.Length > ByteToSend.Length And TimeRx = 0 Then TimeRx = MyTimer()
                Buffer = Buffer & StrprovaHex
            Catch
                SerialPort1.DiscardInBuffer()
                Exit Do
            End Try
            Application.DoEvents()
        Loop
        ScriviNelTerminal(0, " < " & Buffer & ": stringa ricevuta.")
        ' Like with "*" makes this a prefix test. An echo "55AA55AA55AA55AA55AA" followed by any
        ' further bytes still passes.
        If Buffer <> "" And Buffer Like (MyCommand & "*") Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Keeps only the digit characters, in order. "COM12" gives "12"; empty input or text with no
    ''' digits gives "".
    ''' </summary>
    Private Function estrainumeri(ByVal MyText As String) As String
        estrainumeri = ""
        If MyText = "" Then Exit Function
        Dim lunghecoMyText As Integer = MyText.Length
        Dim MyChr As String = ""
        For contoNumeri = 1 To lunghecoMyText
            MyChr = Mid(MyText, contoNumeri, 1)
            If MyChr Like "#" Then estrainumeri += Mid(MyText, contoNumeri, 1)
        Next
    End Function
    ''' <summary>
    ''' Returns True and leaves the port open and selected on the first port that passes TestaEco.
    ''' An empty port list returns False with no message.
    ''' </summary>
    Private Function CercaSeriale() As Boolean
        CercaSeriale = False
        For contaporte As Integer = 0 To listaPorteCom.Count - 1
            If SerialPort1.IsOpen Then SerialPort1.Close()
            SerialPort1.PortName = listaPorteCom(contaporte)
            Try
                ComboBoxCom.SelectedIndex = contaporte
                ' Every port is tried at 9600 baud, 8 data bits, no parity and one stop bit, with
                ' RTS set before the echo test.
                SerialPort1.WriteTimeout = 50
                SerialPort1.ReadTimeout = 500
                SerialPort1.BaudRate = 9600
                SerialPort1.StopBits = Ports.StopBits.One
                SerialPort1.Parity = Ports.Parity.None
                SerialPort1.DataBits = 8
                SerialPort1.Open()
                SerialPort1.DiscardInBuffer()
                SerialPort1.RtsEnable = True
                If TestaEco() = True Then
                    Status_Bar(Color.Green, "In uso " & SerialPort1.PortName)
                    CercaSeriale = True
                    Exit For
                End If
                If contaporte = (listaPorteCom.Count - 1) Then
                    Status_Bar(Color.Red, "La " & SerialPort1.PortName & " non è un interfaccia cctalk, impossibile trovare l'interfaccia cctalk del pc")
                Else
                    Status_Bar(Color.Red, "La " & SerialPort1.PortName & " non è un interfaccia cctalk, scansiono altre porte")
                End If
            Catch err As Exception
                If contaporte = (listaPorteCom.Count - 1) Then
                    Status_Bar(Color.Red, "Impossibile aprire la " & SerialPort1.PortName & ", impossibile trovare l'interfaccia cctalk del pc")
                Else
                    Status_Bar(Color.Red, "Impossibile aprire la " & SerialPort1.PortName & ", scansiono altre porte")
                End If
                Continue For
            End Try
        Next
    End Function

    ''' <summary>
    ''' Returns True if any board is recorded. SlaveAddress is left at the last address probed, or
    ''' at "00" in the bootloader case.
    ''' </summary>
    Private Function CercaSlave(AddMin As Integer, AddMax As Integer, ByVal flagInMonitor As Boolean, ByVal checkcode As String) As Boolean
        ReDim SlaveIdentificati(-1) 'inizializzazione dell'array che contiene le schede collegate
        CercaSlave = False
        ListBoxElencoSlave.Items.Clear()
        Dim provacodicescheda As String = ""
        Dim provatipodicodicescheda As String = ""
        Dim versionealto As String = ""
        Dim slavefounded As Boolean = False

        ' When a unit is in monitor mode with a known check code, it is recorded as one bootloader
        ' entry at address "00". Its upgrade file is looked up by that code, and no bus scan is
        ' done.
        If (flagInMonitor And IsEmpty(checkcode) = False) Then
            SlaveAddress = "00"
            provacodicescheda = checkcode
            provatipodicodicescheda = "in bootloader"
            ReDim Preserve SlaveIdentificati(SlaveIdentificati.Count)
            ListBoxElencoSlave.Items.Insert(0, SlaveAddress & " = " & provacodicescheda & " " & provatipodicodicescheda)
            SlaveIdentificati(SlaveIdentificati.Count - 1).Address = SlaveAddress
            SlaveIdentificati(SlaveIdentificati.Count - 1).CodiceScheda = provacodicescheda
            SlaveIdentificati(SlaveIdentificati.Count - 1).Tipo = provatipodicodicescheda
            SlaveIdentificati(SlaveIdentificati.Count - 1).FileUpgrade = IdentiCardUpgrade(provacodicescheda)
            CercaSlave = True
            Exit Function
        End If

        For contascheda As Integer = AddMin To AddMax
            slavefounded = False
            provacodicescheda = ""
            provatipodicodicescheda = ""
            ' Addresses are sent through HexConv with width 2. Address 2 gives "02", the value
            ' tested below.
            SlaveAddress = HexConv(contascheda, 2, False)
            Risposta = SendHeader(SlaveAddress, "FE", "", 500, False, 0)
            ' An ACK to the first probe marks a plain ccTalk board. Failing that, any reply to the
            ' second probe marks an encrypted one, and a board silent on both is skipped.
            If CheckAck() Then
                CercaSlave = True
                slavefounded = True
                provatipodicodicescheda = "ccTalk chiaro"
            Else
                Risposta = SendHeader(SlaveAddress, "C8", "", 500, False, 0)
                If Risposta <> "" Then
                    CercaSlave = True
                    slavefounded = True
                    provatipodicodicescheda = "ccTalk criptato"
                End If
            End If
            If slavefounded Then
                ReDim Preserve SlaveIdentificati(SlaveIdentificati.Count) 'inizializzazione dell'array che contiene gli slave
                Risposta = SendHeader(SlaveAddress, "FF", "08", 500, False, 0) ' codice scheda
                provacodicescheda = RispostaAscii
                ' Each find is inserted at the top of the list box, so the list shows boards in
                ' reverse scan order.
                ListBoxElencoSlave.Items.Insert(0, SlaveAddress & " = " & provacodicescheda & " " & provatipodicodicescheda)
                SlaveIdentificati(SlaveIdentificati.Count - 1).Address = SlaveAddress
                SlaveIdentificati(SlaveIdentificati.Count - 1).CodiceScheda = provacodicescheda
                SlaveIdentificati(SlaveIdentificati.Count - 1).Tipo = provatipodicodicescheda
                If aggiornamentoSeparatore Then 'se è stato richiesto l'aggiornamento anche del separatore
                    TxFactoryPwd(New Byte() {&H0, &H0, &H0, &H0, &H0, &H0}, True) 'password del costruttore
                    ' Only at address "02" is the read sent a second time after a 1 s wait, and
                    ' the second reply is the one kept.
                    For contascheda1 = 1 To 2
                        Risposta = SendHeader(SlaveAddress, "FF", "0AD003000000", 500, False, 5) ' codice SW
                        If SlaveAddress <> "02" Then Exit For
                        Aspetta(1000)
                    Next
                    ' With a separator update requested, the upgrade file is chosen by the
                    ' separator's version string (first character dropped), not by the board code.
                    versionealto = Mid(RispostaAscii, 2)
                    SlaveIdentificati(SlaveIdentificati.Count - 1).FileUpgrade = IdentiCardUpgrade(versionealto)
                Else
                    SlaveIdentificati(SlaveIdentificati.Count - 1).FileUpgrade = IdentiCardUpgrade(provacodicescheda)
                End If
            End If
        Next
    End Function
    ''' <summary>
    ''' Returns the upgrade file path for the first configuration line that begins
    ''' "&lt;CodiceScheda&gt;=" in any letter case. It returns "" when the file cannot be read or no
    ''' line matches.
    ''' </summary>
    Private Function IdentiCardUpgrade(ByVal CodiceScheda As String) As String
        IdentiCardUpgrade = ""
        ' ElencoArticoli.SelectedIndex is used before any Try, so an item must be selected before
        ' this is called.
        Dim percorsoUpgrade As String = (PercorsoEXE) & ElencoArticoli.Items(ElencoArticoli.SelectedIndex).ToString
        Dim Dati() As Object = {}
        Dim MyInput As String = ""
        Dim contaLinee As Integer = -1
        Dim Nfile As String = FreeFile()
        Try
            ' Read errors are swallowed. If nothing was read, contaLinee stays -1, the search is
            ' skipped and the result is "".
            FileOpen(Nfile, percorsoUpgrade & "\" & "configurazione delle programmazioni.txt", OpenMode.Input)
            Do
                If EOF(Nfile) = True Then Exit Do
                MyInput = LineInput(Nfile)
                contaLinee = contaLinee + 1
                ReDim Preserve ParametriFile(contaLinee)
                ParametriFile(contaLinee) = MyInput
            Loop
            FileClose(Nfile)
        Catch
        End Try
        Dim UpgradeTrovato As String = ""
        If contaLinee > -1 Then
            For ricerctx As Integer = 0 To contaLinee
                ' Both sides are lowered, so the code "AH34MC" matches a line "ah34mc=...". The
                ' path is the product folder plus the part that EstraiDati takes from that line.
                If ParametriFile(ricerctx).ToLower Like (CodiceScheda & "=*").ToLower Then
                    IdentiCardUpgrade = (PercorsoEXE & ElencoArticoli.Items(ElencoArticoli.SelectedIndex).ToString & "\") + EstraiDati(ParametriFile(ricerctx))
                    Exit For
                End If
            Next
        End If
    End Function
    Private Sub CollaudoHopper_Click(sender As Object, e As EventArgs) Handles CollaudoHopper.Click
        ' The test form is opened only when the port is already open, since the check comes before
        ' Show.
        If SerialPort1.IsOpen = False Then
            Status_Bar(Color.Red, "Prima di passare al collaudo degli hopper devi aprire la porta seriale!")
            Exit Sub
        End If
        ' Exceptions from Show are ignored, so a failed open gives no message.
        Try
            FormCollaudoHopper.Show(Me)
        Catch

        End Try
    End Sub

End Class
