<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Aiuto dei test: avvia il programma come il suo eseguibile (My.Application.Run) su un thread
''' dell'interfaccia, risponde alle finestre modali ed esegue il codice dei test su quel thread.
''' Mette sulla linea COM1 lo stand-in delle schede con il file di schede chiesto.
''' </summary>
Public Module Programma

    Public Istanza As Global.AggiornamentoSchede.Form1
    ' Bottoni da premere, in ordine, nei prossimi messaggi; senza risposta: "No", se c'è, o "OK"
    Public RisposteMessaggi As New Queue(Of String)
    Public MessaggiVisti As New List(Of String)
    ' Cartella da scegliere nella finestra "Sfoglia per cartelle"
    Public CartellaDaScegliere As String
    ' Indirizzo da scegliere quando il programma mostra l'elenco degli indirizzi
    Public IndirizzoDaScegliere As String = ""
    ' La cartella del programma (quella del suo eseguibile: qui l'host dei test) e quella dei test
    Public ReadOnly Cartella As String = Path.GetDirectoryName(Application.ExecutablePath)
    Public ReadOnly CartellaTest As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly Radice As String = Path.GetFullPath(Path.Combine(CartellaTest, "..", "..", "..", "..", ".."))
    Private ReadOnly CartelleCreate As New List(Of String)

    Private ThreadUI As Threading.Thread
    Private ReadOnly Pronto As New Threading.ManualResetEvent(False)
    Private Linea As Process
    Private FileLinea As String

    Public Sub Avvia()
        If ThreadUI IsNot Nothing Then Exit Sub
        ' A fine test si tolgono le cartelle create accanto all'eseguibile e si fermano gli stand-in
        AddHandler AppDomain.CurrentDomain.DomainUnload,
            Sub()
                CartelleCreate.ForEach(Sub(c) If Directory.Exists(c) Then Directory.Delete(c, True))
                File.Delete(Path.Combine(Cartella, "Configurazione.txt"))
                If Linea IsNot Nothing AndAlso Not Linea.HasExited Then Linea.Kill()
                Process.Start("bash", "-c ""kill $(cat '" & Path.Combine(Radice, "stubs", "ftp.pid") & "')""").WaitForExit()
            End Sub
        Dim Ftp As Process = Process.Start(New ProcessStartInfo("bash", """" & Path.Combine(Radice, "stubs", "condivisione.sh") & """ """ & Path.Combine(CartellaTest, "ftp-ricevuti") & """") With {.UseShellExecute = False})
        Ftp.WaitForExit()
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory))
        CartelleCreate.Add(Path.Combine(Cartella, "Imei"))
        CreaPacchetto("scheda avvio", True)
        ThreadUI = New Threading.Thread(
            Sub()
                Dim Risponditore As New Windows.Forms.Timer With {.Interval = 100}
                AddHandler Risponditore.Tick, AddressOf Rispondi
                Risponditore.Start()
                Global.AggiornamentoSchede.My.MyProject.Application.Run(New String() {})
            End Sub)
        ThreadUI.SetApartmentState(Threading.ApartmentState.STA)
        ThreadUI.IsBackground = True
        ThreadUI.Start()
        If Not Pronto.WaitOne(60000) Then Throw New TimeoutException("Form1 non si è aperta")
    End Sub

    Private Sub Rispondi(sender As Object, e As EventArgs)
        If Istanza IsNot Nothing AndAlso Istanza.ListAddress.Visible AndAlso Istanza.ListAddress.SelectedIndex = -1 Then
            Istanza.ListAddress.SelectedItem = IndirizzoDaScegliere
        End If
        For Each Finestra As Form In Application.OpenForms.Cast(Of Form).ToList
            If TypeOf Finestra Is Global.AggiornamentoSchede.Form1 Then
                If Istanza Is Nothing Then
                    Istanza = Finestra
                    AddHandler Finestra.Shown, Sub() Pronto.Set()
                End If
            ElseIf TypeOf Finestra Is Global.AggiornamentoSchede.FormSelezionaIndirizzi Then
                Premi(Finestra, "OK")
            ElseIf Finestra.Text = "Browse For Folder" Then
                Istanza.FolderBrowserDialog1.SelectedPath = CartellaDaScegliere
                Premi(Finestra, "OK")
            ElseIf Finestra.GetType.Name = "MessageBoxForm" Then
                MessaggiVisti.Add(CStr(Finestra.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Finestra)))
                Dim Bottone As String = If(RisposteMessaggi.Count > 0, RisposteMessaggi.Dequeue, "No")
                If Not Premi(Finestra, Bottone) Then Premi(Finestra, "OK")
            End If
        Next
    End Sub

    Private Function Premi(ByVal Finestra As Form, ByVal Testo As String) As Boolean
        For Each Bottone As Button In Finestra.Controls.OfType(Of Button)
            If Bottone.Text = Testo Then
                Bottone.PerformClick()
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Esegue Azione sul thread dell'interfaccia, dove gira il programma.
    ''' </summary>
    Public Function Esegui(Of T)(ByVal Azione As Func(Of Global.AggiornamentoSchede.Form1, T)) As T
        Avvia()
        Return CType(Istanza.Invoke(Function() Azione(Istanza)), T)
    End Function

    Public Sub Esegui(ByVal Azione As Action(Of Global.AggiornamentoSchede.Form1))
        Esegui(Function(f)
                   Azione(f)
                   Return True
               End Function)
    End Sub

    ''' <summary>
    ''' Chiamata a un membro privato del programma, come lo chiama il programma stesso.
    ''' </summary>
    Public Function Chiama(ByVal f As Global.AggiornamentoSchede.Form1, ByVal Nome As String, ParamArray Argomenti() As Object) As Object
        Return GetType(Global.AggiornamentoSchede.Form1).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).Invoke(f, Argomenti)
    End Function

    Public Function Campo(ByVal f As Global.AggiornamentoSchede.Form1, ByVal Nome As String) As FieldInfo
        Return GetType(Global.AggiornamentoSchede.Form1).GetField(Nome, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance)
    End Function

    ''' <summary>
    ''' Lo stand-in delle schede su COM1 (nella cartella di lavoro) con il file di schede dato, e la
    ''' porta aperta dal programma come con "Apri porta seriale".
    ''' </summary>
    Public Sub LineaConSchede(ByVal FileSchede As String)
        Avvia()
        If FileLinea <> FileSchede OrElse Linea.HasExited Then AvviaStandIn(FileSchede)
        Esegui(Sub(f)
                   If f.SerialPort1.IsOpen Then Exit Sub
                   f.ComboBoxCom.SelectedItem = "COM1"
                   f.ConfermaSeriale1.PerformClick()
               End Sub)
    End Sub

    Private Sub AvviaStandIn(ByVal FileSchede As String)
        Esegui(Sub(f) If f.SerialPort1.IsOpen Then f.SerialPort1.Close())
        If Linea IsNot Nothing AndAlso Not Linea.HasExited Then Linea.Kill()
        Dim Com1 As String = Path.Combine(Environment.CurrentDirectory, "COM1")
        File.Delete(Com1)
        Linea = Process.Start(New ProcessStartInfo("socat", "pty,raw,echo=0,link=COM1 ""SYSTEM:exec mono '" & Path.Combine(CartellaTest, "SchedeCcTalk.exe") & "' '" & Path.Combine(CartellaTest, FileSchede) & "' 2>>'" & Path.Combine(CartellaTest, "schede.log") & "'""") With {.UseShellExecute = False})
        FileLinea = FileSchede
        Do Until File.Exists(Com1)
            Threading.Thread.Sleep(100)
        Loop
        Threading.Thread.Sleep(1500)
    End Sub

    ''' <summary>
    ''' Una cartella di pacchetto accanto all'eseguibile: un firmware .u19 di S-record validi ed
    ''' eventuali altri file (nome, contenuto).
    ''' </summary>
    Public Function CreaPacchetto(ByVal Nome As String, ByVal ConFirmware As Boolean, ParamArray Files() As String) As String
        Dim Percorso As String = Path.Combine(Cartella, Nome)
        If Directory.Exists(Percorso) Then Directory.Delete(Percorso, True)
        Directory.CreateDirectory(Percorso)
        CartelleCreate.Add(Percorso)
        If ConFirmware Then File.WriteAllLines(Path.Combine(Percorso, Nome.Replace(" ", "_") & ".u19"), Firmware(8))
        For i As Integer = 0 To Files.Length - 1 Step 2
            File.WriteAllText(Path.Combine(Percorso, Files(i)), Files(i + 1))
        Next
        Return Percorso
    End Function

    Public Function SRecord(ByVal Indirizzo As Integer, ByVal Dati() As Byte) As String
        Dim Byts As New List(Of Byte) From {CByte(Dati.Length + 3), CByte(Indirizzo >> 8), CByte(Indirizzo And 255)}
        Byts.AddRange(Dati)
        Return "S1" & String.Concat(Byts.Select(Function(b) b.ToString("X2"))) & CByte(255 - Byts.Sum(Function(b) CInt(b)) Mod 256).ToString("X2")
    End Function

    Public Function Firmware(ByVal Righe As Integer) As String()
        Return Enumerable.Range(0, Righe).Select(Function(i) SRecord(i * 16, Enumerable.Range(i, 16).Select(Function(b) CByte(b)).ToArray)).ToArray
    End Function

    ''' <summary>
    ''' Sceglie l'articolo nella lista, come un clic, e preme START.
    ''' </summary>
    Public Sub Start(ByVal f As Global.AggiornamentoSchede.Form1, ByVal Articolo As String, Optional ByVal Automatica As Boolean? = Nothing)
        Chiama(f, "CaricaListaArticoli")
        f.ElencoArticoli.SelectedItem = Articolo
        If Automatica.HasValue Then f.CheckBoxScansioneAutomatica.Checked = Automatica.Value
        f.Terminal.Items.Clear()
        f.StartUpgrade.PerformClick()
    End Sub

End Module
