''' <summary>
''' I lavori che non passano dalla linea: pacchetti .Alb, scelta dell'articolo, terminale e
''' opzioni, chiusura.
''' </summary>
Public Class PacchettiEFinestraTest

    <Fact>
    Public Sub ProduceEPoiAcquisisceUnPacchetto()
        ' Programma già aperto: il "Sì" va alla domanda di produzione, non a quella d'avvio
        Avvia()
        ' CreaPacchetto puts this folder beside the executable with a .u19 firmware and a
        ' configuration file naming a HOPPER-03 entry. The returned path is what the folder dialog
        ' will pick.
        Dim Origine As String = CreaPacchetto("hopper da spedire", True, "configurazione delle programmazioni.txt", "HOPPER-03=hopper_da_spedire.u19")
        ' A second hopper folder with firmware only; the acquisition below is expected to delete
        ' it.
        Dim Vecchio As String = CreaPacchetto("hopper vecchio", True)
        Dim Desktop As String = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
        Dim Alb As String = Path.Combine(Desktop, "hopper da spedire.Alb")
        ' Removes any .Alb left by an earlier run, so the File.Exists check proves that this click
        ' produced the package.
        File.Delete(Alb)
        ' Rispondi sets this path in the "Browse For Folder" dialog and presses OK.
        CartellaDaScegliere = Origine
        ' The next message box takes this answer. Avvia has already passed the startup question,
        ' so "Yes" answers the production question.
        RisposteMessaggi.Enqueue("Yes")
        Esegui(Sub(f) f.ProduciAggiornamenti.PerformClick())
        Assert.True(File.Exists(Alb))
        ' Il pacchetto ha la password: senza non si estrae
        Using Zip = Ionic.Zip.ZipFile.Read(Alb)
            ' Only file entries are checked; directory entries are filtered out.
            Assert.All(Zip.Entries.Where(Function(z) Not z.IsDirectory), Sub(z) Assert.True(z.UsesEncryption))
        End Using
        ' With the source folder gone, a .u19 found there after acquisition can only have come
        ' from the package.
        Directory.Delete(Origine, True)
        Esegui(Sub(f)
                   ' AcquisisciAggiornamenti is private, so Chiama calls it by reflection.
                   ' Reloading the list must then show the extracted folder as an article.
                   Chiama(f, "AcquisisciAggiornamenti", Alb)
                   Chiama(f, "CaricaListaArticoli")
                   Assert.Contains("hopper da spedire", f.ElencoArticoli.Items.Cast(Of String))
               End Sub)
        Assert.True(File.Exists(Path.Combine(Origine, "hopper_da_spedire.u19")))
        ' Acquisition consumes the package: the .Alb no longer exists afterwards.
        Assert.False(File.Exists(Alb))
        ' Un pacchetto hopper con configurazione sostituisce le altre cartelle hopper
        Assert.False(Directory.Exists(Vecchio))
    End Sub

    <Fact>
    Public Sub InstallatoSottoUnaCartellaHopperTieneLeAltreSchede()
        ' Il programma, copiato in una cartella il cui nome contiene "hopper", accanto a una scheda
        ' che non è un hopper
        Avvia()
        ' The build output that is copied to make a standalone installation.
        Dim Eseguibile As String = Path.Combine(Radice, "src", "bin", "Debug", "net48")
        Dim Installazione As String = Path.Combine(CartellaTest, "hopper installazione")
        If Directory.Exists(Installazione) Then Directory.Delete(Installazione, True)
        ' A non-hopper board folder holding a one-record firmware; it must survive the hopper
        ' replacement.
        Directory.CreateDirectory(Path.Combine(Installazione, "scheda altra"))
        File.WriteAllLines(Path.Combine(Installazione, "scheda altra", "altra.u19"), Firmware(1))
        ' Copies only .exe, .dll and .config files. Like is applied to full paths, where the
        ' leading * also covers the directory part.
        For Each Nome As String In Directory.GetFiles(Eseguibile).Where(Function(n) n Like "*.exe" Or n Like "*.dll" Or n Like "*.config")
            File.Copy(Nome, Path.Combine(Installazione, Path.GetFileName(Nome)))
        Next
        ' The package produced here lands on the desktop as "hopper nuovo.Alb", which the launched
        ' program is then told to select.
        CartellaDaScegliere = CreaPacchetto("hopper nuovo", True, "configurazione delle programmazioni.txt", "HOPPER-03=hopper_nuovo.u19")
        RisposteMessaggi.Enqueue("Yes")
        Esegui(Sub(f)
                   f.ProduciAggiornamenti.PerformClick()
                   ' The test form is hidden so finestra.py's window actions reach only the
                   ' launched process.
                   f.Visible = False
               End Sub)
        Dim Finestra As String = """" & Path.Combine(Radice, "tests", "finestra.py") & """ "
        ' Runs a separate copy under mono with the installation as working directory, so it treats
        ' that folder as its own.
        Dim Programma As Process = Process.Start(New ProcessStartInfo("mono", "AggiornamentoSchede.exe") With {.WorkingDirectory = Installazione, .UseShellExecute = False})
        Try
            ' "Sì" alla domanda iniziale, il pacchetto dalla scrivania, "No" ad altri pacchetti
            Comando("/usr/bin/python3", Finestra & "si")
            Comando("/usr/bin/python3", Finestra & "scrivi Selezionare ""hopper nuovo.Alb""")
            Comando("/usr/bin/python3", Finestra & "no")
            Comando("/usr/bin/python3", Finestra & "chiudi ""Aggiornamento schede""")
            Assert.True(Programma.WaitForExit(20000))
            Assert.True(File.Exists(Path.Combine(Installazione, "hopper nuovo", "hopper_nuovo.u19")))
            ' The sibling board folder must still exist: "hopper" in the installation folder's
            ' name must not make other folders count as hopper folders.
            Assert.True(File.Exists(Path.Combine(Installazione, "scheda altra", "altra.u19")))
        Finally
            ' Kills a program that did not exit and shows the test form again, so later tests can
            ' still use Esegui.
            If Not Programma.HasExited Then Programma.Kill()
            Esegui(Sub(f) f.Visible = True)
            Directory.Delete(Installazione, True)
        End Try
    End Sub

    <Fact>
    Public Sub SceltaArticoloAttivaLaScansioneAutomatica()
        CreaPacchetto("hopper con elenco", True, "configurazione delle programmazioni.txt", "HOPPER-03=x.u19")
        CreaPacchetto("hopper senza elenco", True)
        Esegui(Sub(f)
                   Chiama(f, "CaricaListaArticoli")
                   ' Setting SelectedItem raises the selection handler as a click would.
                   f.ElencoArticoli.SelectedItem = "hopper con elenco"
                   Assert.True(f.CheckBoxScansioneAutomatica.Checked)
                   ' With the configuration file the form widens to 1075; without it, it returns
                   ' to 795 and automatic scanning is switched off.
                   Assert.Equal(1075, f.Width)
                   f.ElencoArticoli.SelectedItem = "hopper senza elenco"
                   Assert.False(f.CheckBoxScansioneAutomatica.Checked)
                   Assert.Equal(795, f.Width)
               End Sub)
    End Sub

    <Fact>
    Public Sub TerminaleEdEcoLocale()
        Esegui(Sub(f)
                   ' ScriviNelTerminal prefixes the line with Counter, so 4 and " > 00" give "4 >
                   ' 00".
                   f.Counter = 4
                   f.ScriviNelTerminal(0, " > 00")
                   Assert.Equal("4 > 00", f.Terminal.Items(f.Terminal.Items.Count - 1))
                   ' OnMouseDoubleClick is protected, so reflection raises a double click on the
                   ' terminal. The handler must empty the list and reset Counter.
                   GetType(Control).GetMethod("OnMouseDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f.Terminal, {New MouseEventArgs(MouseButtons.Left, 2, 5, 5, 0)})
                   Assert.Equal(0, f.Terminal.Items.Count)
                   Assert.Equal(0, f.Counter)
                   ' Save, reset to defaults, then reload: this proves the False value came back
                   ' through the file rather than from memory.
                   f.CheckBoxLocalEcho.Checked = False
                   Assert.Equal(Color.Blue, f.CheckBoxLocalEcho.ForeColor)
                   f.SaveFileConfig()
                   f.prmConfig.SetDefault()
                   f.LeggiFileConfig()
                   Assert.False(f.prmConfig.flagSerialeConEcho)
                   f.CheckBoxLocalEcho.Checked = True
                   Assert.Equal(Color.Black, f.CheckBoxLocalEcho.ForeColor)
                   ' Restores echo on and saves, leaving the configuration as other tests expect
                   ' it.
                   f.SaveFileConfig()
               End Sub)
    End Sub

    <Fact>
    Public Sub AvvioEChiusuraTrasmettonoGliImei_LaChiusuraSalvaLaConfigurazione()
        Avvia()
        Dim Eseguibile As String = Path.Combine(Radice, "src", "bin", "Debug", "net48")
        Dim Configurazione As String = Path.Combine(Eseguibile, "Configurazione.txt")
        ' Deleting the configuration first means its presence at the end proves that closing wrote
        ' it.
        File.Delete(Configurazione)
        Directory.CreateDirectory(Path.Combine(Eseguibile, "Imei"))
        ' An IMEI csv left waiting before startup, which the program must upload when it starts.
        File.WriteAllText(Path.Combine(Eseguibile, "Imei", "Imei_avvio.csv"), "123456789012345;16/12/2026 09:00:00")
        ' La finestra del programma dei test si nasconde: sullo schermo resta solo quella avviata qui
        Esegui(Sub(f) f.Visible = False)
        Dim Programma As Process = Process.Start(New ProcessStartInfo("mono", "AggiornamentoSchede.exe") With {.WorkingDirectory = Eseguibile, .UseShellExecute = False})
        Try
            ' "No" alla domanda iniziale
            Assert.Equal("", Comando("/usr/bin/python3", """" & Path.Combine(Radice, "tests", "finestra.py") & """ no"))
            ' All'avvio parte l'upload dei file IMEI rimasti
            Dim Limite As Date = Now.AddSeconds(20)
            ' Polls every 200 ms for up to 20 s until the .txt appears beside the csv.
            Do Until File.Exists(Path.Combine(Eseguibile, "Imei", "Imei_avvio.txt")) Or Now > Limite
                Threading.Thread.Sleep(200)
            Loop
            ' ftp-ricevuti is the folder given to condivisione.sh in Avvia, so uploaded files land
            ' there.
            Assert.True(File.Exists(Path.Combine(CartellaTest, "ftp-ricevuti", "Imei_avvio.csv")))
            Assert.True(File.Exists(Path.Combine(Eseguibile, "Imei", "Imei_avvio.txt")))
            Dim Csv As String = Path.Combine(Eseguibile, "Imei", "Imei_chiusura.csv")
            ' A csv written while the program runs must be uploaded at closing and then removed.
            File.WriteAllText(Csv, "123456789012345;16/12/2026 10:00:00")
            Comando("/usr/bin/python3", """" & Path.Combine(Radice, "tests", "finestra.py") & """ chiudi ""Aggiornamento schede""")
            Assert.True(Programma.WaitForExit(20000))
            Assert.Equal(0, Programma.ExitCode)
            ' The configuration was deleted at the start, so this line proves that closing saved
            ' it.
            Assert.Contains("flagSerialeConEcho=True", File.ReadAllText(Configurazione))
            Assert.True(File.Exists(Path.Combine(CartellaTest, "ftp-ricevuti", "Imei_chiusura.csv")))
            Assert.False(File.Exists(Csv))
        Finally
            If Not Programma.HasExited Then Programma.Kill()
            Esegui(Sub(f) f.Visible = True)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the command without a shell and reads all of stdout before waiting, so a full output
    ''' pipe cannot stop the child from exiting. Returns the trimmed output.
    ''' </summary>
    Private Function Comando(ByVal Nome As String, ByVal Argomenti As String) As String
        Dim p As Process = Process.Start(New ProcessStartInfo(Nome, Argomenti) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim Uscita As String = p.StandardOutput.ReadToEnd
        p.WaitForExit()
        Return Uscita.Trim
    End Function

End Class
