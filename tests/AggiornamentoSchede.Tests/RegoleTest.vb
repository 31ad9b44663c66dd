''' <summary>
''' Le regole su cui si reggono i lavori: configurazione, log, impostazioni del pacchetto, immagini
''' eeprom e flash, CRC, scelta del file del separatore.
''' </summary>
Public Class RegoleTest

    <Fact>
    Public Sub ConfigurazioneTieneIDefault()
        Esegui(Sub(f)
                   Dim FileConfig As String = f.PercorsoEXE & "Configurazione.txt"
                   ' Salvato is put back at the end, so later tests see the configuration they
                   ' started with.
                   Dim Salvato As Global.AggiornamentoSchede.Form1.tFileConfig = f.prmConfig
                   ' com_number has an unreadable value and flagSuperUser a valid one; all other
                   ' keys are missing.
                   File.WriteAllLines(FileConfig, {"com_number=abc", "flagSuperUser=True"})
                   f.LeggiFileConfig()
                   ' Valore illeggibile o chiave mancante: resta il default
                   Assert.Equal(1, f.prmConfig.com_number)
                   ' True here comes from the file. flagSerialeConEcho and formTop (100) are
                   ' defaults.
                   Assert.True(f.prmConfig.flagSuperUser)
                   Assert.True(f.prmConfig.flagSerialeConEcho)
                   Assert.Equal(100, f.prmConfig.formTop)
                   ' Senza file: tutto al default
                   File.Delete(FileConfig)
                   f.LeggiFileConfig()
                   Assert.Equal(1, f.prmConfig.com_number)
                   ' With no file, flagSuperUser falls back to False, showing that the earlier
                   ' True was read from the file.
                   Assert.False(f.prmConfig.flagSuperUser)
                   f.prmConfig = Salvato
               End Sub)
    End Sub

    <Fact>
    Public Sub LogNelFileDelGiornoEPuliziaDeiVecchi()
        ' CMyLog receives only the folder name; the NomeFileLog assertion shows the folder is
        ' placed under CartellaTest.
        Dim CartellaLog As String = Path.Combine(CartellaTest, "LOGPROVA")
        Directory.CreateDirectory(CartellaLog)
        Dim Vecchio As String = Path.Combine(CartellaLog, "prova20000101.log")
        Dim Recente As String = Path.Combine(CartellaLog, "prova20261201.log")
        File.WriteAllText(Vecchio, "")
        File.WriteAllText(Recente, "")
        ' Ages of 31 and 29 days sit on either side of the 30-day limit passed to the constructor,
        ' which deletes the old file as soon as it is built.
        File.SetLastWriteTime(Vecchio, Now.AddDays(-31))
        File.SetLastWriteTime(Recente, Now.AddDays(-29))
        Dim Log As New Global.AggiornamentoSchede.CMyLog(True, 30, "LOGPROVA", "prova")
        Assert.False(File.Exists(Vecchio))
        Assert.True(File.Exists(Recente))
        ' Msg writes a timestamp with milliseconds before the text; Err adds "ERRORE: ". Both go
        ' to prova plus yyyyMMdd plus .log.
        Log.Msg("riga uno", True)
        Log.Err("riga due")
        Assert.Equal(Path.Combine(CartellaLog, "prova" & Format(Now, "yyyyMMdd") & ".log"), Log.NomeFileLog())
        Dim Righe() As String = File.ReadAllLines(Log.NomeFileLog())
        Assert.Equal(2, Righe.Length)
        Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3} riga uno$", Righe(0))
        Assert.EndsWith("ERRORE: riga due", Righe(1))
        ' Un log disabilitato non scrive nulla
        Dim Spento As New Global.AggiornamentoSchede.CMyLog(False, 30, "LOGSPENTO", "")
        Spento.Msg("niente", True)
        Assert.False(File.Exists(Spento.NomeFileLog()))
        Directory.Delete(CartellaLog, True)
    End Sub

    <Fact>
    Public Sub InterpretaFileConESenzaImpostazioni()
        ' Impostazioni.txt holds key=value lines. An empty path_immagini must leave image updating
        ' off.
        Dim Con As String = CreaPacchetto("CMT impostazioni", False, "Impostazioni.txt",
                                          "SlaveAddress=0A0B" & vbCrLf & "porta=5000" & vbCrLf & "fw_desiderato=u1.2 A3.4.5" & vbCrLf &
                                          "file_logo=logo.bmp" & vbCrLf & "path_immagini=")
        Dim Senza As String = CreaPacchetto("senza impostazioni", False)
        Esegui(Sub(f)
                   ' pacchettoCMT is shared module state, so it is cleared before and after the
                   ' test to keep values from leaking between tests.
                   Global.AggiornamentoSchede.pacchettoCMT.Clear()
                   Chiama(f, "InterpretaFile", Con)
                   Assert.Equal("0A0B", f.SlaveAddress)
                   Assert.Equal("5000", f.porta)
                   Assert.Equal("u1.2 A3.4.5", f.fw_desiderato)
                   Assert.Equal("", f.ip)
                   Assert.True(Global.AggiornamentoSchede.pacchettoCMT.aggiornamentoLogo)
                   ' file_logo turns on the logo update and is resolved against the package folder
                   ' with a backslash.
                   Assert.Equal(Con & "\logo.bmp", Global.AggiornamentoSchede.pacchettoCMT.file_logo)
                   Assert.False(Global.AggiornamentoSchede.pacchettoCMT.aggiornamentoImmagini)
                   ' A package without Impostazioni.txt resets the fields to "" instead of keeping
                   ' the previous package's values.
                   Chiama(f, "InterpretaFile", Senza)
                   Assert.Equal("", f.SlaveAddress)
                   Assert.Equal("", f.porta)
                   Assert.Equal("", f.filtro_check_code)
                   Global.AggiornamentoSchede.pacchettoCMT.Clear()
               End Sub)
    End Sub

    <Fact>
    Public Sub ImmagineEepromDaiBitDeiFileXbm()
        ' The expected bytes {1,2,10,3,254} are a's 0x01, 0x02, 0x0a followed by b's 0x03, 0xFE.
        ' So files are taken in name order, hex is parsed regardless of case, values may span
        ' lines, and "unsigned char" is accepted.
        Dim Cartella As String = CreaPacchetto("immagini xbm", False,
                                               "b.xbm", "#define b_width 8" & vbLf & "static char b_bits[] = {" & vbLf & "   0x03,0XfE };",
                                               "a.xbm", "#define a_width 16" & vbLf & "static unsigned char a_bits[] = { 0x01, 0x02," & vbLf & " 0x0a };")
        Esegui(Sub(f)
                   Chiama(f, "GeneraImmagineEEprom", Cartella)
                   Assert.Equal(New Byte() {1, 2, 10, 3, 254}, Campo(f, "ImmagineEEprom").GetValue(f))
               End Sub)
    End Sub

    <Fact>
    Public Sub PreparazioneDeiBlocchiPerLaFlash()
        Dim FileProva As String = Path.Combine(CartellaTest, "immagine.bin")
        ' 150 bytes, each equal to its own index.
        File.WriteAllBytes(FileProva, Enumerable.Range(0, 150).Select(Function(i) CByte(i)).ToArray)
        Dim Dati() As Byte = Nothing
        Assert.True(Global.AggiornamentoSchede.H7_LoadImmagineDaFile(FileProva, 1000))
        Assert.Equal(150, Global.AggiornamentoSchede.H7_GetNumeroByteImmagineCaricata())
        ' Loaded at base 1000, a 92-byte request at 1000 starts with byte 0. The request at 1092
        ' gets the remaining 150 − 92 = 58 bytes, ending with byte 149. At 1150 it gets 0; below
        ' 1000 or past 1150 the result is negative.
        Assert.Equal(92, Global.AggiornamentoSchede.H7_PreparaNextDatiDaInviareImmagine(Dati, 1000, 92))
        Assert.Equal(CByte(0), Dati(0))
        Assert.Equal(58, Global.AggiornamentoSchede.H7_PreparaNextDatiDaInviareImmagine(Dati, 1092, 92))
        Assert.Equal(CByte(149), Dati(57))
        Assert.Equal(0, Global.AggiornamentoSchede.H7_PreparaNextDatiDaInviareImmagine(Dati, 1150, 92))
        Assert.True(Global.AggiornamentoSchede.H7_PreparaNextDatiDaInviareImmagine(Dati, 999, 92) < 0)
        Assert.True(Global.AggiornamentoSchede.H7_PreparaNextDatiDaInviareImmagine(Dati, 1151, 92) < 0)
        ' Il logo va nella sua area da 64 KiB: uno più grande non si carica
        File.WriteAllBytes(FileProva, New Byte(65536) {})
        Assert.False(Global.AggiornamentoSchede.H7_LoadLogoDaFile(FileProva))
        File.WriteAllBytes(FileProva, New Byte(65535) {})
        Assert.True(Global.AggiornamentoSchede.H7_LoadLogoDaFile(FileProva))
        ' After the logo loads, a 56-byte request at this address is served in full.
        Assert.Equal(56, Global.AggiornamentoSchede.H7_PreparaNextDatiDaInviareImmagine(Dati, 2499805184, 56))
        File.Delete(FileProva)
    End Sub

    <Fact>
    Public Sub CrcCcittDelleImmagini()
        ' The "xx" prefix gives the start offset 2 something to skip.
        Dim Dati() As Byte = Text.Encoding.ASCII.GetBytes("xx123456789")
        ' &H29B1 is the standard CRC-CCITT check value for "123456789" with initial value &HFFFF.
        Assert.Equal(CUShort(&H29B1), Global.AggiornamentoSchede.CRC_AreaImmaginiCalcola(2, 9, Dati))
        ' A zero length returns the initial register value unchanged.
        Assert.Equal(CUShort(&HFFFF), Global.AggiornamentoSchede.CRC_AreaImmaginiCalcola(0, 0, Dati))
    End Sub

    <Fact>
    Public Sub FileDelSeparatoreSoloConLaConfigurazione()
        ' Con lists sep.hex in its configuration file; Senza has the same file but no
        ' configuration. Only the listed one yields a full path, and the other gives "".
        Dim Con As String = CreaPacchetto("separator spi elenco", False, "configurazione delle programmazioni.txt", "X=sep.hex", "sep.hex", ":00000001FF")
        Dim Senza As String = CreaPacchetto("separator spi solo", False, "sep.hex", ":00000001FF")
        Esegui(Sub(f)
                   Assert.Equal(Path.Combine(Con, "sep.hex"), Chiama(f, "ControllaElencoSPI", Con))
                   Assert.Equal("", Chiama(f, "ControllaElencoSPI", Senza))
               End Sub)
    End Sub

End Class
