' Drives a firmware update of a serial-attached device and sends the firmware file to it line by
' line over SerialPort1. AggiornaSlave prepares the device: it calls AlimentaChange and runs a
' handshake that depends on the device type, which may clear SlaveAddress. It then passes the path
' in UpgradeDaInserire to InserFirmware, or to the SPI separator routine. InserFirmware may first
' raise the port to 38400 baud, then sends each line and reads back a one-byte reply that decides
' whether to advance, retry or abort. The calls share UpgradeDaInserire, SlaveAddress, SonoMaster,
' RxByte, the echo checkbox and the port's baud rate.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.IO.Ports
Imports System.Threading
Imports System.Net.Sockets
Imports Ionic.Zip
Imports System.Net.NetworkInformation
Imports System.Security.Cryptography

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' When True, AggiornaSlave sends the file through InserFirmwareSeparatoreSPI instead of
    ''' InserFirmware.
    ''' </summary>
    Private aggiornamentoSeparatore As Boolean
    ''' <summary>
    ''' Copy of the selected file path, taken in AggiornaSlave before InserFirmware clears
    ''' UpgradeDaInserire.
    ''' </summary>
    Public PercorsoUpgradeSlave As String
    ''' <summary>
    ''' Reset at the start of InserFirmware and set by any "30" reply, so it is True once at least
    ''' one line was accepted.
    ''' </summary>
    Public AggiornamentoAvvenuto As Boolean
    ''' <summary>
    ''' When checked, InserFirmware sends a single byte before the file and switches to 38400 baud
    ''' if the last byte of the reply is 0x30.
    ''' </summary>
    Friend WithEvents CheckAggVeloce As System.Windows.Forms.CheckBox

    ''' <summary>
    ''' Returns True only if the loop ran past the last line and at least one line got a "30" reply.
    ''' When flagSendX is True, it sends the byte in ComandoX at the end and puts the port back to
    ''' 9600 baud.
    ''' </summary>
    Public Function InserFirmware(flagSendX As Boolean) As Boolean
        Dim SecondiTimeout As Integer = 2
        Dim RicevutoHex As String = ""
        Dim RigaHex As String = ""
        Dim CodiceRisposta As String
        Dim d As Integer
        Dim K As Integer
        Dim Tentativi As Integer
        ' Secondi di DateAndTime.Timer all'invio, per i timeout
        Dim InizioTx As Double
        Dim TempoAttuale As Double
        Dim myByts As Byte()
        Dim Righe As String()
        Dim FileLength As Integer
        Dim i As Integer
        Dim ByteHex As String
        Dim Lung As Short

        InserFirmware = False
        Me.AggiornamentoAvvenuto = False

        ' With the port closed it returns False at once, without touching UpgradeDaInserire.
        If Me.SerialPort1.IsOpen = False Then Exit Function

        ReDim Righe(0)
        Dim ComandoX(0) As Byte
        ComandoX(0) = 88

        ' Only files ending in .u19, in any case, are accepted. Otherwise the selection is
        ' cleared, the byte in ComandoX is sent and the function returns False.
        If Not LCase(Me.UpgradeDaInserire) Like "*.u19" Then
            Status_Bar(System.Drawing.Color.Yellow, "Nessun firmware selezionato !")
            Me.UpgradeDaInserire = ""
            Me.SerialPort1.Write(ComandoX, 0, ComandoX.Length)
            Exit Function
        End If


        Dim lines() As String = IO.File.ReadAllLines(Me.UpgradeDaInserire)
        FileLength = lines.Length

        ' The array Righe is 1-based: Righe(K) holds lines(K - 1) and Righe(0) stays unused. For
        ' an empty file the loop is skipped and the function returns False.
        ReDim Righe(FileLength)
        i = UBound(lines) : Dim yy As Integer
        For yy = 0 To i
            Righe(yy + 1) = lines(yy)
        Next
        ' The selection is cleared as soon as the file is loaded, so a second call without a new
        ' selection takes the .u19 rejection path.
        Me.UpgradeDaInserire = ""


        If Me.CheckAggVeloce.Checked Then
            Aspetta(100)
            ReDim myByts(0)
            myByts(0) = 38
            ' Both buffers are flushed and RxByte is emptied (upper bound -1) so that only the
            ' reply to this byte is collected.
            Me.SerialPort1.DiscardInBuffer()
            Me.SerialPort1.DiscardOutBuffer()
            Lung = -1
            ReDim Preserve RxByte(Lung)
            InizioTx = DateAndTime.Timer
            Me.SerialPort1.Write(myByts, 0, myByts.Length)
            Me.Counter = Me.Counter + 1
            ScriviNelTerminal(0, " > " & HexConv(myByts(0), 2, False))
            Aspetta(50)
            ' If nothing arrives within the 50 ms wait, the port stays at its current speed.
            If Me.SerialPort1.BytesToRead > 0 Then

                Do While 0 = 0
                    Application.DoEvents()
                    Lung = Lung + 1
                    ReDim Preserve RxByte(Lung)
                    RxByte(Lung) = Me.SerialPort1.ReadByte
                    ByteHex = HexConv(RxByte(Lung), 2, False)
                    If Me.SerialPort1.BytesToRead = 0 Then
                        ' Only the last byte received before the buffer empties is checked; the
                        ' baud rate changes here and stays changed until a failed write or the
                        ' flagSendX ending restores 9600.
                        If HexConv(RxByte(Lung), 2, False) = "30" Then Me.SerialPort1.BaudRate = 38400
                        Exit Do
                    Else
                        If DateAndTime.Timer - InizioTx >= 0.5 And Me.SerialPort1.BytesToRead = 0 Then
                            Exit Do
                        End If
                    End If
                Loop


                RicevutoHex = ""
                For d = 0 To RxByte.Length - 1 : RicevutoHex = RicevutoHex & HexConv(RxByte(d), 2, False) : Next

                Me.Counter = Me.Counter + 1
                ScriviNelTerminal(0, " < " & RicevutoHex)
            End If
        End If


        Status_Bar(Me.Status.BackColor, "Velocità aggiornamento: " & Me.SerialPort1.BaudRate)

        Aspetta(100)

        Tentativi = 0
        ProgressBar1.Value = 0
        ' One progress step is added per "30" reply, so a full run fills the bar exactly when
        ' every line is accepted.
        ProgressBar1.Maximum = FileLength
        If Me.SlaveAddress <> "" Then
            Status_Bar(System.Drawing.Color.Yellow, "Aggiornamento in corso della periferica " & Me.SlaveAddress)
        Else
            Status_Bar(System.Drawing.Color.Yellow, "Aggiornamento in corso...")
        End If
        Dim flag_ho_scritto_aggiornamento_in_corso As Byte = 0
        For K = 1 To FileLength
repeat_out:

            ' The flag goes 0 → 1 after the first accepted line and 1 → 2 here, so this message is
            ' written once, replacing any earlier "Attendere" text.
            If flag_ho_scritto_aggiornamento_in_corso = 1 Then
                Status_Bar(System.Drawing.Color.Yellow, "Aggiornamento in corso... ")
                flag_ho_scritto_aggiornamento_in_corso = 2
            End If


            ' The first two characters are sent as their character codes and the rest is read as
            ' hex pairs. For example "AB12FF" becomes 65, 66, 18, 255. With an odd length the last
            ' lone character is dropped, because d stops at Len - 1.
            ReDim myByts(1)
            myByts(0) = Asc(Mid(Righe(K), 1, 1))
            myByts(1) = Asc(Mid(Righe(K), 2, 1))
            For d = 3 To Len(Righe(K)) - 1 Step 2
                ReDim Preserve myByts(UBound(myByts) + 1)
                myByts(UBound(myByts)) = Val("&h" & Mid(Righe(K), d, 2))
            Next

            ' Per-attempt state is reset here, and a GoTo retry also comes back here. Lung = -1
            ' marks that nothing has been received yet; RxByte keeps its old contents until the
            ' first new byte.
            Me.SerialPort1.DiscardInBuffer()
            Me.SerialPort1.DiscardOutBuffer()
            Me.Buffer = ""
            Me.TimedOut = False
            Lung = -1
            ByteHex = ""

            Try
                RigaHex = ""
                For d = 0 To myByts.Length - 1 : RigaHex = RigaHex & HexConv(myByts(d), 2, False) : Next
                Me.Counter = Me.Counter + 1

                ' For CMT_ARM1 the outgoing line is not written to the terminal; the retry count
                ' is shown only for other devices.
                If tipo_di_dispositivo_da_aggiornare = TIPI_DI_DISPOSITIVI_GESTITI.CMT_ARM1 Then
                ElseIf Tentativi > 0 Then
                    Aspetta(50)
                    ScriviNelTerminal(0, " > " & RigaHex & String.Format("  [{0}]", Tentativi))
                Else
                    ScriviNelTerminal(0, " > " & RigaHex)
                End If

                InizioTx = DateAndTime.Timer
                Me.SerialPort1.Write(myByts, 0, myByts.Length)

            Catch ex As Exception
                Me.SerialPort1.BaudRate = 9600
                Exit Function
            End Try

            Me.flag_ho_ricevuto_eco_tx = False
            Do While 0 = 0
                Application.DoEvents()
                If Me.SerialPort1.BytesToRead > 0 Then
                    Try
                        ' Bytes are appended to RxByte and Me.Buffer until the input buffer is
                        ' momentarily empty, so one reply can arrive over several passes of the
                        ' outer loop.
                        Do While 0 = 0
                            Application.DoEvents()
                            Lung = Lung + 1
                            ReDim Preserve RxByte(Lung)
                            RxByte(Lung) = Me.SerialPort1.ReadByte
                            ByteHex = HexConv(RxByte(Lung), 2, False)
                            Me.Buffer = Me.Buffer + ByteHex
                            If Me.SerialPort1.BytesToRead = 0 Then Exit Do
                        Loop
                        ' With local echo the line comes back first, so the wait goes on until
                        ' more bytes than were sent have arrived, which means echo plus at least
                        ' one reply byte.
                        If Me.CheckBoxLocalEcho.Checked Then
                            If RxByte.Length > myByts.Length Then
                                Exit Do
                            End If
                        Else
                            Exit Do
                        End If
                    Catch ex As Exception
                        Me.SerialPort1.DiscardInBuffer()
                        Exit Do
                    End Try
                End If

                Application.DoEvents()
                TempoAttuale = DateAndTime.Timer

                If K = 1 Then SecondiTimeout = 10 Else SecondiTimeout = 1
                ' The timeout is 10 s for the first line and 1 s for the others, counted from the
                ' write (modulo a day, across midnight). It fires only if nothing is waiting in the
                ' buffer.
                If (TempoAttuale - InizioTx + 86400) Mod 86400 >= SecondiTimeout Then
                    If Me.SerialPort1.BytesToRead = 0 Then
                        Me.TimedOut = True
                        Exit Do
                    End If
                End If
            Loop

            CodiceRisposta = ""

            Application.DoEvents()
            ' The reply code is always the last byte received. With echo, a reception no longer
            ' than the sent line counts as no reply. For example, 5 bytes sent and 5 received
            ' gives "", while 6 received gives the 6th byte.
            If Lung < 0 Then
                CodiceRisposta = ""
                RicevutoHex = ""
            Else
                If Me.flag_ho_ricevuto_eco_tx_almeno_una_volta Or Me.CheckBoxLocalEcho.Checked Then
                    If RxByte.Length > myByts.Length Then
                        CodiceRisposta = HexConv(RxByte(UBound(RxByte)), 2, False)
                    Else
                        CodiceRisposta = ""
                    End If
                Else
                    If RxByte.Length > 0 Then
                        CodiceRisposta = HexConv(RxByte(UBound(RxByte)), 2, False)
                    Else
                        CodiceRisposta = ""
                    End If
                End If
                RicevutoHex = ""
                For d = 0 To RxByte.Length - 1 : RicevutoHex = RicevutoHex & HexConv(RxByte(d), 2, False) : Next
            End If
            Me.Counter = Me.Counter + 1
            If tipo_di_dispositivo_da_aggiornare = TIPI_DI_DISPOSITIVI_GESTITI.CMT_ARM1 Then
            Else
                ScriviNelTerminal(0, " < " & RicevutoHex)
            End If

            ' "30" accepts the line and resets the retry count. "31" aborts the whole file. Every
            ' other reply, including none, counts as a failed attempt.
            Select Case CodiceRisposta
                Case "30"
                    AggiornamentoAvvenuto = True
                    Try ' attenzione, qui se non si è aperta la form di livello superiore, da errore
                        ProgressBar1.Value = ProgressBar1.Value + 1
                    Catch ex As Exception
                    End Try
                    CodiceRisposta = ""
                    Tentativi = 0

                Case "31"
                    Status_Bar(System.Drawing.Color.Magenta, "Articolo non adatto a questo upgrade.")
                    ProgressBar1.Value = 0
                    Exit For

                Case "32"
                    Tentativi = Tentativi + 1
                    Debug.Print(CodiceRisposta)

                Case "33"
                    Tentativi = Tentativi + 1
                    Debug.Print(CodiceRisposta)

                Case "34"
                    Tentativi = Tentativi + 1
                    Debug.Print(CodiceRisposta)

                Case "35"
                    ' On the last line a "35" leaves the retry count unchanged, so if no earlier
                    ' attempt on that line failed, the line counts as done without a progress
                    ' step.
                    If K <> FileLength Then
                        Tentativi = Tentativi + 1
                        Debug.Print(CodiceRisposta)
                    End If

                Case "36"
                    Tentativi = Tentativi + 1
                    Debug.Print(CodiceRisposta)

                Case ""
                    Debug.Print(CodiceRisposta)
                    Tentativi = Tentativi + 1
                    Aspetta(30)

                Case Else
                    Debug.Print(CodiceRisposta)
                    Tentativi = Tentativi + 1

            End Select
            ' With 1 to 9 failures the same line is resent by jumping back without advancing K.
            ' The 10th failure fills the bar and stops the loop.
            If Tentativi = 0 Then
                If flag_ho_scritto_aggiornamento_in_corso = 0 Then flag_ho_scritto_aggiornamento_in_corso = 1
            ElseIf Tentativi > 0 And Tentativi < 10 Then
                Status_Bar(System.Drawing.Color.Yellow, String.Format("Attendere... {0}", Tentativi))
                GoTo repeat_out
            Else
                ProgressBar1.Value = ProgressBar1.Maximum
                Status_Bar(System.Drawing.Color.Red, "Impossibile aggiornare l'articolo selezionato")
                Exit For
            End If

        Next

        ' K equals FileLength + 1 only when the For loop ran to completion, because every Exit For
        ' leaves K at the failing line.
        If K = FileLength + 1 And AggiornamentoAvvenuto Then
            InserFirmware = True
            ' A yellow end message is used for TRASCINATORE and for slave addresses "50" and "00";
            ' green is used otherwise.
            If tipo_di_dispositivo_da_aggiornare = TIPI_DI_DISPOSITIVI_GESTITI.TRASCINATORE Then
                Status_Bar(System.Drawing.Color.Yellow, "Fine aggiornamento")
            ElseIf SlaveAddress = "50" Or SlaveAddress = "00" Then
                Status_Bar(System.Drawing.Color.Yellow, "Fine aggiornamento")
            Else
                Status_Bar(System.Drawing.Color.Green, "Fine aggiornamento")
            End If
        End If

        If flagSendX Then
            Try
                Me.Buffer = ""
                ' Received data is cleared before the closing byte is sent, so nothing is read
                ' back from it here.
                ReDim RxByte(-1)
                Me.SerialPort1.Write(ComandoX, 0, ComandoX.Length)
                Aspetta(10)
            Catch ex As Exception
            End Try
            Me.SerialPort1.BaudRate = 9600
        End If

        Aspetta(100)

        Me.UpgradeDaInserire = ""

    End Function

    ''' <summary>
    ''' Asks address "00" with command "FD" and stores whatever SendHeader returns as SlaveAddress.
    ''' The function returns True in every case.
    ''' </summary>
    Public Function CheckAdd() As Boolean
        CheckAdd = True
        Dim Isp As Boolean = False
        Dim Z0 As String = ""

        Z0 = SendHeader("00", "FD", "", 2000, True, 5)

        SlaveAddress = Z0

    End Function
    Private Sub SlaveUpgrade_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SlaveUpgrade.Click

        ' Manual start: Automatico is False, so the confirmation message box can appear.
        AggiornaSlave(False)

    End Sub
    Private Sub CheckBoxLocalEcho_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxLocalEcho.CheckedChanged

        ' Errors raised while restyling or saving the setting are ignored.
        On Error Resume Next
        If Me.CheckBoxLocalEcho.Checked = False Then
            Me.CheckBoxLocalEcho.ForeColor = System.Drawing.Color.Blue
        Else
            Me.CheckBoxLocalEcho.ForeColor = System.Drawing.Color.Black
        End If

        ' The echo setting is saved in prmConfig; InserFirmware reads the checkbox itself to split
        ' echo from the reply.
        Me.prmConfig.flagSerialeConEcho = Me.CheckBoxLocalEcho.Checked

    End Sub
    ''' <summary>
    ''' Needs an open port. SonoMaster stays True for the whole update and is set back to False on
    ''' every path after the port check.
    ''' </summary>
    Private Function AggiornaSlave(Optional Automatico As Boolean = False) As Boolean

        AggiornaSlave = False

        If Me.SerialPort1.IsOpen = False Then
            Status_Bar(Color.Red, "Devi prima aprire una porta seriale")
            Exit Function
        End If

        ' HOPPER_PULSE is called here with False and powered later in its own branch; every other
        ' type is powered with True right away.
        If tipo_di_dispositivo_da_aggiornare = TIPI_DI_DISPOSITIVI_GESTITI.HOPPER_PULSE Then
            Me.SonoMaster = True
            AlimentaChange(False, "", Automatico)

        Else

            If Me.flagMostraMessaggio Then
                If Automatico = False Then MsgBox("Se stai aggiornando una periferica su un cambiamonete, fai entrare la scheda nel menù, in modo che non interferisca con l'aggiornamento in corso. Dopo che la scheda è entrata nel menù, premi questo OK per proseguire.")
            End If

            Me.SonoMaster = True

            AlimentaChange(True, "", Automatico)

        End If

        ' UpgradeDaInserire is read after AlimentaChange, so the file chosen there drives the
        ' rest; if it is empty no update runs and the function returns False.
        Me.TitoloScheda.Text = EstraiFile(Me.UpgradeDaInserire)

        If Me.UpgradeDaInserire = "" Then
        Else

            PercorsoUpgradeSlave = Me.UpgradeDaInserire


            If Me.aggiornamentoSeparatore Then

                AggiornaSlave = InserFirmwareSeparatoreSPI(Me.UpgradeDaInserire)

            Else

                If tipo_di_dispositivo_da_aggiornare = TIPI_DI_DISPOSITIVI_GESTITI.TRASCINATORE Then

                    'inizializza comunicazione con Trascinatore per aggiornamento
                    Dim cmtTrascinatoreConPassword As Boolean = False
                    ' If the initialisation fails but reports that a password is in use,
                    ' SlaveAddress is cleared and the update still goes on. Otherwise the update
                    ' is abandoned.
                    If Not InizializzaComunicazioneConTrascinatore(SlaveAddress, cmtTrascinatoreConPassword) Then
                        If cmtTrascinatoreConPassword Then
                            SlaveAddress = ""
                        Else
                            Status_Bar(Color.Red, "Impossibile aggiornare l'articolo selezionato")
                            Me.SonoMaster = False
                            Exit Function
                        End If
                    End If

                ElseIf tipo_di_dispositivo_da_aggiornare = TIPI_DI_DISPOSITIVI_GESTITI.ACS_ARM Then

                    'inizializza comunicazione con ACS_ARM con protocollo IRQ
                    Dim cmtArmConPassword As Boolean = False
                    ' Same rule as for TRASCINATORE: a failure with the password flag set clears
                    ' SlaveAddress, and any other failure aborts.
                    If Not InizializzaComunicazionePassword(SlaveAddress, cmtArmConPassword, "FACCEDECA220") Then
                        If cmtArmConPassword Then
                            SlaveAddress = ""
                        Else
                            Status_Bar(Color.Red, "Impossibile aggiornare l'articolo selezionato")
                            Me.SonoMaster = False
                            Exit Function
                        End If
                    End If

                ElseIf tipo_di_dispositivo_da_aggiornare = TIPI_DI_DISPOSITIVI_GESTITI.LYNX_3 Then

                    'mando send_IRQ_serial_char_scheda_2_IntoTransparentMode in quanto questa CMT non esegue il ritorno automatico in Modalità Boot
                    Me.Risposta = SendHeader(SlaveAddress, "FF", "08", 500, False, 0)

                    'inizializza comunicazione con LYNX_3 con protocollo IRQ
                    Dim cmtLynx3ConPassword As Boolean = False
                    If Not InizializzaComunicazionePassword(SlaveAddress, cmtLynx3ConPassword, "FACCEDECA220") Then
                        If cmtLynx3ConPassword Then
                            SlaveAddress = ""
                        Else
                            Status_Bar(Color.Red, "Impossibile aggiornare l'articolo selezionato")
                            Me.SonoMaster = False
                            Exit Function
                        End If
                    End If

                ElseIf tipo_di_dispositivo_da_aggiornare = TIPI_DI_DISPOSITIVI_GESTITI.HOPPER_PULSE Then

                    AlimentaChange(True, "Premi OK e alimenta l'HOPPER immediatamente dopo!", False)

                    Dim tentativo As Integer
                    Dim uscito As Boolean = False
                    ' Polls up to 81 times with a 70 ms timeout and stops at the first reply that
                    ' CheckAck accepts.
                    For tentativo = 0 To 80
                        Risposta = SendHeader(SlaveAddress, "FE", "", 70, False, 0)
                        If Risposta <> "" Then If CheckAck() Then uscito = True : Exit For
                        Application.DoEvents()
                    Next

                    If uscito = False Then
                        Dim oldSlaveAddress As String = ""
                        ' The result of this check does not change the flow: the update continues
                        ' whether or not the device answered.
                        If ControllaPresenzaDispositivoInMonitor(oldSlaveAddress) Then
                        End If
                    End If

                End If
                ' The "FF"/"06" command is skipped when SlaveAddress was cleared above.
                If SlaveAddress <> "" Then Risposta = SendHeader(SlaveAddress, "FF", "06", 500, False, 0)


                ' True is passed, so after the file InserFirmware sends the closing byte and
                ' returns the port to 9600 baud.
                AggiornaSlave = InserFirmware(True)
            End If

        End If

        Me.SonoMaster = False

    End Function

End Class
