''' <summary>
''' Uploads a logo file or a folder of image files to a monitor's external flash over
''' Form1.SerialPort1, reporting progress on Form1's progress bar and status bar. ScriviLogoH7 and
''' ScriviImmaginiH7 are polled state machines that load a file into module-level fields, erase a
''' flash range, then send the data in chunks. Each chunk travels as a checksummed frame built by
''' Erase_ or Write_Flash_Esterna_Monitor_ARM_H7 and sent through SendToMonitor and _SendToMonitor,
''' which separate the transmit echo from the reply. flag_senza_eco and numero_byte_per_trasmissione
''' are shared state, so each upload sets them before any frame is sent.
''' </summary>
Module ModuleCMT

    ''' <summary>
    ''' Chunk sizes: 92 data bytes per write frame when the link echoes, 56 when it doesn't; a write
    ''' frame adds 8 bytes of header and checksum to this.
    ''' </summary>
    Private Const NUM_BYTE_PER_TRASMISSIONE_SERIALE As Integer = 92
    Private Const NUM_BYTE_PER_TRASMISSIONE_USB As Integer = 56
    ''' <summary>
    ''' True when the port gives no echo; _SendToMonitor then puts a copy of the sent frame in front
    ''' of the reply so both cases look the same to SendToMonitor.
    ''' </summary>
    Private flag_senza_eco As Boolean = False
    ''' <summary>
    ''' Chunk size picked in state 0 of each upload from flag_senza_eco; stays 0 until an upload
    ''' runs.
    ''' </summary>
    Private numero_byte_per_trasmissione As Integer = 0


    ''' <summary>
    ''' Holds three file paths and three update flags; Clear empties the paths and clears the flags.
    ''' </summary>
    Public Structure tPacchettoCMT
        Dim file_u19 As String
        Dim file_logo As String
        Dim path_immagini As String
        Dim aggiornamentoFw As Boolean
        Dim aggiornamentoLogo As Boolean
        Dim aggiornamentoImmagini As Boolean

        Public Sub Clear()
            file_u19 = ""
            file_logo = ""
            path_immagini = ""
            aggiornamentoFw = False
            aggiornamentoLogo = False
            aggiornamentoImmagini = False
        End Sub

    End Structure

    ''' <summary>
    ''' Module-wide instance of tPacchettoCMT, shared by any code that uses the module.
    ''' </summary>
    Public pacchettoCMT As tPacchettoCMT


    ''' <summary>
    ''' Sends an erase frame for the range from indirizzoPrimo to indirizzoUltimo and returns True
    ''' once the monitor answers 05h, trying up to three times; the result is False after three
    ''' failed tries or an exception.
    ''' </summary>
    Public Function Erase_Flash_Esterna_Monitor_ARM_H7(ByVal indirizzoPrimo As Long, ByVal indirizzoUltimo As Long, Optional ByVal tout_ms As Integer = 45000)
        Try
            Dim nTentativi As Integer = 3
            Dim flagOk As Boolean = False
            Dim i As Integer = 0

            Log.Msg("Erase_Flash_Esterna_Monitor_ARM_H7: Start", True)

restart:
            ' Retry loop built with GoTo: each failed try increments i and jumps back here, so the
            ' frame is rebuilt and sent again until i reaches nTentativi.
            If i < nTentativi Then
                Dim buffer_tx() As Byte = Nothing
                Dim buffer_rx() As Byte = Nothing
                Dim num_byte_rx As Integer = 0

                Dim k As Long
                ' 11-byte frame: 'L','E' at 0-1, first address at 2-5, last address at 6-9,
                ' checksum at 10.
                Dim buffer_tx_array(10) As Byte
                buffer_tx_array(0) = &H4C      'L
                buffer_tx_array(1) = &H45      'E

                k = indirizzoPrimo
                Dim m As Integer
                ' Writes the address big-endian: the low byte goes to index 5, then each shift
                ' moves the next byte one slot earlier, so 12345678h becomes 12 34 56 78 at
                ' indexes 2-5.
                For m = 0 To 3
                    buffer_tx_array(5 - m) = k And &HFF
                    k >>= 8
                Next

                k = indirizzoUltimo
                For m = 0 To 3
                    buffer_tx_array(9 - m) = k And &HFF
                    k >>= 8
                Next

                ' The checksum covers bytes 0-9, and SendToMonitor is asked for one reply byte, so
                ' it can stop as soon as that byte arrives.
                buffer_tx_array(10) = CalcolaCheckSum(buffer_tx_array, 10)
                num_byte_rx = SendToMonitor(buffer_tx_array, tout_ms, buffer_rx, 1)

                ' A reply of 0 bytes, or a first byte other than 05h, counts as a failed try.
                If num_byte_rx > 0 Then
                    If buffer_rx(0) = &H5 Then  'ACK
                        flagOk = True
                        GoTo fine
                    End If
                End If
                i += 1
                GoTo restart
            End If
fine:
            If flagOk = False Then
                Return False
            End If

            Return True
        Catch ex As Exception
            Log.Ex("Erase_Flash_Esterna_Monitor_ARM_H7", ex)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Sends one write frame carrying nByte bytes from txBuffer for flash address indirizzoFlash
    ''' and returns True on a 05h reply, with up to three tries 50 ms apart; nByte is a Byte, so one
    ''' frame carries at most 255 data bytes.
    ''' </summary>
    Public Function Write_Flash_Esterna_Monitor_ARM_H7(ByVal indirizzoFlash As Long, ByVal nByte As Byte, ByVal txBuffer() As Byte, Optional ByVal tout_ms As Integer = 45000)
        Try
            Dim indexBufferTx As Integer = 0
            Dim nTentativi As Integer = 3
            Dim flagOk As Boolean = False
            Dim i As Integer = 0

            ' Rejects a count larger than the buffer before building a frame, so the copy loop
            ' below can't read past txBuffer.
            If nByte > UBound(txBuffer) + 1 Then
                Log.Err(String.Format("Write_Flash_Esterna_Monitor_ARM_H7: {0}; nByte={1}", Form1.HexConv(indirizzoFlash, 8, False), Form1.HexConv(nByte, 8, False)))
                Return False
            End If

            While i < nTentativi
                Dim buffer_tx() As Byte = Nothing
                Dim buffer_rx() As Byte = Nothing
                Dim num_byte_rx As Integer = 0

                Dim k As Long
                ' Frame of 8 + nByte bytes: 'L','W', 4-byte big-endian address at 2-5, count at 6,
                ' data from 7, checksum last; for nByte = 56 the array holds 64 bytes and the
                ' checksum sits at index 63.
                Dim buffer_tx_array(7 + nByte) As Byte
                buffer_tx_array(0) = &H4C      'L
                buffer_tx_array(1) = &H57      'W

                k = indirizzoFlash
                For indexBufferTx = 0 To 3
                    buffer_tx_array(5 - indexBufferTx) = k And &HFF
                    k >>= 8
                Next

                buffer_tx_array(6) = nByte

                ' After this loop indexBufferTx equals nByte (0 when nByte is 0), so 7 +
                ' indexBufferTx is the checksum slot and also the number of bytes it covers.
                For indexBufferTx = 0 To nByte - 1
                    buffer_tx_array(7 + indexBufferTx) = txBuffer(indexBufferTx)
                Next
                buffer_tx_array(7 + indexBufferTx) = CalcolaCheckSum(buffer_tx_array, 7 + indexBufferTx)
                num_byte_rx = SendToMonitor(buffer_tx_array, tout_ms, buffer_rx, 1)

                If num_byte_rx > 0 Then
                    If buffer_rx(0) = &H5 Then  'ACK
                        flagOk = True
                        Exit While
                    End If
                End If

                ' Only reached after a failed try, so a retry waits 50 ms before the frame is sent
                ' again.
                Form1.Aspetta(50)

                i += 1
            End While

            If Not flagOk Then
                Return False
            End If

            Return True
        Catch ex As Exception
            Log.Ex("Write_Flash_Esterna_Monitor_ARM_H7", ex)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Returns the byte that brings the sum of the first num_byte bytes plus itself to a multiple
    ''' of 256. For 4Ch and 45h the sum is 145 and the checksum 111, so the total is 256.
    ''' </summary>
    Private Function CalcolaCheckSum(ByVal b() As Byte, ByVal num_byte As Integer) As Byte
        Dim somma As Integer = 0
        Dim cks As Integer = 0
        Dim i As Integer
        For i = 0 To num_byte - 1
            somma += b(i)
        Next
        ' When the sum passes 256 the difference goes negative, and the mask still keeps the right
        ' low byte: a sum of 300 gives -44, masked to 212, and 300 + 212 = 512.
        cks = &H100 - somma
        cks = cks And &HFF
        Return cks
    End Function



    ''' <summary>
    ''' Returns only the reply: it drops the first bufferTx.Length bytes of the raw exchange (the
    ''' echo, real or copied in) and gives back the count of bytes left in bufferRx. For an 11-byte
    ''' frame and 12 raw bytes it returns 1; with no bytes beyond the echo, bufferRx stays Nothing
    ''' and the result is 0.
    ''' </summary>
    Public Function SendToMonitor(ByVal bufferTx() As Byte, ByVal max_wait_risposta_msec As Integer, ByRef bufferRx() As Byte, ByVal num_byte_da_ricevere As Integer) As Integer
        Dim i As Integer = 0
        Dim len As Integer = 0
        Dim risp_raw As Byte() = Nothing
        Dim indexRaw, indexRx As Integer

        bufferRx = Nothing

        ' The hex string this returns is ignored here; only the raw byte array passed by reference
        ' is used.
        _SendToMonitor(bufferTx, max_wait_risposta_msec, risp_raw, num_byte_da_ricevere)

        If Not IsEmpty(risp_raw) Then
            ' ReDim Preserve grows bufferRx by one slot per copied byte, so its length always
            ' equals indexRx.
            If UBound(risp_raw) > UBound(bufferTx) Then
                indexRaw = UBound(bufferTx) + 1
                indexRx = 0
                For i = indexRaw To UBound(risp_raw)
                    ReDim Preserve bufferRx(indexRx)
                    bufferRx(indexRx) = risp_raw(i)
                    indexRx += 1
                Next
            End If
        End If

        Return indexRx
    End Function
    ''' <summary>
    ''' Sends bufferTx and collects echo plus reply into bufferRx, returning the same bytes as a hex
    ''' string. The wait runs from the write until the first reply byte, then drops to 20 ms after
    ''' each new reply byte, so the read ends when the reply goes quiet or once num_byte_da_ricevere
    ''' reply bytes are in. With max_wait_risposta_msec at 0 or below it only sends.
    ''' </summary>
    Public Function _SendToMonitor(ByVal bufferTx() As Byte, ByVal max_wait_risposta_msec As Integer, ByRef bufferRx() As Byte, ByVal num_byte_da_ricevere As Integer) As String
        Try
            Dim stringaRx As String
            Dim index As Integer

            bufferRx = Nothing

            stringaRx = ""
            ' Clearing both port buffers keeps bytes left over from an earlier exchange out of
            ' this reply.
            Form1.SerialPort1.DiscardInBuffer()
            Form1.SerialPort1.DiscardOutBuffer()

            Dim stringaArray As String

            stringaArray = ""
            Dim dtLastByteReceived As Date = Date.Now
            Form1.SerialPort1.Write(bufferTx, 0, bufferTx.Length)
            ' dtLastByteReceived is set just before the write, so until a reply byte arrives the
            ' full max_wait_risposta_msec counts from the send; DoEvents in each pass keeps the
            ' form responsive while polling.
            If max_wait_risposta_msec > 0 Then
                index = 0
                While True
                    System.Windows.Forms.Application.DoEvents()
                    If Form1.SerialPort1.BytesToRead > 0 Then
                        While Form1.SerialPort1.BytesToRead > 0
                            ' Without an echo, a copy of the sent frame is placed first, at index
                            ' 0, before the first byte actually received, so reply bytes always
                            ' start at index bufferTx.Length.
                            If flag_senza_eco And index = 0 Then
                                'ricevo echo del tx
                                For j As Integer = 0 To UBound(bufferTx)
                                    ReDim Preserve bufferRx(index)
                                    bufferRx(index) = bufferTx(j)
                                    stringaRx = stringaRx & Hex(bufferRx(index)).PadLeft(2, "0"c)
                                    index += 1
                                Next
                            End If
                            ReDim Preserve bufferRx(index)
                            bufferRx(index) = Form1.SerialPort1.ReadByte()
                            stringaRx = stringaRx & Hex(bufferRx(index)).PadLeft(2, "0"c)
                            ' Only reply bytes, past the echo, restart the timer and shorten the
                            ' wait to 20 ms; echo bytes leave the first timeout in force.
                            If index > bufferTx.Length - 1 Then
                                stringaArray = stringaArray & Hex(bufferRx(index)).PadLeft(2, "0"c) & " "
                                dtLastByteReceived = Date.Now
                                max_wait_risposta_msec = 20
                            End If
                            index += 1
                        End While
                        ' Early exit once echo plus the expected reply count is in; with
                        ' num_byte_da_ricevere at 0 only the timeout ends the loop.
                        If bufferRx.Length >= bufferTx.Length + num_byte_da_ricevere And num_byte_da_ricevere > 0 Then
                            Exit While
                        End If
                    Else
                        Try
                            ' Elapsed time in whole milliseconds since the send or the last reply
                            ' byte; any error while computing it also ends the wait.
                            Dim dt As Long = (Date.Now.Subtract(dtLastByteReceived).Ticks / TimeSpan.TicksPerMillisecond)
                            If dt >= max_wait_risposta_msec Then
                                Exit While
                            End If
                        Catch ex As Exception
                            Exit While
                        End Try
                    End If
                End While
            End If

            Return stringaRx
        Catch ex As Exception
            Log.Ex("SendToMonitor", ex)
        End Try
        Return ""
    End Function


    ''' <summary>
    ''' Writes the single byte 58h after clearing the port buffers and waits 500 ms without reading
    ''' any reply; it returns False on every path.
    ''' </summary>
    Public Function Tx_Monitor_X() As Boolean
        Try
            Form1.SerialPort1.DiscardInBuffer()
            Form1.SerialPort1.DiscardOutBuffer()

            Dim buffer_tx(0) As Byte
            buffer_tx(0) = &H58
            Form1.SerialPort1.Write(buffer_tx, 0, buffer_tx.Length)
            Form1.Aspetta(500)
        Catch ex As Exception
            Log.Ex("Tx_Monitor_X", ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Uploads one logo file through a state machine that runs one step per loop pass: 0 loads the
    ''' file and picks the chunk size, 1 erases the logo area, 2 resets counters, 3 writes one chunk
    ''' per pass, 10 and 99 record success or failure, and 100 leaves the loop. A timeout_sec above
    ''' 0 limits the whole upload, and -1 leaves it unlimited.
    ''' </summary>
    Public Function ScriviLogoH7(ByVal fileCheMiServe As String, Optional ByVal timeout_sec As Int16 = -1) As Boolean
        Dim flagOk As Boolean = False

        Try
            Dim percentuale As UInt32 = 0
            Dim timeout_progress As UInt32 = 0
            Dim iState As Integer = 0
            Dim iStateOld As Integer = 0
            Dim nByteLetti As UInt32 = 0
            Dim indirizzoDaScrivere As UInt32 = 0
            Dim nByteDaScrivere As UInt32
            Dim myCroTimeout As New CMyCrono
            Dim myCroTimeoutProgress As New CMyCrono
            Dim myCroDebug As New CMyCrono

            Dim changeState As Boolean = False

            Log.Msg(String.Format("ScriviLogoH7: start! fileCheMiServe={0}", fileCheMiServe), True)

            If timeout_sec > 0 Then
                myCroTimeoutProgress.SetTimeoutSec(timeout_sec)
            End If

            ' Sets the shared echo flag from the configuration before any frame is sent, since
            ' _SendToMonitor reads it on every exchange.
            flag_senza_eco = Not Form1.prmConfig.flagSerialeConEcho
            Form1.ProgressBar1.Value = 0
            Form1.ProgressBar1.Maximum = 100
            Form1.Status_Bar(Drawing.Color.Yellow, "Logo uploading: wait, please...")
            Form1.Aspetta(500)


            ' Before each step, changeState is true only on the first pass after the state
            ' changes; it forces a progress bar refresh below.
            Do
                If iState <> iStateOld Then
                    changeState = True
                    iStateOld = iState
                Else
                    changeState = False
                End If

                Select Case iState
                    Case 0
                        percentuale = 0
                        ' Without an echo the smaller 56-byte chunk is used, with an echo the
                        ' 92-byte one.
                        If flag_senza_eco Then
                            numero_byte_per_trasmissione = NUM_BYTE_PER_TRASMISSIONE_USB
                        Else
                            numero_byte_per_trasmissione = NUM_BYTE_PER_TRASMISSIONE_SERIALE
                        End If

                        ' A file that can't be read, is empty or is larger than
                        ' DIMENSIONE_AREA_LOGO goes straight to the error state.
                        If H7_LoadLogoDaFile(fileCheMiServe) Then
                            nByteDaScrivere = H7_GetNumeroByteImmagineCaricata()
                            Log.Msg(String.Format("nByteDaScrivere={0}", nByteDaScrivere), True)
                            If nByteDaScrivere > 0 Then
                                iState = 1
                            Else
                                iState = 99
                            End If
                        Else
                            iState = 99
                        End If


                    Case 1

                        ' The end address is 65535 above INDIRIZZO_AREA_LOGO, so the erase covers
                        ' exactly DIMENSIONE_AREA_LOGO bytes, with 30 s allowed for the reply.
                        flagOk = Erase_Flash_Esterna_Monitor_ARM_H7(INDIRIZZO_AREA_LOGO, 2499870719, 30000)
                        If flagOk Then
                            percentuale = 1
                            indirizzoDaScrivere = INDIRIZZO_AREA_LOGO
                            iState = 2
                        Else
                            iState = 99
                        End If

                    Case 2
                        indirizzoDaScrivere = INDIRIZZO_AREA_LOGO
                        nByteLetti = 0
                        Log.Msg("Start scritture...", True)
                        myCroDebug.SetTimeoutMs(250)
                        iState = 3

                    Case 3
                        Dim bufferDatiDaInviare() As Byte = Nothing
                        Dim numByteOk As Integer
                        ' Returns up to one chunk taken from the loaded file at
                        ' indirizzoDaScrivere; 0 means the file is fully sent, which leads to
                        ' state 4 and then success.
                        numByteOk = H7_PreparaNextDatiDaInviareImmagine(bufferDatiDaInviare, indirizzoDaScrivere, numero_byte_per_trasmissione)
                        If numByteOk < 0 Then
                            iState = 99
                        Else
                            If numByteOk > 0 Then
                                flagOk = Write_Flash_Esterna_Monitor_ARM_H7(indirizzoDaScrivere, numByteOk, bufferDatiDaInviare, 10000)
                                If flagOk Then
                                    nByteLetti += numByteOk
                                    indirizzoDaScrivere += numByteOk
                                    ' Percent of the file written, kept at 2 or more once writing
                                    ' has started; for 5000 bytes, after 23 chunks of 56 bytes
                                    ' (1288 bytes) it is 25.76, stored as 26 in the UInt32.
                                    percentuale = ((nByteLetti * 100) / nByteDaScrivere)
                                    If percentuale < 2 Then
                                        percentuale = 2
                                    End If
                                    If myCroDebug.TimeoutExpired Then
                                        Log.Msg(String.Format("{0}/{1} ...", nByteLetti, nByteDaScrivere), True)
                                        myCroDebug.SetTimeoutMs(500)
                                    End If
                                    iState = 3
                                Else
                                    iState = 99
                                End If
                            Else
                                iState = 4
                            End If
                        End If

                    Case 4
                        iState = 10

                    Case 10
                        Log.Msg(String.Format("Fine ok: {0}/{1}", nByteLetti, nByteDaScrivere), True)
                        iState = 100
                        flagOk = True

                    Case 99
                        Log.Err(String.Format("Fine errore: {0}/{1} ...", nByteLetti, nByteDaScrivere))
                        iState = 100
                        flagOk = False

                    Case 100

                        Exit Do

                    Case Else
                        iState = 99

                End Select


                ' Refreshes the progress bar at most every 200 ms, except on a state change, when
                ' it updates at once.
                If (myCroTimeout.TimeoutExpired And iState > 0) Or changeState Then
                    myCroTimeout.SetTimeoutMs(200)
                    Form1.ProgressBar1.Value = percentuale
                End If

                ' The overall timeout ends the upload as failed whatever state it is in, without
                ' going through state 99.
                If timeout_sec > 0 Then
                    If myCroTimeoutProgress.TimeoutExpired Then
                        flagOk = False
                        Exit Do
                    End If
                End If

                Application.DoEvents()
            Loop

            Log.Msg(String.Format("ScriviLogoH7: fine! flagOk={0}", flagOk), True)

            ' Success forces the bar to 100; on failure the red status shows for 500 ms before the
            ' bar resets to 0.
            If flagOk Then
                If percentuale < 100 Then
                    percentuale = 100
                End If
                Form1.ProgressBar1.Value = 100
                Form1.Status_Bar(Drawing.Color.Green, "Ok: LOGO uploaded!")
                Return True
            End If

            Form1.Status_Bar(Drawing.Color.Red, "Error: LOGO uploading failed!")
            Form1.Aspetta(500)
            Form1.ProgressBar1.Value = 0

            Return False
        Catch ex As Exception
            Log.Ex("ScriviLogoH7", ex)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Uploads every file in pathFiles, sorted by name, one after another from the start of the
    ''' image area, then writes a 4-byte trailer holding a CRC of the whole area. In memory it keeps
    ''' a 16 MiB copy of the area, filled in chunk by chunk, and the CRC is computed from that copy.
    ''' With flagSimulazione it skips the erase and every flash write but still builds the copy and
    ''' the CRC.
    ''' </summary>
    Public Function ScriviImmaginiH7(ByVal pathFiles As String, Optional ByVal timeout_sec As Int16 = -1, Optional ByVal flagSimulazione As Boolean = False) As Boolean
        Dim flagOk As Boolean = False

        Try
            ' Static locals keep their values between calls; states 0 and 1 reset the counters,
            ' the copy and the file list before they are used.
            Static numFileInviati As Int32 = 0
            Static elencoFile() As String
            Static immagine() As Byte = Nothing
            Static indirizzoOffsetImmagineDaScrivere As UInt32 = 0
            Static filenameInvio As String = ""

            Dim percentuale As UInt32 = 0
            Dim timeout_progress As UInt32 = 0
            Dim iState As Integer = 0
            Dim iStateOld As Integer = 0
            Dim nByteLetti As UInt32 = 0
            Dim indirizzoDaScrivere As UInt32 = 0
            Dim nByteDaScrivere As UInt32
            Dim nFileDaInviare As UInt32 = 0
            Dim myCroTimeout As New CMyCrono
            Dim myCroTimeoutProgress As New CMyCrono
            Dim myCroDebug As New CMyCrono
            Dim myCroDelay As New CMyCrono

            Dim changeState As Boolean = False

            Log.Msg(String.Format("ScriviImmaginiH7: start! pathFiles={0}", pathFiles), True)

            If timeout_sec > 0 Then
                myCroTimeoutProgress.SetTimeoutSec(timeout_sec)
            End If

            flag_senza_eco = Not Form1.prmConfig.flagSerialeConEcho
            Form1.ProgressBar1.Value = 0
            Form1.ProgressBar1.Maximum = 100
            Form1.Status_Bar(Drawing.Color.Yellow, "Images uploading: wait, please...")
            Form1.Aspetta(500)


            Do
                If iState <> iStateOld Then
                    changeState = True
                    iStateOld = iState
                Else
                    changeState = False
                End If

                Select Case iState
                    Case 0
                        percentuale = 0
                        If flag_senza_eco Then
                            numero_byte_per_trasmissione = NUM_BYTE_PER_TRASMISSIONE_USB
                        Else
                            numero_byte_per_trasmissione = NUM_BYTE_PER_TRASMISSIONE_SERIALE
                        End If

                        numFileInviati = 0
                        indirizzoDaScrivere = 0
                        nFileDaInviare = 0
                        Log.Msg(String.Format("pathFiles={0}", pathFiles), True)

                        ' A missing folder or a folder with no files goes straight to the error
                        ' state.
                        If IO.Directory.Exists(pathFiles) Then
                            elencoFile = IO.Directory.GetFiles(pathFiles)
                            If Not IsEmpty(elencoFile) Then
                                ' Sorting the paths sets the upload order, so each file's flash
                                ' address depends on the names of the files sorted before it.
                                Array.Sort(elencoFile)
                                Log.Msg(String.Format("listaImmagini.Count={0}", elencoFile.Count), True)
                                nFileDaInviare = elencoFile.Count
                                iState = 1
                            Else
                                iState = 99
                            End If
                        Else
                            iState = 99
                        End If

                    Case 1
                        percentuale = 0
                        If Not flagSimulazione Then
                            ' The erase end is &H1000000 - 1 above the start, so it covers the
                            ' same 16 MiB that the in-memory copy holds.
                            flagOk = Erase_Flash_Esterna_Monitor_ARM_H7(2516582400, 2533359615, 30000)
                        Else
                            flagOk = True
                        End If
                        If flagOk Then
                            Log.Msg("Erased!", True)
                            ' Each byte of the copy starts at FFh, so bytes of the area that no
                            ' file writes still count as FFh in the CRC.
                            ReDim immagine(&H1000000 - 1)
                            For i As Integer = 0 To UBound(immagine)
                                immagine(i) = &HFF
                            Next
                            indirizzoOffsetImmagineDaScrivere = 0
                            percentuale = 1
                            numFileInviati = 0
                            indirizzoDaScrivere = 2516582400
                            iState = 2
                        Else
                            iState = 99
                        End If

                    Case 2
                        If numFileInviati > UBound(elencoFile) Then
                            filenameInvio = "Attendere..."
                            iState = 10
                        Else
                            Log.Msg(String.Format("FILE#{0}: {1}", numFileInviati + 1, elencoFile(numFileInviati)), True)
                            Dim nomeFile As String
                            nomeFile = IO.Path.GetFileName(elencoFile(numFileInviati))
                            filenameInvio = nomeFile
                            ' The file is loaded at the current address, which carries over from
                            ' the previous file, so files are packed one right after another: a
                            ' 1000-byte first file puts the second at start + 1000.
                            If H7_LoadImmagineDaFile(elencoFile(numFileInviati), indirizzoDaScrivere) Then
                                nByteDaScrivere = H7_GetNumeroByteImmagineCaricata()
                                If nByteDaScrivere > 0 Then
                                    nByteLetti = 0
                                    myCroDebug.SetTimeoutSec(5)
                                    iState = 3
                                Else
                                    iState = 99
                                End If
                            Else
                                iState = 99
                            End If
                        End If

                    Case 3
                        Dim bufferDatiDaInviare() As Byte = Nothing
                        Dim numByteOk As Integer
                        numByteOk = H7_PreparaNextDatiDaInviareImmagine(bufferDatiDaInviare, indirizzoDaScrivere, numero_byte_per_trasmissione)
                        If numByteOk < 0 Then
                            iState = 99
                        Else
                            If numByteOk > 0 Then
                                If Not flagSimulazione Then
                                    flagOk = Write_Flash_Esterna_Monitor_ARM_H7(indirizzoDaScrivere, numByteOk, bufferDatiDaInviare, 10000)
                                Else
                                    flagOk = True
                                End If
                                If flagOk Then
                                    ' Converts the absolute flash address into an index in the
                                    ' copy so that the chunk just sent lands at the same place in
                                    ' memory.
                                    indirizzoOffsetImmagineDaScrivere = indirizzoDaScrivere - 2516582400
                                    For i As Integer = 0 To numByteOk - 1
                                        immagine(indirizzoOffsetImmagineDaScrivere) = bufferDatiDaInviare(i)
                                        indirizzoOffsetImmagineDaScrivere += 1
                                    Next
                                    nByteLetti += numByteOk
                                    indirizzoDaScrivere += numByteOk
                                    If myCroDebug.TimeoutExpired Then
                                        Log.Msg(String.Format("{0}/{1} ...", nByteLetti, nByteDaScrivere), True)
                                        myCroDebug.SetTimeoutSec(15)
                                    End If
                                    iState = 3
                                Else
                                    iState = 99
                                End If
                            Else
                                ' Per-file progress computed before the count increases: with 4
                                ' files, finishing the first gives 0, raised to 2, and finishing
                                ' the second gives 25.
                                percentuale = ((numFileInviati * 100) / nFileDaInviare)
                                If percentuale < 2 Then
                                    percentuale = 2
                                End If
                                numFileInviati += 1
                                iState = 2
                            End If
                        End If

                    Case 10
                        Dim indirizzoStart As UInt32 = 0            'assoluto
                        ' The CRC covers offsets 0 to &H1000000 - 5, which is &H1000000 - 4 bytes,
                        ' leaving out the last 4 bytes of the area where the trailer goes.
                        Dim indirizzoEnd As UInt32 = &H1000000 - 5  'assoluto
                        Dim numBytes As UInt32
                        numBytes = indirizzoEnd - indirizzoStart + 1
                        Log.Msg(String.Format("Start: calcolo CRC: {0}; {1}; {2}; {3}", UBound(immagine), indirizzoStart, indirizzoEnd, numBytes), True)
                        Dim crc As UInt16 = CRC_AreaImmaginiCalcola(0, numBytes, immagine)
                        Log.Msg(String.Format("CRC={0}=0x{1}", crc, HexConv(crc, 4, False)), True)

                        Dim bufferDatiDaInviare() As Byte
                        ReDim bufferDatiDaInviare(3)
                        ' Trailer layout: 01h, 00h, then the CRC low byte and high byte.
                        bufferDatiDaInviare(0) = &H1
                        bufferDatiDaInviare(1) = &H0
                        bufferDatiDaInviare(2) = crc And &HFF
                        bufferDatiDaInviare(3) = crc >> 8 And &HFF

                        If Not flagSimulazione Then
                            ' Address of the last 4 bytes of the 16 MiB area, the ones the CRC
                            ' leaves out.
                            flagOk = Write_Flash_Esterna_Monitor_ARM_H7(2516582400 + &HFFFFFC, 4, bufferDatiDaInviare, 10000)
                        Else
                            flagOk = True
                        End If
                        If flagOk Then
                            iState = 11
                        Else
                            iState = 99
                        End If


                    Case 11
                        iState = 100
                        flagOk = True

                    Case 99
                        iState = 100
                        flagOk = False

                    Case 100
                        Exit Do

                    Case Else
                        iState = 99

                End Select


                If (myCroTimeout.TimeoutExpired And iState > 0) Or changeState Then
                    myCroTimeout.SetTimeoutMs(2500)
                    Form1.ProgressBar1.Value = percentuale
                End If

                If timeout_sec > 0 Then
                    If myCroTimeoutProgress.TimeoutExpired Then
                        flagOk = False
                        Exit Do
                    End If
                End If

                ' DoEvents runs only every 2 seconds or on a state change, so the form answers
                ' slowly while chunks are sent; the progress bar above refreshes every 2.5 s.
                If myCroDelay.TimeoutExpired Or changeState Then
                    myCroDelay.SetTimeoutMs(2000)
                    Application.DoEvents()
                End If
            Loop

            Log.Msg(String.Format("ScriviImmaginiH7: fine! flagOk={0}", flagOk), True)

            If flagOk Then
                If percentuale < 100 Then
                    percentuale = 100
                End If
                Form1.ProgressBar1.Value = 100
                Form1.Status_Bar(Drawing.Color.Green, "Ok: images uploaded!")
                Return True
            End If

            Form1.Status_Bar(Drawing.Color.Red, "Error: images uploading failed!")
            Form1.Aspetta(500)
            Form1.ProgressBar1.Value = 0

            Return False
        Catch ex As Exception
            Log.Ex("ScriviImmaginiH7", ex)
        End Try

        Return False
    End Function

    ' Area del logo, la stessa che ScriviLogoH7 cancella
    Private Const INDIRIZZO_AREA_LOGO As Long = 2499805184
    ''' <summary>
    ''' Largest logo in bytes that H7_LoadLogoDaFile accepts.
    ''' </summary>
    Private Const DIMENSIONE_AREA_LOGO As Integer = 65536

    ''' <summary>
    ''' File caricato per la scrittura in flash: i suoi byte così come sono e l'indirizzo a cui
    ''' vanno.
    ''' </summary>
    Private H7_DatiCaricati() As Byte
    ''' <summary>
    ''' Flash address of the first byte of H7_DatiCaricati; chunk offsets are measured from it.
    ''' </summary>
    Private H7_IndirizzoCaricato As Long

    ''' <summary>
    ''' When the file is too large it stays loaded, but False is returned, so ScriviLogoH7 stops
    ''' before erasing.
    ''' </summary>
    Public Function H7_LoadLogoDaFile(ByVal nomeFile As String) As Boolean
        ' Un logo più grande della sua area non viene caricato
        If Not H7_LoadImmagineDaFile(nomeFile, INDIRIZZO_AREA_LOGO) Then Return False
        Return H7_DatiCaricati.Length <= DIMENSIONE_AREA_LOGO
    End Function

    ''' <summary>
    ''' Reads the whole file into memory and remembers its target address; on failure the data is
    ''' cleared, so the byte count reads 0 afterward.
    ''' </summary>
    Public Function H7_LoadImmagineDaFile(ByVal nomeFile As String, ByVal indirizzo As Long) As Boolean
        Try
            H7_DatiCaricati = IO.File.ReadAllBytes(nomeFile)
            H7_IndirizzoCaricato = indirizzo
            Return True
        Catch ex As Exception
            Log.Ex("H7_LoadImmagineDaFile", ex)
            H7_DatiCaricati = Nothing
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Byte count of the loaded file, 0 when nothing is loaded.
    ''' </summary>
    Public Function H7_GetNumeroByteImmagineCaricata() As Integer
        If H7_DatiCaricati Is Nothing Then Return 0
        Return H7_DatiCaricati.Length
    End Function

    ''' <summary>
    ''' Prepara in dati i prossimi byte, al massimo maxByte, per l'indirizzo chiesto. Restituisce
    ''' quanti sono, 0 a file tutto inviato, meno di 0 per un indirizzo fuori dal file.
    ''' </summary>
    Public Function H7_PreparaNextDatiDaInviareImmagine(ByRef dati() As Byte, ByVal indirizzo As Long, ByVal maxByte As Integer) As Integer
        ' For a 130-byte file and maxByte 56, successive calls at offsets 0, 56, 112 and 130
        ' return 56, 56, 18 and 0.
        Dim Offset As Long = indirizzo - H7_IndirizzoCaricato
        If Offset < 0 Or Offset > H7_GetNumeroByteImmagineCaricata() Then Return -1
        ' At offset equal to the file length NumByte is 0, so ReDim dati(-1) gives an empty array
        ' and the caller sees 0.
        Dim NumByte As Integer = Math.Min(maxByte, H7_DatiCaricati.Length - Offset)
        ReDim dati(NumByte - 1)
        Array.Copy(H7_DatiCaricati, Offset, dati, 0, NumByte)
        Return NumByte
    End Function

    ''' <summary>
    ''' CRC-16 CCITT (polinomio 1021h, partenza FFFFh) di numByte byte da inizio.
    ''' </summary>
    Public Function CRC_AreaImmaginiCalcola(ByVal inizio As Long, ByVal numByte As Long, ByVal immagine() As Byte) As UInt16
        Dim crc As Integer = &HFFFF
        For i As Long = inizio To inizio + numByte - 1
            ' Each byte enters the top of the 16-bit register and is shifted out MSB first, XORing
            ' 1021h whenever bit 15 falls off; masking with FFFFh keeps the Integer register at 16
            ' bits, and with numByte 0 the result stays FFFFh.
            crc = crc Xor (CInt(immagine(i)) << 8)
            For b As Integer = 1 To 8
                If (crc And &H8000) <> 0 Then
                    crc = ((crc << 1) Xor &H1021) And &HFFFF
                Else
                    crc = (crc << 1) And &HFFFF
                End If
            Next
        Next
        Return CUShort(crc)
    End Function

End Module
