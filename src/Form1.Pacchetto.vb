Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Terminale, configurazione e porte"

    ''' <summary>
    ''' Aggiunge una riga al terminale, numerata con Me.Counter, e tiene in vista l'ultima.
    ''' NumTerminale 0 è Terminal, l'unico terminale della finestra.
    ''' </summary>
    Public Sub ScriviNelTerminal(ByVal NumTerminale As Integer, ByVal Testo As String)
        Terminal.Items.Add(Counter & Testo)
        Terminal.TopIndex = Terminal.Items.Count - 1
    End Sub

    ''' <summary>
    ''' File di configurazione accanto all'eseguibile: righe chiave=valore, una per ogni campo di
    ''' tFileConfig.
    ''' </summary>
    Private Const NOME_FILE_CONFIG As String = "Configurazione.txt"

    Public Sub LeggiFileConfig()
        prmConfig.SetDefault()
        If Not File.Exists(PercorsoEXE & NOME_FILE_CONFIG) Then Exit Sub
        For Each Riga As String In File.ReadAllLines(PercorsoEXE & NOME_FILE_CONFIG)
            ' Un valore illeggibile lascia il default
            Try
                If Riga Like "com_number=*" Then
                    prmConfig.com_number = CInt(EstraiDati(Riga))
                ElseIf Riga Like "flagSuperUser=*" Then
                    prmConfig.flagSuperUser = CBool(EstraiDati(Riga))
                ElseIf Riga Like "formTop=*" Then
                    prmConfig.formTop = CInt(EstraiDati(Riga))
                ElseIf Riga Like "formLeft=*" Then
                    prmConfig.formLeft = CInt(EstraiDati(Riga))
                ElseIf Riga Like "flagEnableLog=*" Then
                    prmConfig.flagEnableLog = CBool(EstraiDati(Riga))
                ElseIf Riga Like "flagSerialeConEcho=*" Then
                    prmConfig.flagSerialeConEcho = CBool(EstraiDati(Riga))
                End If
            Catch ex As Exception
            End Try
        Next
    End Sub

    Public Sub SaveFileConfig()
        File.WriteAllLines(PercorsoEXE & NOME_FILE_CONFIG, New String() {
            "com_number=" & prmConfig.com_number,
            "flagSuperUser=" & prmConfig.flagSuperUser,
            "formTop=" & prmConfig.formTop,
            "formLeft=" & prmConfig.formLeft,
            "flagEnableLog=" & prmConfig.flagEnableLog,
            "flagSerialeConEcho=" & prmConfig.flagSerialeConEcho})
    End Sub

    ''' <summary>
    ''' Da COM1 a COM16, negli stessi nomi e nello stesso ordine in listaPorteCom e ComboBoxCom.
    ''' </summary>
    Private Sub CreaListaPorteCom()
        ReDim listaPorteCom(15)
        ComboBoxCom.Items.Clear()
        For NumPorta As Integer = 1 To 16
            listaPorteCom(NumPorta - 1) = "COM" & NumPorta
            ComboBoxCom.Items.Add(listaPorteCom(NumPorta - 1))
        Next
        ComboBoxCom.SelectedItem = "COM" & prmConfig.com_number
    End Sub

    Private Sub RegistraIMEIsuFile(ByVal num_imei As String)
        File.AppendAllText(NomeFileImeiFTP, num_imei & ";" & Format(Now, "dd/MM/yyyy HH:mm:ss") & vbCrLf)
    End Sub

    Private Sub ProduciAggiornamenti_Click(sender As Object, e As EventArgs) Handles ProduciAggiornamenti.Click
        ChiediProduzioneAggiornamenti()
    End Sub

    Private Sub ButtonDebug_Click(sender As Object, e As EventArgs) Handles ButtonDebug.Click
        If TestDbgComunicazione() Then
            Status_Bar(Color.Green, "Debug: ack ricevuto dallo slave " & SlaveAddress)
        Else
            Status_Bar(Color.Red, "Debug: nessun ack dallo slave " & SlaveAddress)
        End If
    End Sub

#End Region

#Region "Comandi ccTalk"

    Public Function CheckNack() As Boolean
        ' Il NAK ha header 05: destinazione 01, lunghezza 00, sorgente, 05, checksum
        Return Risposta Like "*0100" & DestCcTalkPrec & "05??"
    End Function

    ''' <summary>
    ''' Invia allo slave la password del costruttore (header FF, dati 01 + sei byte). Con
    ''' AspettaRisposta restituisce l'ack.
    ''' </summary>
    Public Function TxFactoryPwd(ByVal Password() As Byte, ByVal AspettaRisposta As Boolean) As Boolean
        Dim Dati As String = "01"
        For Each BytePwd As Byte In Password
            Dati &= HexConv(BytePwd, 2, False)
        Next
        Risposta = SendHeader(SlaveAddress, "FF", Dati, If(AspettaRisposta, 500, 0), False, 5)
        Return AspettaRisposta AndAlso CheckAck()
    End Function

    Private Const TIMEOUT_SPALETTAMENTO_SEC As Integer = 30

    ''' <summary>
    ''' Interroga lo stato dell'hopper (header A6) finché le monete ancora da pagare, RxData(1), sono
    ''' 0. Nessuna risposta o erogazione ancora in corso allo scadere: False.
    ''' </summary>
    Public Function AspettaFineSpalettamento() As Boolean
        Dim Attesa As New CMyCrono
        Attesa.SetTimeoutSec(TIMEOUT_SPALETTAMENTO_SEC)
        Do
            Risposta = SendHeader(SlaveAddress, "A6", "", 500, False, 2)
            If Risposta = "" Then Return False
            If lenParteDati >= 2 AndAlso RxData(1) = 0 Then Return True
            Aspetta(200)
        Loop Until Attesa.TimeoutExpired
        Return False
    End Function

#End Region

#Region "Pacchetto di aggiornamento"

    ''' <summary>
    ''' Legge Impostazioni.txt della cartella (righe chiave=valore). Ogni valore parte da "", così
    ''' una cartella senza il file aggiorna la scheda in linea senza indirizzo.
    ''' </summary>
    Private Sub InterpretaFile(ByVal Cartella As String)
        SlaveAddress = ""
        ip = ""
        url = ""
        porta = ""
        minutitx = ""
        filtro_check_code = ""
        filtro_product_code = ""
        fw_desiderato = ""
        __timeout_erogazione = ""
        __ritardo_frenata = ""
        If Not File.Exists(Cartella & "\Impostazioni.txt") Then Exit Sub
        For Each Riga As String In File.ReadAllLines(Cartella & "\Impostazioni.txt")
            If Riga Like "SlaveAddress=*" Then
                SlaveAddress = EstraiDati(Riga)
            ElseIf Riga Like "ip=*" Then
                ip = EstraiDati(Riga)
            ElseIf Riga Like "url=*" Then
                url = EstraiDati(Riga)
            ElseIf Riga Like "porta=*" Then
                porta = EstraiDati(Riga)
            ElseIf Riga Like "minutitx=*" Then
                minutitx = EstraiDati(Riga)
            ElseIf Riga Like "filtro_check_code=*" Then
                filtro_check_code = EstraiDati(Riga)
            ElseIf Riga Like "filtro_product_code=*" Then
                filtro_product_code = EstraiDati(Riga)
            ElseIf Riga Like "fw_desiderato=*" Then
                fw_desiderato = EstraiDati(Riga)
            ElseIf Riga Like "__timeout_erogazione=*" Then
                __timeout_erogazione = EstraiDati(Riga)
            ElseIf Riga Like "__ritardo_frenata=*" Then
                __ritardo_frenata = EstraiDati(Riga)
            ElseIf Riga Like "file_logo=?*" Then
                pacchettoCMT.file_logo = Cartella & "\" & EstraiDati(Riga)
                pacchettoCMT.aggiornamentoLogo = True
            ElseIf Riga Like "path_immagini=?*" Then
                pacchettoCMT.path_immagini = Cartella & "\" & EstraiDati(Riga)
                pacchettoCMT.aggiornamentoImmagini = True
            End If
        Next
    End Sub

    Private Const TIMEOUT_RISPOSTA_AT_MS As Integer = 2000

    ''' <summary>
    ''' Invia ogni riga non vuota del file .at con un CR e attende "OK".
    ''' </summary>
    Private Function AggiornaAT(ByVal FileAt As String) As Boolean
        For Each Riga As String In File.ReadAllLines(FileAt)
            If Riga.Trim = "" Then Continue For
            Dim Ricevuto As String = ""
            Dim Attesa As New CMyCrono
            SerialPort1.DiscardInBuffer()
            Counter = Counter + 1
            ScriviNelTerminal(0, " > " & Riga)
            SerialPort1.Write(Riga & vbCr)
            Attesa.SetTimeoutMs(TIMEOUT_RISPOSTA_AT_MS)
            Do Until Ricevuto Like "*OK*" Or Attesa.TimeoutExpired
                Application.DoEvents()
                If SerialPort1.BytesToRead > 0 Then Ricevuto &= SerialPort1.ReadExisting()
            Loop
            Counter = Counter + 1
            ScriviNelTerminal(0, " < " & Ricevuto.Trim)
            If Not Ricevuto Like "*OK*" Then Return False
        Next
        Return True
    End Function

    ' Campi dei parametri GSM nella eeprom dello slave 50 (indirizzo, dimensione in byte)
    Private Const GSM_INDIRIZZO_IP As Integer = &H100
    Private Const GSM_INDIRIZZO_URL As Integer = &H140
    Private Const GSM_INDIRIZZO_PORTA As Integer = &H180
    Private Const GSM_INDIRIZZO_MINUTITX As Integer = &H184

    ''' <summary>
    ''' Scrive ip, url, porta e minutitx del pacchetto nello slave GSM e salva.
    ''' </summary>
    Private Function RiconfiguraGSM() As Boolean
        If Not TxFactoryPwd(New Byte() {0, 0, 0, 0, 0, 0}, True) Then Return False
        If Not ScriviCampoGSM(GSM_INDIRIZZO_IP, 64, ip) Then Return False
        If Not ScriviCampoGSM(GSM_INDIRIZZO_URL, 64, url) Then Return False
        If Not ScriviCampoGSM(GSM_INDIRIZZO_PORTA, 4, porta) Then Return False
        If Not ScriviCampoGSM(GSM_INDIRIZZO_MINUTITX, 4, minutitx) Then Return False
        Risposta = SendHeader(SlaveAddress, "FF", "03", 2000, False, 3)
        Return CheckAck()
    End Function

    ''' <summary>
    ''' Un valore vuoto lascia il campo com'è; gli altri sono completati con zeri fino alla
    ''' dimensione del campo.
    ''' </summary>
    Private Function ScriviCampoGSM(ByVal Indirizzo As Integer, ByVal Dimensione As Integer, ByVal Valore As String) As Boolean
        If Valore = "" Then Return True
        Risposta = SendHeader(SlaveAddress, "FF", "03" & HexConv(Indirizzo, 4, False) & Ascii2Hex(Valore).PadRight(Dimensione * 2, "0"c), 500, False, 5)
        Return CheckAck()
    End Function

    ' La scheda in linea, la stessa di CheckCard
    Private Const INDIRIZZO_SCHEDA_EEPROM As String = "FA"
    Private Const BYTE_PER_SCRITTURA_EEPROM As Integer = 32
    Private ImmagineEEprom() As Byte

    ''' <summary>
    ''' Unisce i bit dei file .xbm della cartella, in ordine di nome, in una sola immagine eeprom.
    ''' </summary>
    Private Sub GeneraImmagineEEprom(ByVal Cartella As String)
        Dim Immagine As New List(Of Byte)
        Dim ElencoXbm() As String = Directory.GetFiles(Cartella, "*.xbm")
        Array.Sort(ElencoXbm)
        For Each FileXbm As String In ElencoXbm
            Dim Testo As String = File.ReadAllText(FileXbm)
            ' I numeri esadecimali dell'array, tra { e }
            Testo = Mid(Testo, InStr(Testo, "{") + 1)
            Testo = Mid(Testo, 1, InStr(Testo, "}") - 1)
            For Each Valore As String In Split(Testo, ",")
                If Valore.Trim Like "0[xX]*" Then Immagine.Add(CByte("&H" & Mid(Valore.Trim, 3)))
            Next
        Next
        ImmagineEEprom = Immagine.ToArray
    End Sub

    ''' <summary>
    ''' Scrive l'immagine eeprom nella scheda a blocchi (FF 03 + indirizzo + dati) e salva (FF 03).
    ''' </summary>
    Private Function ProgrammaEEprom() As Boolean
        ProgressBar1.Value = 0
        ProgressBar1.Maximum = ImmagineEEprom.Length
        For Indirizzo As Integer = 0 To ImmagineEEprom.Length - 1 Step BYTE_PER_SCRITTURA_EEPROM
            Dim Dati As String = ""
            For i As Integer = Indirizzo To Math.Min(Indirizzo + BYTE_PER_SCRITTURA_EEPROM, ImmagineEEprom.Length) - 1
                Dati &= HexConv(ImmagineEEprom(i), 2, False)
            Next
            Risposta = SendHeader(INDIRIZZO_SCHEDA_EEPROM, "FF", "03" & HexConv(Indirizzo, 4, False) & Dati, 500, False, 5)
            If Not CheckAck() Then
                Status_Bar(Color.Red, "Scrittura eeprom non riuscita all'indirizzo " & HexConv(Indirizzo, 4, False))
                Return False
            End If
            ProgressBar1.Value = Indirizzo + Dati.Length / 2
        Next
        Risposta = SendHeader(INDIRIZZO_SCHEDA_EEPROM, "FF", "03", 2000, False, 3)
        If Not CheckAck() Then
            Status_Bar(Color.Red, "Salvataggio eeprom non riuscito")
            Return False
        End If
        Return True
    End Function

#End Region

End Class
