' Drives a firmware or configuration upgrade of devices on a serial bus, starting from the article
' folder chosen in ElencoArticoli. Sub_Start_Upgrade checks the serial port and picks the kind of
' job from the folder path and the file extensions in it. It then either hands off to a dedicated
' routine (parameter correction, baud-rate .at file, drive motors) or resolves slave addresses and
' upgrades them through AggiornaSlave. SlaveAddress is a string of two-character hex addresses:
' with several, the user picks one or a range is scanned with CercaSlave, which fills
' SlaveIdentificati. The click handler runs the procedure once more when a device found in
' bootloader was recovered, and EsitoAggiornamenti carries the overall result.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Disabled while Sub_Start_Upgrade runs and re-enabled on every exit, so a click during the
    ''' DoEvents wait cannot start an overlapping upgrade.
    ''' </summary>
    Friend WithEvents StartUpgrade As System.Windows.Forms.Button
    ''' <summary>
    ''' Shown over ElencoArticoli only while the user must pick one address out of several; each
    ''' item is one two-character pair taken from SlaveAddress.
    ''' </summary>
    Friend WithEvents ListAddress As System.Windows.Forms.ListBox
    ''' <summary>
    ''' Caption above the list area, switched between the address prompt and the article list title.
    ''' </summary>
    Friend WithEvents IstruzioniListBox As System.Windows.Forms.Label

   
    ''' <summary>
    ''' Matched in uppercase against CMT-ARM_*, so a value starting with that prefix marks the
    ''' device as CMT_ARM1, but only when no path pattern matched first.
    ''' </summary>
    Public filtro_check_code As String
   
    ''' <summary>
    ''' Mode flags chosen from the files in the article folder; each branch that sets them leaves at
    ''' most one of them, and of aggiornamentoSeparatore, True.
    ''' </summary>
    Dim aggiornamentoU19 As Boolean
    Dim aggiornamentoAT As Boolean
    ''' <summary>
    ''' Read after CercaSlave succeeds; each element's Address, FileUpgrade and Tipo drive one
    ''' upgrade in the loop of Sub_Start_Upgrade.
    ''' </summary>
    Public SlaveIdentificati() As Slave
    ''' <summary>
    ''' Emptied together with SlaveIdentificati by AggiornaMacchinaIntera.
    ''' </summary>
    Public ConfigurazioneAggiornamenti() As Slave
    ''' <summary>
    ''' Checked before a single-address upgrade: ip and url may be at most 64 characters, and
    ''' minutitx must be empty or exactly 4.
    ''' </summary>
    Public ip As String
    Public url As String
    Public minutitx As String
    ''' <summary>
    ''' Overall result of the last run. It starts True and failing branches clear it, so a run that
    ''' ends early without upgrading anything can still report True.
    ''' </summary>
    Public EsitoAggiornamenti As Boolean

    ''' <summary>
    ''' Reset on each click and incremented each time a device found in bootloader is recovered.
    ''' </summary>
    Dim countProvoARecuperareDeviceInMonitor As Integer
    ''' <summary>
    ''' Set when a bootloader device was recovered. StartUpgrade_Click clears it before running
    ''' Sub_Start_Upgrade exactly once more, so the repeat cannot chain into a third run.
    ''' </summary>
    Dim reqRipetiStartUpgrade As Boolean



    ''' <summary>
    ''' Every path that reaches the label fine re-enables StartUpgrade; the two Exit Sub branches of
    ''' the serial port check skip fine, so they re-enable it themselves.
    ''' </summary>
    Private Sub Sub_Start_Upgrade()

       
        Status.BackColor = Color.White
        Status.Text = ""

        ListBoxElencoSlave.BackColor = Color.White
        ListBoxElencoSlave.Items.Clear()
        StartUpgrade.Enabled = False

        ' Mode flags and the result are reset on each run so the previous article's mode cannot
        ' leak into this one.
        aggiornamentoSeparatore = False
        aggiornamentoU19 = False
        aggiornamentoAT = False
        EsitoAggiornamenti = True 'lo ritengo valido senza essere aggiornato

        Counter = 0
        If ElencoArticoli.SelectedIndex = -1 Then
            Status_Bar(Color.Red, "Devi prima selezionare un articolo da aggiornare!")
            EsitoAggiornamenti = False
            GoTo fine
        End If


        ' When the port is closed the user may let CercaSeriale find it; declining, or a failed
        ' search, aborts before any device is touched.
        If SerialPort1.IsOpen = False Then

            Select Case MsgBox("La porta seriale è ancora chiusa, vuoi che cerco da solo di scoprire quale devo usare?", MsgBoxStyle.YesNo, "Errore porta seriale chiusa")
                Case MsgBoxResult.Yes
                    If CercaSeriale() = False Then
                        Status_Bar(Color.Red, "Ricerca automatica della porta seriale non riuscita")
                        StartUpgrade.Enabled = True
                        EsitoAggiornamenti = False
                        Exit Sub
                    Else
                        ' RtsEnable is set on both ways the port ends up open, before any traffic.
                        SerialPort1.RtsEnable = True
                    End If
                Case MsgBoxResult.No
                    Status_Bar(Color.Red, "Devi prima aprire la porta seriale per poter aggiornare")
                    EsitoAggiornamenti = False
                    StartUpgrade.Enabled = True
                    Exit Sub
            End Select
        Else
            SerialPort1.RtsEnable = True

        End If



        ' The item name is appended straight to PercorsoEXE, so PercorsoEXE must already end with
        ' a path separator. Each pattern match lowercases or uppercases the path itself.
        Dim Percorso_file = PercorsoEXE & ElencoArticoli.Items(ElencoArticoli.SelectedIndex).ToString
        Log.Msg($"Path: {Percorso_file}", True)


        ' pacchettoCMT is emptied here so that InterpretaFile refills it from this folder only.
        pacchettoCMT.Clear()


        ' A path containing correzione is a parameter correction job handled entirely by
        ' AggiornaParametriFGspeedy; both outcomes end the run.
        If Percorso_file.ToLower Like "*correzione*" Then
            If AggiornaParametriFGspeedy(Percorso_file) Then
                Status_Bar(Color.Green, "Termine aggiornamenti automatici!")
                Console.Beep(400, 1000)
            Else
                Status_Bar(Color.Red, "Termine aggiornamenti automatici!")
                Console.Beep(400, 1000)

            End If
            GoTo fine
        End If


        ' The job kind comes from the first extension found, in the order .u19, .hex, .at, so a
        ' folder holding both .u19 and .at files is treated as a U19 upgrade. If none is present
        ' all three flags stay False.
        If My.Computer.FileSystem.GetFiles(Percorso_file, FileIO.SearchOption.SearchTopLevelOnly, "*.u19").Count > 0 Then
            aggiornamentoSeparatore = False
            aggiornamentoU19 = True
            aggiornamentoAT = False
        ElseIf My.Computer.FileSystem.GetFiles(Percorso_file, FileIO.SearchOption.SearchTopLevelOnly, "*.hex").Count > 0 Then
            ' A .hex folder counts only as the SPI separator, with separator followed by spi or
            ' speedy in the path; any other .hex folder ends the run.
            If Percorso_file.ToLower Like "*separator*spi*" Or Percorso_file.ToLower Like "**separator*speedy*" Then
                aggiornamentoSeparatore = True
                aggiornamentoU19 = False
                aggiornamentoAT = False
            Else
                GoTo fine
            End If 'aggiornamento via spi del separatore
        ElseIf My.Computer.FileSystem.GetFiles(Percorso_file, FileIO.SearchOption.SearchTopLevelOnly, "*.at").Count > 0 Then
            aggiornamentoSeparatore = False
            aggiornamentoU19 = False
            aggiornamentoAT = True
        End If
        If aggiornamentoSeparatore = True Then
            UpgradeDaInserire = ControllaElencoSPI(Percorso_file)
        ElseIf aggiornamentoU19 Then
            ' Exactly one .u19 file is taken directly. With several, manual mode calls
            ' SelezionaFwManualmente and automatic mode leaves UpgradeDaInserire as it was.
            If My.Computer.FileSystem.GetFiles(Percorso_file, FileIO.SearchOption.SearchTopLevelOnly, "*.u19").Count = 1 Then
                For Each f As String In My.Computer.FileSystem.GetFiles(Percorso_file, FileIO.SearchOption.SearchTopLevelOnly, "*.u19")
                    UpgradeDaInserire = f 'individuazione dell'upgrade che si vuol fare
                Next
            Else
                'eccezione: la cartella contiene più file di upgrade!

                If SelezioneAutomatica = True Then


                Else
                    SelezionaFwManualmente(Percorso_file, "u19")
                End If
            End If
        ElseIf aggiornamentoAT Then
            ' The .at branch parses the folder, sends only the first .at file to AggiornaAT, and
            ' ends the run whatever the outcome.
            InterpretaFile(Percorso_file)
            If AggiornaAT(My.Computer.FileSystem.GetFiles(Percorso_file, FileIO.SearchOption.SearchTopLevelOnly, "*.at")(0)) Then
                Status_Bar(Color.Green, "Aggiornamento boudrate completato!")
                Console.Beep(3000, 1000)
            Else
                Status_Bar(Color.Red, "Aggiornamento boudrate non eseguito")
                Console.Beep(440, 1000)
                EsitoAggiornamenti = False
            End If
            GoTo fine
        End If

        'inizializzazione delle variabili pacchettoCMT
        InterpretaFile(Percorso_file)

        If SelezioneAutomatica Then
        Else

            ' In manual mode a logo or image package still proceeds without a firmware file:
            ' aggiornamentoFw follows the U19 mode and file_u19 is set only when an upgrade was
            ' chosen. Without such a package, an empty UpgradeDaInserire ends the run.
            If pacchettoCMT.aggiornamentoLogo Or pacchettoCMT.aggiornamentoImmagini Then
                pacchettoCMT.aggiornamentoFw = aggiornamentoU19

                If IsEmpty(UpgradeDaInserire) = False Then
                    pacchettoCMT.file_u19 = UpgradeDaInserire
                End If
            ElseIf UpgradeDaInserire = "" Then
                GoTo fine
            End If

        End If

        tipo_di_dispositivo_da_aggiornare = TIPI_DI_DISPOSITIVI_GESTITI.NON_LO_SO

        ' Drive motor folders need both trascinator and motor in the lowercased path and are
        ' upgraded wholly by AggiornaTrascinatori, with no address handling.
        If Percorso_file.ToLower Like "*trascinator*" And Percorso_file.ToLower Like "*motor*" Then
            tipo_di_dispositivo_da_aggiornare = TIPI_DI_DISPOSITIVI_GESTITI.TRASCINATORE

            EsitoAggiornamenti = AggiornaTrascinatori()
            If EsitoAggiornamenti = True Then
                Status_Bar(Color.Green, "OK! Procedura completata con successo!")
                Console.Beep(3000, 1000)
            Else
                Status_Bar(Color.Red, "Errore! Procedura interrotta!")
                Console.Beep(440, 1000)
            End If
        Else
            ' The checks are ordered and the first match wins, so a path holding both ACS_ARM and
            ' LIBRA_ becomes ACS_ARM. filtro_check_code is consulted only when no path pattern
            ' matched.
            If Percorso_file.ToUpper Like "*ACS*ARM*" Then
                tipo_di_dispositivo_da_aggiornare = TIPI_DI_DISPOSITIVI_GESTITI.ACS_ARM
            ElseIf Percorso_file.ToUpper Like "*_PULSE_*" Then
                tipo_di_dispositivo_da_aggiornare = TIPI_DI_DISPOSITIVI_GESTITI.HOPPER_PULSE
            ElseIf Percorso_file.ToUpper Like "*LYNX3*" Then
                tipo_di_dispositivo_da_aggiornare = TIPI_DI_DISPOSITIVI_GESTITI.LYNX_3
            ElseIf Percorso_file.ToUpper Like "*LIBRA_*" Then
                tipo_di_dispositivo_da_aggiornare = TIPI_DI_DISPOSITIVI_GESTITI.LIBRA_FREESCALE
            ElseIf filtro_check_code.ToUpper Like "CMT-ARM_*" Then
                tipo_di_dispositivo_da_aggiornare = TIPI_DI_DISPOSITIVI_GESTITI.CMT_ARM1
                flagMostraMessaggio = False
            End If

            ' Local echo stays selectable except for CMT_ARM1, where it is forced off and locked.
            CheckBoxLocalEcho.Enabled = True
            If tipo_di_dispositivo_da_aggiornare = TIPI_DI_DISPOSITIVI_GESTITI.CMT_ARM1 Then
                CheckBoxLocalEcho.Checked = False
                CheckBoxLocalEcho.Enabled = False
            End If

            ' A logo, image or firmware package is accepted only for CMT_ARM1, and only when the
            ' image folder and logo file it names exist. All checks run before the decision, so
            ' each problem is logged before the run ends.
            If pacchettoCMT.aggiornamentoLogo Or pacchettoCMT.aggiornamentoImmagini Or pacchettoCMT.aggiornamentoFw Then


                Dim is_okay As Boolean
                is_okay = True

                If tipo_di_dispositivo_da_aggiornare <> TIPI_DI_DISPOSITIVI_GESTITI.CMT_ARM1 Then
                    Log.Err($"tipo_di_dispositivo_da_aggiornare={tipo_di_dispositivo_da_aggiornare}")
                    Status_Bar(Color.Red, "Error! Invalid operation!")
                    is_okay = False
                End If

                If pacchettoCMT.aggiornamentoImmagini Then
                    If IO.Directory.Exists(pacchettoCMT.path_immagini) = False Then
                        Log.Err($"Non esiste! {pacchettoCMT.path_immagini}")
                        Status_Bar(Color.Red, "Error! File not valid!")
                        is_okay = False
                    End If
                End If

                If pacchettoCMT.aggiornamentoLogo Then
                    If IO.File.Exists(pacchettoCMT.file_logo) = False Then
                        Log.Err($"Non esiste! {pacchettoCMT.file_logo}")
                        Status_Bar(Color.Red, "Error! File not valid!")
                        is_okay = False
                    End If
                End If

                If is_okay = False Then
                    Console.Beep(440, 1000)
                    GoTo fine
                End If

            End If

            Dim device_in_monitor As Boolean = False
            Dim device_address As String = ""
            ' The bootloader check runs only when addresses are known but no device type matched.
            ' On a hit, the address is shown and passed to CercaSlave together with
            ' device_in_monitor.
            If SlaveAddress.Length > 0 And tipo_di_dispositivo_da_aggiornare = TIPI_DI_DISPOSITIVI_GESTITI.NON_LO_SO Then

                If ControllaPresenzaDispositivoInMonitor(device_address) Then
                    Status_Bar(Color.Yellow, "ATTENZIONE! PRESENZA DISPOSITIVO IN BOOTLOADER: " & device_address)
                    Status_Bar(Color.Yellow, "Inizio procedura recupero. Attendere...")
                    countProvoARecuperareDeviceInMonitor += 1
                    device_in_monitor = True
                End If

            End If


            ' A separator with exactly one address, or several addresses in automatic mode, goes
            ' on to the range scan. Several addresses in manual mode, or zero or one address
            ' otherwise, go straight to lista_articoli.
            If aggiornamentoSeparatore And SlaveAddress.Length = 2 Then
                'Lo faccio dopo una richiesta di identificazione

            Else

                If SlaveAddress.Length > 2 Then
                    If SelezioneAutomatica = False Then

                        IstruzioniListBox.Text = "Indirizzo da scegliere:"
                        Status_Bar(Color.Yellow, "Seleziona l'indirizzo del dispositivo da aggiornare")

                        '--- Abbiamo piu indirizzi possibili: facciamo la scelta manuale
                        ListAddress.Items.Clear()
                        ListAddress.Top = ElencoArticoli.Top
                        ListAddress.Left = ElencoArticoli.Left
                        ListAddress.Width = ElencoArticoli.Width
                        ListAddress.Height = ElencoArticoli.Height
                        ListAddress.Visible = True
                        ' Mid is 1-based: SlaveAddress 0A0B0C gives the items 0A, 0B and 0C from
                        ' positions 1, 3 and 5.
                        For i1 = 1 To SlaveAddress.Length - 1 Step 2
                            ListAddress.Items.Add(Mid(SlaveAddress, i1, 2))
                        Next
                        ' Busy-waits with DoEvents so the form keeps handling input until an
                        ' address is picked; the chosen pair then replaces SlaveAddress.
                        Do Until ListAddress.SelectedIndex <> -1
                            Application.DoEvents()
                        Loop
                        SlaveAddress = ListAddress.SelectedItem
                        Status_Bar(Color.Yellow, "Selezionato l'indirizzo " & SlaveAddress)
                        ListAddress.Visible = False
                        GoTo lista_articoli
                    Else
                        ListBoxElencoSlave.BackColor = Color.White

                    End If
                Else
                    GoTo lista_articoli
                End If
            End If

            ' The scan range is the first and last pair read as hex: for 0A0B0C, slaveMin is 10
            ' and slaveMax is 12, and the pairs in between are not read one by one.
            Dim slaveMin As Integer = Val("&h" & Mid(SlaveAddress, 1, 2))
            Dim slaveMax As Integer = Val("&h" & Mid(SlaveAddress, (SlaveAddress.Length - 1), 2))

            If CercaSlave(slaveMin, slaveMax, device_in_monitor, device_address) = False Then
                GoTo fine
            End If


            ' Slaves are upgraded in the order found, and each result is inserted at the top of
            ' ListBoxElencoSlave. An empty FileUpgrade skips that slave, while a failed
            ' AggiornaSlave stops the remaining ones.
            If SlaveIdentificati.Length > 0 Then

                Dim i As Integer = 0
                For i = 0 To SlaveIdentificati.Length - 1
                    SlaveAddress = SlaveIdentificati(i).Address
                    UpgradeDaInserire = SlaveIdentificati(i).FileUpgrade

                    If UpgradeDaInserire = "" Then
                        If aggiornamentoSeparatore Then
                            'richiesta separatore fw. non devo fare nulla

                            ListBoxElencoSlave.Items.Insert(0, SlaveAddress & " = separatore non aggiornabile.")

                            Status_Bar(Color.Red, "separatore non aggiornabile")
                            EsitoAggiornamenti = False

                        Else
                            ListBoxElencoSlave.Items.Insert(0, SlaveAddress & " = aggiornamento non predisposto!")
                        End If
                    Else
                        If AggiornaSlave(True) Then

                            Aspetta(500)
                            If device_in_monitor Then
                                ListBoxElencoSlave.Items.Insert(0, SlaveAddress & " = dispositivo ripristinato")
                            Else


                                ' After a normal upgrade the slave is asked to identify itself,
                                ' with C8 when its Tipo contains cript and F1 otherwise, and the
                                ' reply is listed. A recovered bootloader device is only marked as
                                ' restored.
                                If SlaveIdentificati(i).Tipo.ToLower Like "*cript*" Then
                                    'C8 per la piastra slave LINCE
                                    Risposta = SendHeader(SlaveAddress, "C8", "", 500, False, 0)
                                    ' Only characters 3 to 10 of the C8 reply are listed.
                                    ListBoxElencoSlave.Items.Insert(0, SlaveAddress & " = " & Mid(RispostaAscii, 3, 8))

                                Else

                                    'F1 per tutte le altre
                                    Risposta = SendHeader(SlaveAddress, "F1", "", 500, False, 0)
                                    ListBoxElencoSlave.Items.Insert(0, SlaveAddress & " = " & RispostaAscii)

                                End If

                                Aspetta(100)


                            End If
                        Else
                            Status_Bar(Color.Red, "L'upgrade di " & SlaveAddress & " non è andato a buon fine!")
                            Status_Bar(Color.Red, ("Aggiornamenti automatici interrotti! Ripetere manualmente l'aggiornamneto dell'hopper " & SlaveAddress & " con il file ") + EstraiFile(SlaveIdentificati(i).FileUpgrade))

                            ListBoxElencoSlave.Items.Insert(0, SlaveAddress & " = non aggiornato correttamente!")
                            ListBoxElencoSlave.BackColor = Color.Red
                            Console.Beep(440, 1000)
                            EsitoAggiornamenti = False
                            Exit For
                        End If
                    End If


                Next
                ' When the loop ran to its end, i equals Length; Exit For leaves it lower. So the
                ' final banner appears only when no upgrade failed, and it is green only while
                ' EsitoAggiornamenti is still True, which a non-upgradable separator clears.
                If i = SlaveIdentificati.Length Then
                    Dim color1 As Color = Color.Red
                    If EsitoAggiornamenti = True Then
                        color1 = Color.Green
                    End If
                    Status_Bar(color1, "Termine aggiornamenti automatici!")
                    Console.Beep(3000, 1000)
                End If
            End If

            ' A recovery run asks the click handler to start over, after a one second pause.
            If device_in_monitor Then
                Status_Bar(Color.Yellow, "ok, fine procedura recupero! Attendere...")
                Application.DoEvents()
                reqRipetiStartUpgrade = True
                Aspetta(1000)
            End If


            GoTo fine
lista_articoli:
            IstruzioniListBox.Text = "Lista degli articoli:"


            ' Settings read from the article are checked before a single-device upgrade. All
            ' errors are collected into one message and any error ends the run; for example, porta
            ' 80 is rejected for its length of 2, while 8080 passes.
            Dim log_error As String = ""

            If ip.Length > 64 Then
                log_error &= "Errore nell'impostazione dell'indirizzo IP" & vbCrLf
            End If
            If url.Length > 64 Then
                log_error &= "Errore nell'impostazione dell'url" & vbCrLf
            End If
            If porta <> "" And porta.Length <> 4 Then
                log_error &= "Errore nell'impostazione della porta" & vbCrLf

            End If
            If minutitx <> "" And minutitx.Length <> 4 Then
                log_error &= "Errore nell'impostazione dei minuti" & vbCrLf
            End If

            If log_error <> "" Then
                Status_Bar(Color.Red, "File di impostazioni non valido")
                MsgBox(log_error)
                GoTo fine
            End If



            ' With no address the board is updated through ForzaUpgrade. An EEPROM image is then
            ' built and programmed only when the firmware's folder holds more than one .xbm file,
            ' and exceptions there are logged and mark the run as failed.
            If SelezioneAutomatica Then
            ElseIf SlaveAddress = "" Then
                Dim FileFirmware As String = UpgradeDaInserire
                If ForzaUpgrade() Then
                    If IsEmpty(FileFirmware) = False Then
                        Dim percorsoFile As String = EstraiPercorso(FileFirmware)
                        Try
                            If My.Computer.FileSystem.GetFiles(percorsoFile, FileIO.SearchOption.SearchTopLevelOnly, "*.xbm").Count > 1 Then

                                GeneraImmagineEEprom(percorsoFile)
                                If ProgrammaEEprom() Then
                                    Status_Bar(Color.Yellow, "Update eeprom terminato, riavvia la scheda")
                                Else
                                    EsitoAggiornamenti = False
                                End If
                            End If


                        Catch ex As Exception
                            Log.Ex("", ex)
                            EsitoAggiornamenti = False
                        End Try
                    End If
                Else
                    EsitoAggiornamenti = False
                End If
            ElseIf UpgradeDaInserire.ToLower Like "*.hex" Then
                If aggiornaSeparatoreSPI() Then
                    Status_Bar(Color.Green, "Aggiornamento del separatore avvenuto correttamente")
                Else
                    Status_Bar(Color.Red, "Aggiornamento del separatore non avvenuto")
                    EsitoAggiornamenti = False
                End If
            Else

                EsitoAggiornamenti = AggiornaSlave(False)


            End If

            ' Post-upgrade steps run only when an upgrade happened and nothing failed. Address 50
            ' is reconfigured for GSM after 2 s, and a LIBRA board is queried with F1 to log its
            ' reply; errors in that query are ignored and do not change the result.
            If AggiornamentoAvvenuto And EsitoAggiornamenti Then
                If SlaveAddress = "50" Then 'Lo slave che contiene la parametrizzazione GSM
                    SerialPort1.RtsEnable = True 'forzo l'abbassamento di rts

                    Aspetta(2000) 'attendo 2s per far inizializzare il device dopo l'upgrade
                    EsitoAggiornamenti = RiconfiguraGSM()

                ElseIf tipo_di_dispositivo_da_aggiornare = TIPI_DI_DISPOSITIVI_GESTITI.LIBRA_FREESCALE Then
                    Try

                        Risposta = SendHeader(SlaveAddress, "F1", "", 500, False, 6)
                        If IsEmpty(RispostaAscii) = False Then
                            Log.Msg(RispostaAscii, True)
                            Status_Bar(Color.Green, $"fw: {RispostaAscii}")
                        End If
                    Catch ex As Exception

                    End Try

                End If

            End If
        End If
' Common exit for every GoTo; the dashed log line marks the end of each run.
fine:
        StartUpgrade.Enabled = True
        Log.Msg("---------------------------------------------------", True)
    End Sub


    ''' <summary>
    ''' Each click resets the recovery counter and the repeat request, so at most two runs happen
    ''' per click.
    ''' </summary>
    Private Sub StartUpgrade_Click(sender As Object, e As EventArgs) Handles StartUpgrade.Click
        countProvoARecuperareDeviceInMonitor = 0

        reqRipetiStartUpgrade = False

        Sub_Start_Upgrade()
        If reqRipetiStartUpgrade Then
            reqRipetiStartUpgrade = False
            Sub_Start_Upgrade()
        End If

    End Sub

    ''' <summary>
    ''' Reads FULL_LIST.txt from the given folder after emptying both slave lists, keeping each line
    ''' that does not start with an apostrophe.
    ''' </summary>
    Private Function AggiornaMacchinaIntera(ByVal PercorsoFile As String) As Boolean


        Dim fullListFile As String = PercorsoFile & "\FULL_LIST.txt"


        'devo costruire due liste: la config di sistema e la config aggiornamenti
        ReDim SlaveIdentificati(-1)
        ' ReDim to -1 leaves zero-length arrays, so their Length is 0 rather than the arrays being
        ' Nothing.
        ReDim ConfigurazioneAggiornamenti(-1)



        Dim Riga As String = ""
        Dim pezzi() As String = {}
        ' FreeFile gives an unused file number, which is closed again after the read loop.
        Dim Fnum As Integer = FreeFile()
        FileOpen(Fnum, fullListFile, OpenMode.Input)
        Do Until EOF(Fnum)
            Riga = LineInput(Fnum)

            If Riga Like "'*" Then
                'commento
            Else
                ' The array grows by one for each kept line; it starts empty with UBound -1, so
                ' the first line lands at index 0.
                ReDim Preserve pezzi(0 To UBound(pezzi) + 1)

                pezzi(UBound(pezzi)) = Riga

            End If
        Loop
        FileClose(Fnum)


        For l1 = 0 To UBound(pezzi) - 1
            For l2 = 1 To 255
            Next
        Next

    End Function


End Class
