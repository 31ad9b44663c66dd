' Handles service operations for devices reached over a polled serial bus: reading and logging a
' module IMEI, uploading the logged IMEI files over FTP, correcting paired register values from an
' .ini file, and finding and updating bus devices. Every exchange goes through SendHeader, and the
' reply is read from the shared Risposta, RispostaAscii, RxData and lenParteDati rather than from
' return values, so each reply must be read before the next SendHeader. Device updates run in a
' fixed chain: AggiornaTrascinatori calls PreparaElencoIndirizziDaAggiornare, which calls
' CercaDispositiviSulBusCcTalk, which probes each address with LeggiInfoDevice; each chosen device
' then goes to AggiornaTrascinatoreComeDaPacchetto, and every device is read again at the end.
' Failures stop the chain at once and are reported on the status bar.
Imports System.IO
Imports System.IO.Ports
Imports System.Threading
Imports System.Security.Cryptography
Imports System.Net
Imports Microsoft.Win32
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Only written to the log in this file, at the start of AggiornaTrascinatori.
    ''' </summary>
    Public __timeout_erogazione As String
    Public __ritardo_frenata As String
    ''' <summary>
    ''' When set, an ARM device whose trimmed firmware string matches this value, ignoring case,
    ''' gets no firmware update.
    ''' </summary>
    Public fw_desiderato As String
    ''' <summary>
    ''' Passed as the product-code filter to every bus search; an empty value accepts any product
    ''' code.
    ''' </summary>
    Public filtro_product_code As String

    ''' <summary>
    ''' Powers the module, addresses slave 50, sends the factory password frame, then sends header
    ''' 23 before polling header 22 for the IMEI.
    ''' </summary>
    Private Sub LeggiImei_Click(sender As System.Object, e As System.EventArgs) Handles LeggiImei.Click
        AlimentaChange(True, "", False)
        Aspetta(500)
        ' Turns False only when a 15-byte reply holds a non-zero byte, so an empty reply, a
        ' timeout or an all-zero IMEI all end in the red error message below.
        Dim imeiVuoto As Boolean = True
        SlaveAddress = "50"
        TxFactoryPwd(New Byte() {0, 0, 0, 0, 0, 0}, True)

        Aspetta(500)
        Risposta = SendHeader(SlaveAddress, "FF", "23", 2000, False, 1)
        Aspetta(500)
        ' Start time for the 20000-unit limit measured with TempoTrascorso.
        Dim s_time As UInteger = MyTimer()
        Do
            ' Polls until the reply is empty, a non-zero 15-byte IMEI arrives, or all-zero or
            ' other-length replies go on for more than 20000 MyTimer units.
            Risposta = SendHeader(SlaveAddress, "FF", "22", 500, False, 5)
            If Risposta = "" Then Exit Do
            If RxData.Length = 15 Then
                Dim num_imei As String = ""
                Dim i As Integer = 0
                Do
                    If RxData(i) <> 0 Then imeiVuoto = False
                    ' Each byte is taken as a character code, so fifteen digit bytes give the
                    ' fifteen-character IMEI text.
                    num_imei = num_imei & Chr(RxData(i))
                    i = i + 1
                Loop While i <= 14
                If imeiVuoto Then
                    If TempoTrascorso(s_time, MyTimer()) > 20000 Then
                        Exit Do
                    End If
                Else
                    Console.Beep(3000, 100)
                    Status_Bar(Color.Yellow, "Puoi copiare il codice IMEI dalla casella di testo in alto. il codice IMEI del modulo telefonico è: " & num_imei)
                    TitoloScheda.Text = "CODICE IMEI: " & num_imei
                    ' The IMEI is saved to file here; TrasferisciimeiFtp later uploads these files
                    ' from the Imei folder.
                    RegistraIMEIsuFile(num_imei)
                    Exit Do
                End If
            ElseIf TempoTrascorso(s_time, MyTimer()) > 20000 Then
                Exit Do
            End If
        Loop

        If imeiVuoto = True Then
            Console.Beep(440, 1000)
            Status_Bar(Color.Red, "Lettura Imei non valida!")
        End If
    End Sub


    Private Sub ImeiFTP_Click(sender As System.Object, e As System.EventArgs) Handles ImeiFTP.Click
        TrasferisciimeiFtp()
    End Sub

    ''' <summary>
    ''' Does nothing unless PermessiBratevia is set and all three FTP settings are non-empty.
    ''' </summary>
    Private Sub TrasferisciimeiFtp()
        If PermessiBratevia = False Then Exit Sub

        If UsernameFTP = "" Or PasswordFTP = "" Or Server = "" Then
            Status_Bar(Color.Red, "Impossibile proseguire con l'upload FTP: dati di accesso mancanti")
            Exit Sub
        End If

        Dim files As String()
        ' Looks in the Imei folder next to the executable.
        files = System.IO.Directory.GetFiles(EstraiPercorso(Application.ExecutablePath) & "\Imei")

        For Each normalFile As String In files
            Dim MyFile As FileInfo = New FileInfo(normalFile)

            If MyFile.FullName Like "*.csv" Then
                Try
                    Dim cliente As New WebClient
                    cliente.Credentials = New NetworkCredential(UsernameFTP, PasswordFTP)
                    ' Uploads to the Server URL with the file name appended, using the stored
                    ' credentials.
                    cliente.UploadFile(Server & "/" & MyFile.Name, MyFile.FullName)
                    ' After a successful upload the file is copied under the same name with the
                    ' four-character ".csv" swapped for ".txt" (imei.csv becomes imei.txt), and
                    ' the .csv is deleted, so a later run never uploads it again. A failed upload
                    ' leaves the .csv in place for the next run.
                    FileCopy(MyFile.FullName, EstraiPercorso(MyFile.FullName) & "\" & Mid(MyFile.Name, 1, MyFile.Name.Length - 4) & ".txt")
                    Kill(MyFile.FullName)
                Catch ex As Exception
                    Status_Bar(Color.Red, "Errore upload FTP " & MyFile.Name)
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns False at the first failure before any register is written: no readable .ini, an
    ''' expired file, an empty reply, or an unknown reply to header 08. Once the corrections start,
    ''' a failed correction or a failed final ack makes the result False, but the remaining steps
    ''' still run.
    ''' </summary>
    Private Function AggiornaParametriFGspeedy(MyPerc As String) As Boolean
        Dim EsitoCorrezioneParametri As Boolean = True
        Dim FileParametri As String
        SlaveAddress = "02"

        'Estraggo da percorso l'unico file .ini (default)
        FileParametri = ""
        ' When the folder holds more than one .ini, the last one enumerated is used.
        For Each foundFile As String In My.Computer.FileSystem.GetFiles(MyPerc, FileIO.SearchOption.SearchTopLevelOnly, "*.ini")
            FileParametri = foundFile
        Next
        'Carico il contenuto del file nella memoria
        Dim Linea As String = ""
        Dim Contenutofile() As String = {}
        Dim idxFile As String = FreeFile()
        Try
            FileOpen(idxFile, FileParametri, OpenMode.Input)

            Do Until EOF(idxFile)
                Linea = LineInput(idxFile)
                ' Grows the array by one slot per line read, so Contenutofile ends up holding the
                ' file's lines in order.
                ReDim Preserve Contenutofile(0 To Contenutofile.Length)
                Contenutofile(Contenutofile.Length - 1) = Linea
            Loop
            FileClose(idxFile)
        Catch ex As Exception
            ' Also reached when no .ini was found, because FileOpen is then given an empty path.
            Return False
        End Try

        '------------------- Verifica Data FILE INI --------------------
        Dim UnixTime As String = (DateTime.UtcNow - New DateTime(1970, 1, 1, 0, 0, 0)).TotalSeconds.ToString
        Dim Dataiso As String = ""
        Dim ParAcceleratori() As String = {}
        Dim Firma As String = ""
        Dim PAcceleratori() As String = {}
        For index = 0 To UBound(Contenutofile)
            If index = 0 Then
                Dataiso = Contenutofile(index)
                ' The first line of the file is an expiry value. The current seconds since 1970
                ' are compared with it as text, and the file is rejected when the current value
                ' compares greater.
                If UnixTime > Dataiso Then
                    Return False
                End If

            ElseIf Contenutofile(index) Like "cardanswer=*" Then
                ReDim Preserve ParAcceleratori(0 To ParAcceleratori.Length)
                ParAcceleratori(ParAcceleratori.Length - 1) = EstraiDati(Contenutofile(index))

            ElseIf Contenutofile(index) Like "03FC=*" Then
                Firma = EstraiDati(Contenutofile(index))

            ElseIf Contenutofile(index) Like "P=*" Then
                ReDim Preserve PAcceleratori(0 To PAcceleratori.Length)
                PAcceleratori(PAcceleratori.Length - 1) = EstraiDati(Contenutofile(index))

            End If
        Next

        ' All slave traffic below goes to address 02.
        TxFactoryPwd(New Byte() {0, 0, 0, 0, 0, 0}, True)


        ' An empty Risposta at this point stops the function before any command is sent.
        If Risposta = "" Then Return False

        Risposta = SendHeader("02", "FF", "08", 500, False, 5)
        If Risposta = "" Then Return False

        '-----------------Verifica introduzione -------------
        Dim i As Integer = 0
        ' The reply to header 08 must equal one of the cardanswer entries. Reaching the last entry
        ' without a match, or having none, aborts.
        If ParAcceleratori.Length = 0 Then Return False
        For i = 0 To UBound(ParAcceleratori)
            If ParAcceleratori(i) = RispostaAscii Then Exit For

            ' Tested after the match test, so a match on the last entry still leaves the loop
            ' through Exit For.
            If i = UBound(ParAcceleratori) Then Return False

        Next i

        For i = 0 To UBound(PAcceleratori)
            ' Every P= entry is applied, even after one fails, and the overall result then becomes
            ' False.
            If eseguicorrezioneparametri(PAcceleratori(i)) = False Then EsitoCorrezioneParametri = False
        Next i


        ' Header 03 with no data follows all corrections; a missing ack marks the whole run as
        ' failed.
        Risposta = SendHeader("02", "FF", "03", 500, False, 5)
        If CheckAck() = True Then
        Else
            EsitoCorrezioneParametri = False
        End If

        Return EsitoCorrezioneParametri
    End Function

    ''' <summary>
    ''' Takes an entry of the form "HEX:value". The hex address picks a register pair made of an
    ''' even address and the odd address after it. The value is the smallest allowed difference
    ''' between the odd register and the even one. Example "1B:5": address 27 is odd, so the pair is
    ''' 26/27. If 26 holds 10 and 27 holds 12, the difference 2 is less than 5, so 27 is written as
    ''' 10+5=15. With an even address the even register is lowered instead: Accel1 = Accel2 - value.
    ''' </summary>
    Private Function eseguicorrezioneparametri(cosafare As String) As Boolean
        Dim esito As Boolean = True
        Dim pos As Integer = InStr(cosafare, ":")
        Dim pari As Boolean = False
        Dim dispari As Boolean = False
        Dim indice1 As String = (Mid(cosafare, 1, pos - 1))
        ' The "&h" prefix makes the text-to-Integer conversion read indice1 as hexadecimal.
        Dim address As Integer = "&h" & indice1

        Dim address1 As Integer
        Dim address2 As Integer
        If address Mod 2 = 0 Then
            address1 = address
            address2 = address1 + 1
            pari = True
        Else
            address2 = address
            address1 = address2 - 1
            dispari = True
        End If

        Dim nuovovolore As String = estrainumeri(Mid(cosafare, pos + 1))
        Dim nuovonumintvalore As Integer = CInt(nuovovolore)

        ' Reads one byte from each register of the pair with header 02; only RxData(0) of each
        ' reply is used.
        Risposta = SendHeader("02", "FF", "02" & HexConv(address1, 4, False) & "01", 500, False, 5)
        Dim Accel1 As Integer = RxData(0)
        Risposta = SendHeader("02", "FF", "02" & HexConv(address2, 4, False) & "01", 500, False, 5)
        Dim Accel2 As Integer = RxData(0)
        Dim Accel2diffaccel1 As Integer = Accel2 - Accel1

        ' When the difference already reaches the value, nothing is written and the function
        ' returns True.
        If nuovonumintvalore > Accel2diffaccel1 Then

            If pari = True Then
                Accel1 = Accel2 - nuovonumintvalore
                Risposta = SendHeader("02", "FF", "03" & HexConv(address1, 4, False) & HexConv(Accel1, 2, False), 500, False, 5)
                If CheckAck() = False Then
                    esito = False
                End If
            ElseIf dispari = True Then
                Accel2 = Accel1 + nuovonumintvalore
                Risposta = SendHeader("02", "FF", "03" & HexConv(address2, 4, False) & HexConv(Accel2, 2, False), 500, False, 5)
                If CheckAck() = False Then
                    esito = False
                End If
            End If

            ' Header 03 with no data follows the single-register write, and both acks must
            ' succeed.
            Risposta = SendHeader("02", "FF", "03", 500, False, 5)
            If CheckAck() = False Then esito = False
            Return esito

        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Returns True and fills device only when the product-code query gets an answer that passes
    ''' the filter. Firmware and braking delay are optional: a missing reply leaves "" and 0.
    ''' </summary>
    Function LeggiInfoDevice(indirizzoHex As String, ByRef device As tInfoDeviceCcTalk, ByRef flagTrovatoInMonitor As Boolean, filtroProductCode As String,
                             num_tentativi_cctalk As Integer) As Boolean
        Dim productCode As String = ""
        Dim fw As String = ""
        Dim ritardo_frenata As Integer = 0

        ' The count passed to SendHeader is one less than the caller's value, and any value of 0
        ' or less becomes 2. Callers here pass 2 or 3, which give 1 or 2.
        If num_tentativi_cctalk <= 0 Then
            num_tentativi_cctalk = 2
        Else
            num_tentativi_cctalk = num_tentativi_cctalk - 1
        End If

        Aspetta(50)
        Risposta = SendHeader(indirizzoHex, "F4", "", 500, False, num_tentativi_cctalk)
        If Risposta = "" Then
            ' flagTrovatoInMonitor is set only when address 35 does not answer header F4. The
            ' search functions read that as a device in boot mode.
            If indirizzoHex = "35" Then flagTrovatoInMonitor = True
            Return False
        End If
        productCode = RispostaAscii.Trim

        ' verifico il filtro sul prodcode
        If filtroProductCode <> "" Then
            ' The filter is a whole-string match on the trimmed reply, ignoring case.
            If RispostaAscii.Trim.ToUpper <> filtroProductCode.ToUpper Then Return False
        End If

        Aspetta(50)
        Risposta = SendHeader(indirizzoHex, "F1", "", 500, False, num_tentativi_cctalk)
        If Risposta <> "" Then
            Try
                fw = RispostaAscii
            Catch ex As Exception
            End Try
        End If

        Aspetta(50)
        ' The braking delay is two bytes read with D7 03 (high) and D7 04 (low). High 1 and low 44
        ' give 1*256+44 = 300. If the high read returns no data, the value stays 0 and the low
        ' byte is not read.
        Risposta = SendHeader(indirizzoHex, "D7", "03", 500, False, num_tentativi_cctalk)
        If lenParteDati > 0 Then
            ritardo_frenata = RxData(0)
            ritardo_frenata = ritardo_frenata * 256

            Aspetta(50)
            Risposta = SendHeader(indirizzoHex, "D7", "04", 500, False, num_tentativi_cctalk)
            If lenParteDati > 0 Then
                ritardo_frenata = ritardo_frenata + RxData(0)
            End If
        End If

        ' --- OK
        device.indirizzoHex = indirizzoHex
        device.productCode = productCode
        device.fw = fw
        device.ritardo_frenata = ritardo_frenata
        Return True
    End Function

    Function CercaDispositiviSulBusCcTalk(ByRef listaTrascinatori() As tInfoDeviceCcTalk,
                                          ByRef countTrascinatori As Byte,
                                          ByRef flagTrovatoInMonitor As Boolean,
                                          filtroProductCode As String,
                                          lista_address() As String) As Boolean
        ' An empty address list means addresses are discovered by broadcast poll; otherwise only
        ' the listed addresses are probed.
        If IsEmpty(lista_address) Then
            Return CercaDispositiviSulBusCcTalk_ConAddressPoll(
                listaTrascinatori,
                countTrascinatori,
                flagTrovatoInMonitor,
                filtroProductCode)
        Else
            Return CercaDispositiviSulBusCcTalk_ConLista(
                listaTrascinatori,
                countTrascinatori,
                flagTrovatoInMonitor,
                filtroProductCode,
                lista_address)
        End If
    End Function

    ''' <summary>
    ''' Returns False only when no listed address answers. Returns True early, with
    ''' flagTrovatoInMonitor set and only the devices found so far, when address 35 appears to be in
    ''' boot mode.
    ''' </summary>
    Function CercaDispositiviSulBusCcTalk_ConLista(ByRef listaTrascinatori() As tInfoDeviceCcTalk,
                                                   ByRef countTrascinatori As Byte,
                                                   ByRef flagTrovatoInMonitor As Boolean,
                                                   filtroProductCode As String,
                                                   listaAddressHex As String()) As Boolean
        Dim i As Integer = 0
        Dim Esito As Boolean = False
        Dim Dato As String = ""
        Dim parametri As String = ""

        listaTrascinatori = Nothing
        countTrascinatori = 0
        flagTrovatoInMonitor = False

        Esito = False

        ' Provo a cercare sul bus il dispositivo in boot
        flag_en_broadcast_con_risposte_multiple = True
        Risposta = SendHeader("00", "FD", "", 2000, True, 2)

        ' --- se trovo il dispositivo in boot...
        If Risposta <> "" And Risposta.Length Mod 2 = 0 Then
            For i = 0 To Risposta.Length - 1 Step 2
                Dim addr As String = Risposta.Substring(i, 2)

                If addr = "35" Then
                    ' --- dispositivo in modalità boot

                    Dim device35 As New tInfoDeviceCcTalk
                    ' --- provo a cercare il dispositivo e a leggere le info
                    If Not LeggiInfoDevice(addr, device35, flagTrovatoInMonitor, filtroProductCode, 2) Then
                        ' When the boot device is detected here, the listed addresses are never
                        ' probed and the device list stays empty.
                        If flagTrovatoInMonitor Then Return True
                    End If
                    Exit For
                End If
            Next
        End If

        ' Cleared so that a check of 35 which did not find a boot device does not leak into the
        ' probes of the listed addresses.
        flagTrovatoInMonitor = False

        For i = 0 To UBound(listaAddressHex)
            Aspetta(200)
            Dim device As New tInfoDeviceCcTalk
            Dim indirizzoHex As String = listaAddressHex(i)

            ' --- provo a cercare il dispositivo e a leggere le info
            If Not LeggiInfoDevice(indirizzoHex, device, flagTrovatoInMonitor, filtroProductCode, 2) Then
                If flagTrovatoInMonitor Then Return True
            Else
                ' --- L'ho trovato ed ho letto le info
                ReDim Preserve listaTrascinatori(countTrascinatori)
                listaTrascinatori(countTrascinatori) = device
                countTrascinatori += 1 ' --- incremento il contatore
            End If
        Next

        If countTrascinatori <= 0 Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Same probing as the list version, except that the addresses come from a broadcast address
    ''' poll. For example, the reply "0235" gives addresses 02 and 35.
    ''' </summary>
    Function CercaDispositiviSulBusCcTalk_ConAddressPoll(ByRef listaTrascinatori() As tInfoDeviceCcTalk,
                                                   ByRef countTrascinatori As Byte,
                                                   ByRef flagTrovatoInMonitor As Boolean,
                                                   filtroProductCode As String) As Boolean
        Dim listaAddressHex() As String = Nothing
        Dim countAddress As Byte = 0

        Dim i As Integer = 0
        Dim esito_address_poll As Boolean = False
        Dim dato As String = ""
        Dim parametri As String = ""

        listaTrascinatori = Nothing
        countTrascinatori = 0
        flagTrovatoInMonitor = False

        esito_address_poll = False
        ' Up to three broadcast attempts with a 2500 timeout. The first non-empty, even-length
        ' reply is kept in Risposta and parsed below.
        For i = 0 To 2
            ' TRATTO GLI ARM
            flag_en_broadcast_con_risposte_multiple = True
            Risposta = SendHeader("00", "FD", "", 2500, True, 2)

            Try
                If Risposta = "" Or Risposta.Length Mod 2 <> 0 Then
                Else
                    esito_address_poll = True
                    Exit For
                End If
            Catch ex As Exception
            End Try

        Next

        ' --- non ho trovato nessuno
        If Not esito_address_poll Then Return False

        ' --- Raccolgo gli indirizzi trovati nella risposta
        For i = 0 To Risposta.Length - 1 Step 2
            Dim addr As String = Risposta.Substring(i, 2)

            ' Verifiche stringa
            If Not IsValidHex(addr) Then Return False

            ReDim Preserve listaAddressHex(countAddress)

            listaAddressHex(countAddress) = addr
            countAddress += 1 ' --- incremento il contatore
        Next

        flagTrovatoInMonitor = False
        For i = 0 To countAddress - 1
            Aspetta(200)
            Dim device As New tInfoDeviceCcTalk
            Dim indirizzoHex As String = listaAddressHex(i)

            ' --- provo a cercare il dispositivo e a leggere le info
            If Not LeggiInfoDevice(indirizzoHex, device, flagTrovatoInMonitor, filtroProductCode, 2) Then
                ' A failed probe of address 35 ends the search at once with True, so the caller
                ' sees the boot-mode case instead of a failure.
                If flagTrovatoInMonitor Then Return True
            Else
                ' --- L'ho trovato ed ho letto le info
                ReDim Preserve listaTrascinatori(countTrascinatori)
                listaTrascinatori(countTrascinatori) = device
                countTrascinatori += 1 ' --- incremento il contatore
            End If
        Next

        If countTrascinatori <= 0 Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Pads each field to a fixed width so the entries line up in the selection list and in the
    ''' log.
    ''' </summary>
    Function GetDescrizioneTrascinatore(device As tInfoDeviceCcTalk) As String
        Dim s As String = String.Format("Indirizzo={0};  Fw={1};  Rit.Frenata={2};  Prod.Cod.={3}",
                                        device.indirizzoHex.ToString.PadRight(2, " "c),
                                        device.fw.ToString.PadRight(12, " "c),
                                        device.ritardo_frenata.ToString.PadRight(6, " "c),
                                        device.productCode.ToString.PadRight(14, " "c))
        Return s
    End Function


    ''' <summary>
    ''' On success listaTrascinatori holds only the devices the user ticked. In the boot-mode case
    ''' it returns True with an empty list and flagTrovatoInMonitor set, once the user confirms with
    ''' OK.
    ''' </summary>
    Function PreparaElencoIndirizziDaAggiornare(ByRef listaTrascinatori() As tInfoDeviceCcTalk,
                                                  ByRef countTrascinatori As Byte,
                                                  ByRef flagTrovatoInMonitor As Boolean,
                                                  filtroProductCode As String,
                                                  lista_address() As String) As Boolean
        Dim i As Integer = 0
        Dim lista_devices() As tInfoDeviceCcTalk = Nothing
        Dim num_devices As Byte = 0

        ' --- ESITO NEGATIVO
        listaTrascinatori = Nothing
        countTrascinatori = 0

        ' --- Cerco come prima cosa quelli ARM, se trovo il dispositivo in boot mi fermo
        If Not CercaDispositiviSulBusCcTalk(lista_devices, num_devices, flagTrovatoInMonitor, filtroProductCode, lista_address) Then Return False

        If flagTrovatoInMonitor Then
            If MessageBox.Show("Attenzione! C'è un dispositivo in bootloader. Proseguire con l'aggiornamento di questo dispositivo?", "Aggiornamento", MessageBoxButtons.OKCancel) <> DialogResult.OK Then Return False
            Return True
        End If

        ' --- Elenco dei dispositivi trovati
        ' Seleziona_indirizzi
        Status_Bar(Color.White, String.Format("Numero dispositivi={0}", num_devices))

        ' The search returned True without boot mode only with at least one device, so num_devices
        ' - 1 is never negative here.
        Dim elenco_str(num_devices - 1) As String
        Dim elenco_bool(num_devices - 1) As Boolean
        For i = 0 To UBound(lista_devices)
            elenco_str(i) = GetDescrizioneTrascinatore(lista_devices(i))
            ' Every device starts out ticked in the selection dialog.
            elenco_bool(i) = True
        Next
        ' A result of zero or less from the dialog cancels the whole update.
        If FormSelezionaIndirizzi.SelezionaIndirizzi(elenco_str, elenco_bool) <= 0 Then Return False
        countTrascinatori = 0
        For i = 0 To num_devices - 1
            If elenco_bool(i) = True Then
                Log.Msg(elenco_str(i), True)
                ReDim Preserve listaTrascinatori(countTrascinatori)
                listaTrascinatori(countTrascinatori) = lista_devices(i)
                countTrascinatori += 1 ' --- incremento il contatore
            Else
                ' Device scartato
            End If
        Next
        If countTrascinatori <= 0 Then Return False
        Return True
    End Function


    ''' <summary>
    ''' An empty addressHex is accepted for the boot-mode device; any other value must be exactly
    ''' two hex characters. SlaveAddress is set before the update calls. The result is the shared
    ''' EsitoAggiornamenti, also set by the firmware step.
    ''' </summary>
    Function AggiornaTrascinatoreComeDaPacchetto(addressHex As String, fw As String, flagIsArm As Boolean) As Boolean
        Dim flagAggiornaFirmware As Boolean = False

        If Not IsEmpty(addressHex) Then
            If Not IsValidHex(addressHex) Or addressHex.Length <> 2 Then Return False
        End If
        SlaveAddress = addressHex

        If flagIsArm Then

            '---------------- ARM SLAVE SPEEDY --------------
            Log.Msg(String.Format("---- Trascinatore ARM 0x{0} ----", addressHex), True)

            Log.Msg("---- Aggiornamento Fw ----", True)

            flagAggiornaFirmware = True
            ' The ARM firmware step is skipped when there is no upgrade file to apply, or when the
            ' device already reports fw_desiderato (trimmed, ignoring case).
            If IsEmpty(UpgradeDaInserire) Then
                flagAggiornaFirmware = False
                Log.Msg("Non eseguo aggiornamento fw (UpgradeDaInserire=vuoto)", True)
            ElseIf Not IsEmpty(fw_desiderato) And fw_desiderato.Trim.ToLower = fw.Trim.ToLower Then
                flagAggiornaFirmware = False
                Log.Msg(String.Format("Non eseguo aggiornamento fw: il dispositivo risulta già aggiornato fw={0}", fw_desiderato), True)
            End If

            If flagAggiornaFirmware Then
                'Aggiornamento FW
                EsitoAggiornamenti = AggiornaSlave(False)
                ' A firmware step that reports no update or a failure stops before the parameter
                ' step.
                If Not AggiornamentoAvvenuto Or Not EsitoAggiornamenti Then Return False
            End If

            ' Raises RTS and waits before reconfiguring: 2000 after ARM firmware work, 500 on the
            ' Freescale path.
            SerialPort1.RtsEnable = True
            Aspetta(2000)

            Log.Msg("---- Aggiornamento Parametri ----", True)
            'Aggiornamento Parametri trascinatori ARM
            EsitoAggiornamenti = RiconfiguraTrascinatoriArm()

        Else
            '-------------------FREESCALE -------------------
            Log.Msg(String.Format("---- Trascinatore FREESCALE 0x{0} ----", addressHex), True)
            Log.Msg("---- Aggiornamento Parametri ----", True)

            SerialPort1.RtsEnable = True
            Aspetta(500)

            'Aggiornamento Parametri trascinatori Freescale
            EsitoAggiornamenti = RiconfiguraTrascinatoriFreescale()
        End If

        Return EsitoAggiornamenti
    End Function

    ''' <summary>
    ''' Returns True only when every chosen device is updated and can be read again afterwards. Any
    ''' failure ends the run, and devices not yet handled are left untouched.
    ''' </summary>
    Function AggiornaTrascinatori() As Boolean
        Dim ris As Boolean = True
        Dim lista_devices() As tInfoDeviceCcTalk = Nothing
        Dim num_devices As Byte = 0
        Dim flag_monitor_rilevati As Boolean = False
        Dim nt_totale As Integer = 0
        Dim lista_address() As String = Nothing

        ListBoxElencoSlave.Visible = True

        ' The starting value is saved and copied back before each search and each device, so every
        ' device starts from the same UpgradeDaInserire.
        Dim sUpgradeDaInserire As String = UpgradeDaInserire

        Log.Msg("----------------------------------------------------------------------", True)
        Log.Msg(String.Format("__timeout_erogazione={0}", __timeout_erogazione), True)
        Log.Msg(String.Format("__ritardo_frenata={0}", __ritardo_frenata), True)
        Log.Msg(String.Format("fw_desiderato={0}", fw_desiderato), True)
        Log.Msg(String.Format("UpgradeDaInserire={0}", UpgradeDaInserire), True)
        Log.Msg(String.Format("filtro_product_code={0}", filtro_product_code), True)
        Log.Msg("----------------------------------------------------------------------", True)

        flagMostraMessaggio = True

        ' A preset SlaveAddress is turned into the address list by removing ';', ',' and spaces
        ' and cutting the rest into two-character pieces, so "02; 03" becomes 02 and 03.
        If Not IsEmpty(SlaveAddress) Then
            Dim cnt_address As Integer = 0
            Dim lista_address_str As String = ""
            If SlaveAddress Like "*;*" Then
                SlaveAddress = SlaveAddress.Trim.Replace(";", "")
            End If
            If SlaveAddress Like "*,*" Then
                SlaveAddress = SlaveAddress.Trim.Replace(",", "")
            End If
            If SlaveAddress Like "* *" Then
                SlaveAddress = SlaveAddress.Trim.Replace(" ", "")
            End If

            lista_address_str = ""
            For i As Integer = 0 To SlaveAddress.Length - 1 Step 2
                ReDim Preserve lista_address(cnt_address)
                lista_address(cnt_address) = SlaveAddress.Substring(i, 2)
                lista_address_str = lista_address_str & lista_address(cnt_address) & " "
                cnt_address += 1
            Next

            Status_Bar(Color.White, String.Format("Ricerca dispositivi... {0}", lista_address_str))
        Else
            Status_Bar(Color.White, "Ricerca dispositivi...")
        End If
        ' After a boot-mode device is updated, the loop searches the bus again, so that device can
        ' then be handled through the normal device list. Only the normal path leaves through Exit
        ' Do.
        Do

            UpgradeDaInserire = sUpgradeDaInserire

            ListBoxElencoSlave.Items.Clear()

            ' --- Trovo i dispositivi, li visualizzo su listbox + Scelta
            Dim filtroProductCode As String = filtro_product_code
            If Not PreparaElencoIndirizziDaAggiornare(
                lista_devices,
                num_devices,
                flag_monitor_rilevati,
                filtroProductCode,
                lista_address) Then
                Status_Bar(Color.Red, "Nessun dispositivo trovato! ERRORE")
                Return False
            End If

            Aspetta(200)
            If flag_monitor_rilevati Then
                ' --- trovato in monitor, l'utente ha accettatoto di aggiornare questo dispositivo
                nt_totale += 1

                Status_Bar(Color.White, "Inizio Aggiornamento Trascinatore (in Boot)")
                ' The boot device has no known address or firmware. Empty values skip the address
                ' check and force the firmware step, as long as an upgrade file is set.
                If AggiornaTrascinatoreComeDaPacchetto("", "", True) Then
                    Status_Bar(Color.White, "Fine Aggiornamento Trascinatore (in Boot): OK")
                    Aspetta(500)

                Else
                    Status_Bar(Color.Red, "Fine Aggiornamento Trascinatore (in Boot): ERRORE")
                    Return False
                End If

            Else
                For i As Integer = 0 To num_devices - 1
                    UpgradeDaInserire = sUpgradeDaInserire
                    Aspetta(200)
                    If lista_devices(i).isArm Then
                        Status_Bar(Color.White, String.Format("Inizio Aggiornamento Trascinatore {0} (ARM)", lista_devices(i).indirizzoHex))
                    Else
                        Status_Bar(Color.White, String.Format("Inizio Aggiornamento Trascinatore {0} (FREESCALE)", lista_devices(i).indirizzoHex))
                    End If

                    If AggiornaTrascinatoreComeDaPacchetto(lista_devices(i).indirizzoHex, lista_devices(i).fw, lista_devices(i).isArm) Then
                        Status_Bar(Color.White, String.Format("Fine Aggiornamento Trascinatore {0}: OK", lista_devices(i).indirizzoHex))
                        Aspetta(500)
                    Else
                        Status_Bar(Color.Red, String.Format("Fine Aggiornamento Trascinatore {0}: ERRORE", lista_devices(i).indirizzoHex))
                        Return False
                    End If

                    ' Cleared after the first device, so it is True only while the first device is
                    ' being updated.
                    flagMostraMessaggio = False
                Next
                Exit Do
            End If


        Loop
        ' --- Rileggo le info sui vari dispositivi
        Log.Msg("--- Rileggo:", True)
        For i As Integer = 0 To num_devices - 1
            Dim s As String = ""
            Aspetta(200)
            ' Reads each device again with no product-code filter and three retries, overwriting
            ' its stored firmware and braking delay so the new values get logged.
            If Not LeggiInfoDevice(lista_devices(i).indirizzoHex, lista_devices(i), flag_monitor_rilevati, "", 3) Then
                Status_Bar(Color.Red, String.Format("Rilettura Info Trascinatore {0}: ERRORE", lista_devices(i).indirizzoHex))
                Return False
            End If
            s = GetDescrizioneTrascinatore(lista_devices(i))
            Status_Bar(Color.White, String.Format("{0}", s))
            Log.Msg(String.Format("{0}", s), True)
        Next

        Log.Msg("----------------------------------------------------------------------", True)
        Return True
    End Function

End Class
