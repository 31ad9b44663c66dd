Imports System.Threading
Imports AggiornamentoSchede.ModuleZalvazo
Imports System.IO
Imports System.IO.Ports

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Funzioni pubbliche"

    '23/10/2009
#Region "Inserimento firmware Separatore SPI"
    ''' <summary>
    ''' Returns False if the port is closed or a step fails. Steps run in order: read the checksum
    ''' and version, open the monitor session, read the serial number, send the file one line at a
    ''' time, close the session, then poll the checksum to confirm.
    ''' </summary>
    Public Function InserFirmwareSeparatoreSPI(ByVal FileUpgrade As String) As Boolean
        Dim Risp As Boolean = False
        Dim Righe() As String
        Dim UnaRiga As String
        Dim SerialNumber As String
        Dim CHKmem As String
        Dim TipoSeparatore As String
        Dim i As Integer
        Dim fine As Integer
        Dim Indirizzo As String
        Dim NackI As Integer
        Dim max As Integer
        Dim NomeFileCaricato As String
        If Not SerialPort1.IsOpen Then
            Return Risp
        End If
        Risp = True
        fine = 0
        SerialNumber = ""
        TipoSeparatore = ""
        CHKmem = ""
        NomeFileCaricato = ""

        AspettaFineSpalettamento()
        Risposta = SendHeader(SlaveAddress, "FF", "0AD003000002", 500, False, 5)
        Try
            If RxData(0) = Val("&H80") Then
                ' This takes four characters and leaves out the last two of the reply. For a
                ' 12-character reply it reads characters 7 to 10.
                CHKmem = Mid(Risposta, Len(Risposta) - 5, 4)
            Else
                CHKmem = ""
            End If
        Catch ex As Exception
            CHKmem = ""
        End Try


        'Legge la versione
        Risposta = SendHeader(SlaveAddress, "FF", "0AD003000003", 500, False, 5)
        Try
            If RxData(0) = Val("&H80") Then
                TipoSeparatore = Mid(RispostaAscii, 2)
                Status_Bar(Color.White, "Firmware del separatore:" + TipoSeparatore)
            Else
                TipoSeparatore = ""
            End If
        Catch ex As Exception
            TipoSeparatore = ""
        End Try


        If Not AspettaFineSpalettamento() Then
            Risp = False
            Return Risp
        End If

        'Apre la sessione con il separatore
        fine = 1
        ' Up to five tries, 50 ms apart. fine reaches 6 only when none got an 80h reply.
        Do
            Risposta = SendHeader(SlaveAddress, "FF", "0AE000", 500, False, 5)
            If RxData(0) = Val("&H80") Then
                Exit Do
            End If
            Aspetta(50)
            fine = fine + 1
        Loop While fine <= 5
        If fine = 6 Then
            Status_Bar(Color.Red, "Il separatore non vuole entrare in monitor mode")
            Risp = False
            Return Risp
        End If

        'Legge il serial number
        Risposta = SendHeader(SlaveAddress, "FF", "0AD003000001", 500, False, 5)
        Try
            SerialNumber = Mid(RispostaAscii, 2)
        Catch ex As Exception
            SerialNumber = ""
        End Try

        ' With no file, control goes to findoptErr, so 0AEA00 is still sent before returning.
        If FileUpgrade = "" Then
            GoTo findoptErr
        End If

        NomeFileCaricato = Dir(FileUpgrade, FileAttribute.Normal)

        If NomeFileCaricato = "" Then
            GoTo findoptErr
        End If

        ' Starting at -1 makes fine the last index once lines are read. Blank lines are skipped
        ' and take no index.
        fine = -1
        Indirizzo = ""
        NackI = 0
        ' ReDim to -1 leaves an empty array, so the first ReDim Preserve in the loop creates index
        ' 0.
        ReDim Preserve Righe(0)
        ReDim Righe(-1)
        Try
            FileOpen(10, FileUpgrade, OpenMode.Input)
        Catch
            Status_Bar(Color.Magenta, ErrorToString(Err.Number))
            GoTo findoptErr
        End Try
        Do
            System.Windows.Forms.Application.DoEvents()
            If EOF(10) Then
                Exit Do
            End If
            UnaRiga = LineInput(10)
            If UnaRiga <> "" Then
                fine = fine + 1
                ReDim Preserve Righe(fine)
                'La prima lettera dice il tipo di record
                Righe(fine) = Mid(UnaRiga, 2)
                'Se è d'interesse metto la linea nell'array
            End If
        Loop
        ' FileClose with no arguments closes every file opened with FileOpen, including file 10.
        FileClose()
        'Ho letto tutto il file
        If fine < 0 Then GoTo findoptErr
        ProgressBar1.Value = 0
        ProgressBar1.Maximum = fine
        max = fine
        i = 0
        Do While i <= max
            System.Windows.Forms.Application.DoEvents()
            'Cominco a tirar fuori linea per linea, nello stesso formato che si usa per il CardReader Nokia
            Indirizzo = HexConv(Val("&H" + Mid(Righe(i), 1, 2)) + 5, 2, False)
            Risposta = SendHeader(SlaveAddress, "FF", "0AE1" + Indirizzo + Righe(i), 1000, False, 5)
            ' An empty reply is retried before RxData(0) is examined, so the Select below only
            ' sees lines that got an answer.
            If Risposta = "" Then
                Aspetta(100)
                NackI = NackI + 1
                If NackI >= 5 Then
                    Status_Bar(Color.Red, "Il separatore non risponde all'aggiornamento")
                    Risp = False
                    GoTo findoptErr
                Else
                    ' Jumping to ripeti_scrittura skips i = i + 1, so the same line is sent again.
                    ' NackI resets on each 80h reply, so five consecutive failures on one line end
                    ' the upgrade, not five in total.
                    GoTo ripeti_scrittura
                End If
            End If
            Select Case RxData(0)
                Case Is = Val("&H80")
                    'Aggiornamento procedente bene
                    NackI = 0
                    ProgressBar1.Value = i
                Case Is = Val("&H81")
                    Status_Bar(Color.Red, "Verificare il file di aggiornamento del separatore. Wrong address")
                    Risp = False
                    GoTo findoptErr
                Case Is = Val("&H82")
                    Status_Bar(Color.Red, "Verificare il file di aggiornamento del separatore. Buffer overflow")
                    Risp = False
                    GoTo findoptErr
                Case Is = Val("&H83")
                    Aspetta(100)
                    NackI = NackI + 1
                    If NackI >= 5 Then
                        Status_Bar(Color.Red, "Il separatore non si aggiorna. Flash write error")
                        Risp = False
                        GoTo findoptErr
                    Else
                        GoTo ripeti_scrittura
                    End If
                Case Is = Val("&H84")
                    Status_Bar(Color.Red, "Verificare il file di aggiornamento del separatore. No match with separator")
                    Risp = False
                    GoTo findoptErr
                Case Is = Val("&H85")
                    Status_Bar(Color.Red, "Verificare il file di aggiornamento del separatore. File error")
                    Risp = False
                    GoTo findoptErr
                Case Is = Val("&H0F")
                    Aspetta(100)
                    NackI = NackI + 1
                    If NackI >= 5 Then
                        Status_Bar(Color.Red, "Command or Checksum error")
                        Risp = False
                        GoTo findoptErr
                    Else
                        GoTo ripeti_scrittura
                    End If
            End Select
            If CheckNack() Then
                Status_Bar(Color.Red, "Interruzione dell'upgrade del separatore. Prova a ripetere.")
                Risp = False
                GoTo findoptErr
            End If
            i = i + 1
ripeti_scrittura:
        Loop
        'Sendheader mi serve solo per giustificare l'upgrade
        Risposta = SendHeader(SlaveAddress, "FF", "0AEA00", 50, False, 1)
findopt:
        'Legge il  checksum della memoria
        Risposta = SendHeader(SlaveAddress, "01", "", 500, False, 5)
        Aspetta(500)
        TxFactoryPwd(New Byte() {0, 0, 0, 0, 0, 0}, True)
        fine = 0
        ' The checksum is polled up to 11 times with 100 ms waits. fine equals 11 only if no poll
        ' succeeded.
        Do
            System.Windows.Forms.Application.DoEvents()
            Aspetta(100)
            Risposta = SendHeader(SlaveAddress, "FF", "0AD003000002", 500, False, 5)
            'C'era un upgrade precedente ed è terminato correttamente
            Try
                ' Mid with a start below 1 throws when the reply is shorter than six characters.
                ' The Catch turns that into an empty checksum.
                CHKmem = Mid(Risposta, Len(Risposta) - 5, 4)
            Catch ex As Exception
                CHKmem = ""
            End Try
            ' The Len >= 8 guard keeps Mid's start at 1 or more. The two characters eight from the
            ' end must be "80" for the upgrade to count as complete.
            If Len(Risposta) >= 8 AndAlso Mid(Risposta, Len(Risposta) - 7, 2) = "80" Then
                ' Stores the checksum in the user's VB settings under "ProdHopper"/"CKSmem", keyed
                ' by the full path of the file.
                SaveSetting("ProdHopper", "CKSmem", FileUpgrade, CHKmem)
                'Legge l'SW
                Risposta = SendHeader(SlaveAddress, "FF", "0AD003000003", 500, False, 5)
                Try
                    If RxData(0) = Val("&H80") Then
                        TipoSeparatore = Mid(RispostaAscii, 2)
                    Else
                        TipoSeparatore = ""
                    End If
                Catch ex As Exception
                    TipoSeparatore = ""
                End Try
                Status_Bar(Color.White, "Aggiornamento separatore completato: " + SerialNumber + " " + TipoSeparatore + " crc=" + CHKmem)
                Exit Do
            End If
            fine = fine + 1
        Loop While fine <= 10
        If fine = 11 Then
            Risp = False
            Status_Bar(Color.Red, "Aggiornamento separatore non riuscito!")
        Else
            Risposta = SendHeader(SlaveAddress, "01", "", 500, False, 5)

            'Aspetto 500 msec
            Aspetta(500)

            'controllo che non vada in spalettamento
            AspettaFineSpalettamento()


        End If
        ' The bar is filled on both exits, including failure.
        ProgressBar1.Value = ProgressBar1.Maximum
        Return Risp
findoptErr:
        ' The session is closed with 0AEA00 on every early exit, with one try and a 50 ms timeout,
        ' and the update counts as failed.
        Risp = False
        Risposta = SendHeader(SlaveAddress, "FF", "0AEA00", 50, False, 1)
        ProgressBar1.Value = ProgressBar1.Maximum
        Return Risp
    End Function

#End Region

#End Region

#Region "Funzioni private"

    '01/03/2018 - 28/04/2018
#Region "Carica la lista degli aggiornamenti delle schede"
    Private Sub CaricaListaArticoli()
        Dim RisultatoOperazione As String
        ElencoArticoli.Items.Clear()
        RisultatoOperazione = ""
        ' A folder is added once for each file type it holds: .u19, .hex, .at and .ini are checked
        ' one after another.
        For Each sSubFldr As String In My.Computer.FileSystem.GetDirectories(PercorsoEXE)
            ' u19 usato prima del Prodhopper e del CR67
            '09/02/2018 --> anche lo *.at
            RisultatoOperazione = Dir(sSubFldr + "\*.u19", FileAttribute.Normal).ToLower
            If RisultatoOperazione <> "" Then
                ElencoArticoli.Items.Add(EstraiFile(sSubFldr))
            Else
                RisultatoOperazione = Dir(sSubFldr + "\Impostazioni.txt", FileAttribute.Normal).ToLower
                ' A folder whose name contains "CMT" and holds Impostazioni.txt is listed once,
                ' and the other checks are skipped. This only happens when it has no .u19.
                If sSubFldr Like "*CMT*" And RisultatoOperazione <> "" Then
                    ElencoArticoli.Items.Add(EstraiFile(sSubFldr))
                    Continue For
                End If
            End If
            RisultatoOperazione = Dir(sSubFldr + "\*.hex", FileAttribute.Normal).ToLower
            If RisultatoOperazione <> "" Then
                ElencoArticoli.Items.Add(EstraiFile(sSubFldr))
            End If
            RisultatoOperazione = Dir(sSubFldr + "\*.at", FileAttribute.Normal).ToLower
            If RisultatoOperazione <> "" Then
                ElencoArticoli.Items.Add(EstraiFile(sSubFldr))
            End If
            RisultatoOperazione = Dir(sSubFldr + "\*.ini", FileAttribute.Normal).ToLower
            If RisultatoOperazione <> "" Then
                ElencoArticoli.Items.Add(EstraiFile(sSubFldr))
            End If
        Next
    End Sub
#End Region

#Region "Converte una stringa di caratteri in una stringa in esadecimale"
    Private Function Ascii2Hex(ByVal MyTxt As String) As String
        Dim i As Integer
        i = 0
        Ascii2Hex = ""
        ' Each character becomes two hex digits, so "V" gives "56" and the output is twice as long
        ' as the input.
        For i = 1 To MyTxt.Length
            Ascii2Hex = Ascii2Hex + HexConv(Asc(Mid(MyTxt, i, 1)), 2, False)
        Next
    End Function
#End Region

#Region "Controlla se il file ElencoSPI.txt e' presente nella cartella"
    Private Function ControllaElencoSPI(ByVal PercorsoFile As String) As String
        If Not File.Exists(PercorsoFile + "\configurazione delle programmazioni.txt") Then
            'Se non c'è nessun file di configurazione del file di upgrade
            Return ""
        End If
        Return My.Computer.FileSystem.GetFiles(PercorsoFile, FileIO.SearchOption.SearchTopLevelOnly, "*.hex")(0)
    End Function
#End Region

#Region "Trasmette un messaggio al monitor"
    Private Function TxMsgAlMonitor(ByVal TxByte() As Byte, ByVal txSize As Integer, ByRef ByteRicevuti() As Byte, ByRef rxSize As Integer) As Boolean
        'TxByte()--> byte da inviare
        'txSize-->numero di byte da inviare
        'ByteRicevuti()-->byte ricevuti come risposta
        'rxSize-->numero di byte ricevuti come risposta
        'Pulisco il buffer della seriale
        Try
            ' The buffers are cleared and ByteRicevuti reset so stale bytes cannot be taken as part
            ' of this reply.
            ByteRicevuti = Nothing
            rxSize = 0
            SerialPort1.DiscardInBuffer()
            SerialPort1.DiscardOutBuffer()
            Dim i As Integer
            Dim Trasmessi As Integer
            Trasmessi = 0
            Dim AppoggioChar As String
            AppoggioChar = ""
            Dim TimerPerLaRisposta As Double
            For i = 0 To txSize - 1
                AppoggioChar = AppoggioChar & HexConv(TxByte(i), 2, False)
            Next
            ScriviNelTerminal(0, " > " & AppoggioChar)
            SerialPort1.Write(TxByte, 0, txSize)
            Aspetta(25)
            ' DateAndTime.Timer counts seconds since midnight. The 0.5 limit is in seconds; the
            ' difference is taken modulo a day, so it stays right across midnight.
            TimerPerLaRisposta = DateAndTime.Timer
            ' Collection always runs for the full half second after the 25 ms pause. A reply that
            ' arrives later is left in the buffer, and the next call discards it.
            While (DateAndTime.Timer - TimerPerLaRisposta + 86400) Mod 86400 <= 0.5
                If SerialPort1.BytesToRead > 0 Then
                    Trasmessi += 1
                    Dim Letto As Byte
                    Letto = SerialPort1.ReadByte
                    ' With local echo on, the first txSize bytes read are the echo of what was
                    ' sent and are dropped. Only the bytes after them count as the reply.
                    If Not CheckBoxLocalEcho.Checked Or Trasmessi > txSize Then
                        ReDim Preserve ByteRicevuti(rxSize)
                        ByteRicevuti(rxSize) = Letto
                        rxSize = rxSize + 1
                    Else

                    End If
                End If
            End While
            System.Windows.Forms.Application.DoEvents()
            If rxSize > 0 Then
                '27/07/2017
                AppoggioChar = ""
                For i = 0 To rxSize - 1
                    AppoggioChar = AppoggioChar & HexConv(ByteRicevuti(i), 2, False)
                Next
                ScriviNelTerminal(0, " < " & AppoggioChar)
            Else

            End If
            ' This returns True even when no byte arrived, so callers must check rxSize. False
            ' only means an exception, with rxSize forced to 0.
            TxMsgAlMonitor = True
        Catch ex As Exception
            Log.Ex("TxMsgAlMonitor", ex)
            GoTo ErrorHandler1
        End Try
        Exit Function
ErrorHandler1:
        rxSize = 0
        TxMsgAlMonitor = False
    End Function
#End Region

#Region "Controlla se c'è un dispositivo in monitor mode"
    Private Function ControllaPresenzaDispositivoInMonitor(ByRef checkcode As String) As Boolean
        '22/11/2016
        '04/10/2018
        'Controlla se c'è un dispositivo in monitor mode mandando un simbolo "V".
        'La funzione ritorna la stringa che comprende il CheckCode, il Channel ID, la Version, Client Addr e Port Addr
        ' DEVICE        CHECKCODE       CHANNEL ID          VERSION     CLIENT ADDR     PORT ADDR
        ' POS           XX              DD:2 bytes          DATE:3      XXXX            3 bytes
        ' HOPPER        XX              DD:2 bytes          DATE:3      XXXX            3 bytes
        ' CASHCODE      XX              DD:2 bytes          DATE:3      XXXX            3 bytes
        'Restituisce un carattere HEX che identifica il checkcode se esso è conforme alla Checklibrary, ? se non ha alcun RT
        'Se alla prima risposta trova che il baud rate è 5, ovvero proveniente da un kaba, lo cambia a 38400 per i successivi passi.
        Dim i As Integer
        Try
            ' "?" stays the result when no reply reaches 9 bytes. Otherwise every received byte
            ' becomes one character of checkcode.
            checkcode = "?"
            Dim ByteRicevuti() As Byte = Nothing
            Dim rsize As Integer = 0

            Dim btemp(99) As Byte
            'Char da trasmettere
            btemp(0) = &H56

            Dim BaudRate As Integer
            BaudRate = SerialPort1.BaudRate()
            ' Up to three attempts, 50 ms apart.
            For i = 0 To 2
                rsize = 0
                'Cerco se c'è MDB alla 9600
                If TxMsgAlMonitor(btemp, 1, ByteRicevuti, rsize) Then
                    'Le schede RT Code controllato da 2, hanno una risposta da 9 a 16
                    ' 01-09-09-2017
                    'Le schede RT Code controllato da 2, hanno una risposta da 11 a 16
                    If rsize >= 9 Then
                        '25/09/2017
                        '*****************
                        'Formato della risposta:
                        'Device code	            (1byte) based on data interchange standard
                        'CHK	                    (1byte) 86h
                        'Checksum	                Single byte from 0 to FF
                        'Channel ID	                (2bytes) As like a SerialNumber (3BG8 like 3BG6R)
                        'Version (date)          	3 bytes (YY MM DD)
                        '*****************
                        'devo restituire un carattere esadecimale al massimo lungo 16, Nome Modello----> Versione
                        'parto dal checkcode che mi dice che tipo di dispositivo è
                        'quindi gli abbino un carattere HEX e stringa di Versione dà esclusivamente i codici più alti
                        'poi gli altri...
                        '*****************
                        '*****************
                        'Devo controllare se il checksum c'è contenuto nella stringa di risposta
                        '*****************
                        'scompongo la risposta in ansii code string
                        checkcode = ""

                        Try
                            For z As Integer = 0 To rsize - 1
                                checkcode = checkcode + Chr(ByteRicevuti(z))
                            Next
                        Catch ex As Exception

                        End Try

                        ' This return skips the restore below, so a baud rate changed during
                        ' detection stays set after a device is found.
                        Return True
                    Else
                        ' A single-byte reply after the first try switches the port to 38400 for
                        ' the remaining tries.
                        If rsize = 1 And i > 0 Then
                            'E' possibile che diventi la prima (maggiore di 0) quando inizializzo dal momento che non so il baud rate.
                            'Questo controllo serve per fare dei cicli più veloci, al momento la prima risposta ABC può capitare solo se cambio il baud rate della seriale da 9600 a 38400
                            'Lasciare la successione di velocità solo citata nella PP26L
                            SerialPort1.BaudRate = 38400
                        End If
                    End If

                    'LA VECCHIA RISPOSTA FINO AL 2017...
                    'Le schede RTCode controllato da 1, hanno una risposta da 4 a 8
                    'ELENCO Single byte CHECKCODE/software version che può stare al di fuori della stringa di risposta dell'RT
                    'Gioca=1-->valore in esadecimale da 1 fino a 9
                    'TimeAtt=3-->valore in esadecimale da 1 fino a 9
                    'Hopper=4-->valore in esadecimale da 1 fino a 9 oppure A=10,B=11,C=12
                    'TestaCR67=5-->valore in esadecimale da 1 fino a 9 oppure A=10,B=11,C=12
                    'Scheda ST=6-->valore in esadecimale da 1 fino a 9
                    'Scheda CONT Mod. Slave=7-->valore in esadecimale da 1 fino a 9
                    'CRM1=9-->valore in esadecimale da 1 fino a 9
                    'CRM2=A-->valore in esadecimale DD
                    'CR67=B-->valore in esadecimale DDD
                    'CDT=C-->valore in esadecimale D
                    'CDTOEM=D-->valore in esadecimale DD
                    'EBC 12=E-->valore in esadecimale da 1 fino a 9
                    'EBC 24=F-->valore in esadecimale da 1 fino a 9

                End If
                Aspetta(50)
            Next
            ' The original baud rate is put back only on the not-found path.
            If SerialPort1.BaudRate <> BaudRate Then
                SerialPort1.BaudRate = BaudRate
            End If
            Return False
        Catch ex As Exception
            Log.Ex("ControllaPresenzaDispositivoInMonitor", ex)
        End Try
        Return False
    End Function
#End Region

#End Region

End Class
