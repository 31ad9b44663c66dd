''' <summary>
''' Starts the program and, before the question about downloaded updates is answered, checks the
''' main form: its title, the scheda avvio article, sixteen COM ports with COM1 selected, and an
''' existing log file.
''' </summary>
Public Class AvvioTest

    <Fact>
    Public Sub AvvioApreLaFinestraEFiniscePrimaDellaDomanda()
        Avvia()
        Assert.Contains("Hai scaricato degli aggiornamenti da acquisire?", MessaggiVisti)
        Esegui(Sub(f)
                   Assert.StartsWith("Aggiornamento schede e hopper Bratevia v", f.Text)
                   Assert.Contains("scheda avvio", f.ElencoArticoli.Items.Cast(Of String))
                   Assert.Equal(16, f.ComboBoxCom.Items.Count)
                   Assert.Equal("COM1", f.ComboBoxCom.Text)
                   Assert.True(File.Exists(Global.AggiornamentoSchede.Log.NomeFileLog()))
               End Sub)
    End Sub

End Class
