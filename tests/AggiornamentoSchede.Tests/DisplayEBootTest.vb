''' <summary>
''' Il display CMT ARM senza eco (stubs/schede-cmt.txt) e il dispositivo rimasto nel bootloader
''' (stubs/schede-boot.txt), senza scheda in linea.
''' </summary>
Public Class DisplayEBootTest

    <Fact>
    Public Sub AggiornaIlDisplayCmtArm()
        ' CreaPacchetto takes an article name, a flag, and then pairs of file name and content;
        ' here the settings point the logo at a 200-byte logo.bmp and the images at the immagini
        ' folder filled below.
        Dim Cartella As String = CreaPacchetto("CMT display", True, "Impostazioni.txt",
                                               "filtro_check_code=CMT-ARM_H7" & vbCrLf & "file_logo=logo.bmp" & vbCrLf & "path_immagini=immagini",
                                               "logo.bmp", New String("L"c, 200))
        Directory.CreateDirectory(Path.Combine(Cartella, "immagini"))
        File.WriteAllText(Path.Combine(Cartella, "immagini", "1.bmp"), New String("I"c, 150))
        LineaConSchede("schede-cmt.txt")
        Esegui(Sub(f)
                   Start(f, "CMT display")
                   Assert.StartsWith("Procedure completed: Ok!", f.Status.Text)
                   Assert.Contains("Ok: LOGO uploaded!", f.Status.Text)
                   Assert.Contains("Ok: images uploaded!", f.Status.Text)
                   Assert.Contains("Fine aggiornamento", f.Status.Text)
                   ' The CMT board answers without echo, and the run leaves local echo off; the
                   ' box is then enabled again for tests that check or uncheck it on the same
                   ' form.
                   Assert.False(f.CheckBoxLocalEcho.Checked)
                   f.CheckBoxLocalEcho.Enabled = True
               End Sub)
    End Sub

    <Fact>
    Public Sub SchedaCheNonRispondeNonAggiornaIlDispositivoNelBootloader()
        CreaPacchetto("scheda assente", True)
        LineaConSchede("schede-boot.txt")
        Esegui(Sub(f)
                   f.CheckBoxLocalEcho.Checked = True
                   Start(f, "scheda assente")
                   ' Nessuna scheda risponde a FA: il firmware non parte verso nessuno
                   Assert.DoesNotContain(f.Terminal.Items.Cast(Of String), Function(r) r Like "* > 26")
                   Assert.DoesNotContain("Fine aggiornamento", f.Status.Text)
               End Sub)
    End Sub

    <Fact>
    Public Sub RecuperaIlDispositivoNelBootloader()
        CreaPacchetto("hopper recupero", False, "Impostazioni.txt", "SlaveAddress=0304",
                      "configurazione delle programmazioni.txt", "HPBOOT-01=boot.u19" & vbCrLf & "HOPPER-03=boot.u19",
                      "boot.u19", String.Join(vbCrLf, Firmware(2)))
        LineaConSchede("schede-boot.txt")
        Esegui(Sub(f)
                   f.CheckBoxLocalEcho.Checked = True
                   Start(f, "hopper recupero")
                   ' Il dispositivo risponde "V" con la sua identificazione ed è aggiornato a 00, poi
                   ' START riparte e aggiorna lo slave 03
                   Dim Righe = f.Terminal.Items.Cast(Of String)
                   ' A board in boot answers "V" with its board code padded to nine ASCII
                   ' characters, and this pattern matches those nine bytes in hex.
                   Assert.Contains(Righe, Function(r) r Like "* < 4850424F4F542D3031*")
                   ' The packet is destination 00, one data byte, source 01, header FF and data
                   ' 06, the command that puts a board into boot; its checksum is F9, because
                   ' 00+01+01+FF+06 = 107h.
                   Assert.Contains(Righe, Function(r) r Like "* > 000101FF06*")
                   Assert.Contains(Righe, Function(r) r Like "* > 030101FF06*")
                   Assert.StartsWith("Termine aggiornamenti automatici!", f.Status.Text)
                   ' The settings name 0304, yet only 03 is listed, so address 04 adds no entry on
                   ' this line.
                   Assert.Equal({"03 = 1.1.0", "03 = HOPPER-03 ccTalk chiaro"}, f.ListBoxElencoSlave.Items.Cast(Of String).ToArray)
               End Sub)
    End Sub

End Class
