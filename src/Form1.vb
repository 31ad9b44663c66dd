' Imports and produces password-protected zip update packages with the .Alb extension, opens a
' serial port, and builds checksummed byte frames for the boards. On load it logs the version,
' reads the configuration into prmConfig, lists COM ports, asks the user which downloaded packages
' to acquire, and then loads the article list. If a marker file on a network share is present, it
' shows extra buttons, reads FTP settings, and calls TrasferisciimeiFtp. Fields such as
' PercorsoEXE, PercorsoDesktop, prmConfig and ccTalkTx are set here and read by other methods.
' Helpers split paths, count milliseconds since midnight for waits, and convert between hex,
' binary and decimal.
Imports System.IO
Imports System.Threading

Imports System.IO.Ports

Imports Ionic.Zip

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Cleared by ConfermaSeriale1_Click each time the ports are reopened.
    ''' </summary>
    Public flag_ho_ricevuto_eco_tx_almeno_una_volta As Boolean


    ''' <summary>
    ''' True only when the marker file checked in Form1_Load exists; it gates the extra buttons, the
    ''' FTP settings read and the first IMEI transfer.
    ''' </summary>
    Private PermessiBratevia As Boolean
    ''' <summary>
    ''' These three are filled from Key=value lines by EstraiDati and stay Nothing if the settings
    ''' file cannot be read.
    ''' </summary>
    Private UsernameFTP As String
    Private PasswordFTP As String
    Private Server As String
    ''' <summary>
    ''' Full path of the IMEI CSV, built by NominaFileImeiFTP before any call to TrasferisciimeiFtp.
    ''' </summary>
    Public NomeFileImeiFTP As String

    Public SelezioneAutomatica As Boolean

    Public AggiornamentiDaProdurre As String
    ''' <summary>
    ''' Holds the path of the selected package only during ChiediAggiornamenti, which resets it to
    ''' "" afterwards.
    ''' </summary>
    Public AggiornamentiDaRegistrare As String
    Public porta As String

    Public PercorsoDesktop As String
    ''' <summary>
    ''' After Form1_Load this is the executable's folder with its trailing separator kept;
    ''' AcquisisciAggiornamenti scans its subfolders.
    ''' </summary>
    Public PercorsoEXE As String

    Public PacchettoInviato As Boolean
    Public RxCompleta As Boolean
    Public Counter As Long

    ''' <summary>
    ''' Frame bytes to send; AddChkSum appends one checksum byte to whatever is already here.
    ''' </summary>
    Public ccTalkTx() As Byte

    Public TipoTestHW As Byte
    Public ByteSerial2Parallel() As Byte
    Public ByteParallel2Serial() As Byte

    ''' <summary>
    ''' Filled by LeggiFileConfig; this form reads flagSerialeConEcho, flagSuperUser and com_number
    ''' from it.
    ''' </summary>
    Public prmConfig As tFileConfig

    ''' <summary>
    ''' AlimentaChange shows its prompt only while this is True.
    ''' </summary>
    Private flagMostraMessaggio As Boolean

    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents SerialPort1 As System.IO.Ports.SerialPort
    Friend WithEvents TimerTestHw As System.Windows.Forms.Timer
    Friend WithEvents CheckCTS As System.Windows.Forms.Timer
    Friend WithEvents Terminal As System.Windows.Forms.ListBox
    Friend WithEvents Status As System.Windows.Forms.TextBox
    Friend WithEvents ElencoArticoli As System.Windows.Forms.ListBox
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents ProduciAggiornamenti As System.Windows.Forms.Button
    Friend WithEvents ListBoxElencoSlave As System.Windows.Forms.ListBox
    Friend WithEvents CheckBoxScansioneAutomatica As System.Windows.Forms.CheckBox
    Friend WithEvents LeggiImei As System.Windows.Forms.Button
    Friend WithEvents ImeiFTP As System.Windows.Forms.Button
    Friend WithEvents SerialPort2 As System.IO.Ports.SerialPort
    Friend WithEvents ButtonDebug As System.Windows.Forms.Button
    Friend WithEvents CheckBoxLocalEcho As System.Windows.Forms.CheckBox
    Friend WithEvents ComboBoxCom As System.Windows.Forms.ComboBox

    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Me.Text = "Aggiornamento schede e hopper Bratevia v" & Application.ProductVersion
        Log.Msg("--------------------- ", True)
        Log.Msg("Aggiornamento schede e hopper Bratevia v" & Application.ProductVersion, True)
        Log.Msg("--------------------- ", True)

        TipoTestHW = 0

        RxCompleta = False
        PacchettoInviato = False

        ' Turns off the WinForms cross-thread check, so controls can be written from threads other
        ' than the UI thread without the exception the check would raise.
        CheckForIllegalCrossThreadCalls = False

        ReDim ByteSerial2Parallel(0)
        ByteSerial2Parallel(0) = 0
        ReDim ByteParallel2Serial(0)
        ByteParallel2Serial(0) = 0

        PercorsoDesktop = My.Computer.FileSystem.SpecialDirectories.Desktop
        PercorsoEXE = Application.ExecutablePath
        ' Trims the executable path one character at a time until it ends in \ or /, e.g.
        ' "C:\App\tool.exe" becomes "C:\App\".
        Do
            If Mid(PercorsoEXE, PercorsoEXE.Length, 1) Like "[\/]" Then Exit Do
            PercorsoEXE = Mid(PercorsoEXE, 1, PercorsoEXE.Length - 1)
        Loop

        ' Shows and paints the window before the modal prompts that ChiediAggiornamenti opens.
        Visible = True
        Application.DoEvents()
        Me.Focus()

        CheckCTS.Enabled = True

        LeggiFileConfig()
        If prmConfig.flagSerialeConEcho Then
            CheckBoxLocalEcho.Checked = True
        Else
            CheckBoxLocalEcho.Checked = False
        End If

        ' The checkbox is drawn in blue whenever local echo is off.
        If CheckBoxLocalEcho.Checked = False Then
            CheckBoxLocalEcho.ForeColor = Color.Blue
        Else
            CheckBoxLocalEcho.ForeColor = Color.Black
        End If

        CreaListaPorteCom()

        ' Packages are extracted before the article list is loaded.
        ChiediAggiornamenti()
        CaricaListaArticoli()

        PermessiBratevia = False

        Try
            ' If the share is unreachable, the exception is swallowed and PermessiBratevia stays
            ' False; when the file exists, a "0" is saved under a settings key named after the
            ' executable file.
            If File.Exists("\\server\collaudosoftware\DATI_RW\collaudosap\sono_in_bratevia.txt") Then
                PermessiBratevia = True
                SaveSetting(EstraiFile(Application.ExecutablePath), "impostazioniGSM", "RipristinoCodiceUtente", "0")
            End If
        Catch ex As Exception
        End Try

        ' Must run before TrasferisciimeiFtp so the CSV name and its Imei folder exist.
        NominaFileImeiFTP()

        If prmConfig.flagSuperUser Then ProduciAggiornamenti.Visible = True
        If PermessiBratevia Then
            ProduciAggiornamenti.Visible = True
            LeggiImei.Visible = True
            ImeiFTP.Visible = True

            Dim Riga As String = ""
            ' Each line is matched by its key prefix and the text after "=" is kept; unknown lines
            ' are ignored.
            Dim Fnum As Integer = FreeFile()
            Try
                FileOpen(Fnum, "\\server\Produzione Change\4 AAA Hardware 0.0 Freescale\Impostazioni upload Imei.txt", OpenMode.Input)
                Do Until EOF(Fnum)
                    Riga = LineInput(Fnum)
                    If Riga Like "UsernameFTP=*" Then
                        UsernameFTP = EstraiDati(Riga)
                    ElseIf Riga Like "PasswordFTP=*" Then
                        PasswordFTP = EstraiDati(Riga)
                    ElseIf Riga Like "Server=*" Then
                        Server = EstraiDati(Riga)
                    End If
                Loop
                FileClose(Fnum)
            Catch ex As Exception
            End Try

            Try
                ' Closes the file again in case an exception skipped the first FileClose; any
                ' error from this second close is ignored.
                FileClose(Fnum)
            Catch ex As Exception
            End Try

            TrasferisciimeiFtp()
        End If

        ' Syncs the flag with the checkbox state set in the designer, since CheckedChanged only
        ' fires on a change.
        If CheckBoxScansioneAutomatica.Checked = True Then SelezioneAutomatica = True

        If Debugger.IsAttached Then
            ButtonDebug.Visible = True
        Else
            ButtonDebug.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Zero-pads hour and minute, so at 9:05 on machine PC1 the name is "&lt;exe
    ''' folder&gt;\Imei\Imei_09_05_PC1.csv"; runs started in the same minute on the same machine
    ''' share one name.
    ''' </summary>
    Private Sub NominaFileImeiFTP()
        Dim ACESSO As Date = Now()
        Dim ora As String = ACESSO.Hour
        Dim minuti As String = ACESSO.Minute

        If ora.Length = 1 Then ora = "0" & ora
        If minuti.Length = 1 Then minuti = "0" & minuti

        NomeFileImeiFTP = EstraiPercorso(Application.ExecutablePath) & "\Imei"
        ' The Imei folder is created first so the CSV can later be written into it.
        If Not FileIO.FileSystem.DirectoryExists(NomeFileImeiFTP) Then FileIO.FileSystem.CreateDirectory(NomeFileImeiFTP)
        NomeFileImeiFTP = EstraiPercorso(Application.ExecutablePath) & "\Imei\Imei_" & ora & "_" & minuti & "_" & Environment.MachineName & ".csv"
    End Sub

    ''' <summary>
    ''' Turns automatic scanning on when the article's folder contains the programming configuration
    ''' file and off when it does not; a missing folder leaves the checkbox unchanged.
    ''' </summary>
    Private Sub ElencoArticoli_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles ElencoArticoli.SelectedIndexChanged
        If ElencoArticoli.SelectedIndex <> -1 Then
            Dim PercExe As String = Application.StartupPath & "\" & ElencoArticoli.SelectedItem.ToString

            If My.Computer.FileSystem.DirectoryExists(PercExe) Then
                If My.Computer.FileSystem.FileExists(PercExe & "\configurazione delle programmazioni.txt") Then
                    CheckBoxScansioneAutomatica.Checked = True
                Else
                    CheckBoxScansioneAutomatica.Checked = False
                End If
            End If
        End If

        ' Runs even when nothing is selected, so every selection change leaves SerialPort2 closed.
        If SerialPort2.IsOpen = True Then SerialPort2.Close()
    End Sub

    ''' <summary>
    ''' Widens the form to 1075 to show the slave list while scanning is on; turning it off clears
    ''' that list and narrows the form to 795.
    ''' </summary>
    Private Sub CheckBoxScansioneAutomatica_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles CheckBoxScansioneAutomatica.CheckedChanged
        SelezioneAutomatica = CheckBoxScansioneAutomatica.Checked
        If SelezioneAutomatica = False Then
            ListBoxElencoSlave.Items.Clear()
            ListBoxElencoSlave.BackColor = Color.White
            Me.Width = 795
        Else
            Me.Width = 1075
        End If
    End Sub

    ''' <summary>
    ''' Repeats choose-and-extract until the user says No or cancels the file dialog, which returns
    ''' "" and ends the loop.
    ''' </summary>
    Private Sub ChiediAggiornamenti()
        Visible = True

        If MsgBoxResult.No = MsgBox("Hai scaricato degli aggiornamenti da acquisire?",
            MsgBoxStyle.YesNo) Then
            AggiornamentiDaRegistrare = ""
            Exit Sub
        End If

        Do
            ScegliFile("Alb", AggiornamentiDaRegistrare)
            If AggiornamentiDaRegistrare = "" Then Exit Sub

            AcquisisciAggiornamenti(AggiornamentiDaRegistrare)
            If MsgBoxResult.Yes <> MsgBox("Hai altri aggiornamenti da acquisire?",
                MsgBoxStyle.YesNo) Then Exit Do
            AggiornamentiDaRegistrare = ""
        Loop
        AggiornamentiDaRegistrare = ""
    End Sub

    ''' <summary>
    ''' Clearing FileName first makes a cancelled dialog hand back "" instead of the previous
    ''' choice; with "Alb" the filter reads "File (*.Alb)|*.Alb|Tutti i file (*.*)|*.*".
    ''' </summary>
    Private Sub ScegliFile(ByVal MyExtension As String, ByRef Destinazione As String)

        OpenFileDialog1.FileName = ""
        OpenFileDialog1.Title = "Selezionare il pacchetto di aggiornamento già scaricato"
        OpenFileDialog1.InitialDirectory = PercorsoDesktop
        OpenFileDialog1.Filter = "File (*." & MyExtension & ")|*." & MyExtension & "|Tutti i file (*.*)|*.*"

        OpenFileDialog1.ShowDialog()
        Destinazione = OpenFileDialog1.FileName

    End Sub

    Private Sub AcquisisciAggiornamenti(ByVal MyFileZip As String)
        Dim Cartella As String = EstraiFile(MyFileZip)
        ' Drops the last four characters (the extension), so "D:\dl\HopperX.Alb" extracts into
        ' "<startup>\HopperX".
        Cartella = Mid(Cartella, 1, Cartella.Length - 4)
        Cartella = Path.Combine(Application.StartupPath, Cartella)
        Try
            ' Removes any earlier copy so files missing from the new package do not survive; a
            ' missing folder raises an error that is ignored.
            My.Computer.FileSystem.DeleteDirectory(Cartella, FileIO.DeleteDirectoryOption.DeleteAllContents)
        Catch ex As Exception
        End Try

        Using zip As ZipFile = ZipFile.Read(MyFileZip)
            Dim e As ZipEntry
            For Each e In zip
                ' Each entry is opened with the same password that ChiediProduzioneAggiornamenti
                ' sets on the archives it builds.
                e.Password = "ZIP_PASSWORD_PLACEHOLDER"
                e.Extract(Cartella, ExtractExistingFileAction.OverwriteSilently)
            Next
        End Using

        Try
            ' The downloaded archive is deleted only when extraction produced the folder.
            If My.Computer.FileSystem.DirectoryExists(Cartella) Then
                Kill(MyFileZip)
            Else
                Exit Sub
            End If
        Catch ex As Exception
        End Try

        ' For a hopper package with a configuration file, other sibling folders whose names
        ' contain "hopper" and that hold a .u19 file are deleted, so only the new one remains.
        If EstraiFile(Cartella).ToLower Like "*hopper*" Then
            If My.Computer.FileSystem.FileExists(Cartella & "\configurazione delle programmazioni.txt") Then
                Try
                    For Each DirCorrente As String In My.Computer.FileSystem.GetDirectories(PercorsoEXE)
                        Dim NomeFileU19 As String = ""
                        Dim NomeCartella As String = ""

                        ' Dir returns the first matching file name or "", so "" means the folder
                        ' has no .u19 file.
                        NomeFileU19 = Dir(DirCorrente & "\" & "*.u19").ToLower
                        If NomeFileU19 <> "" Then
                            NomeCartella = EstraiFile(DirCorrente)

                            ' This empty branch skips the folder that was just extracted.
                            If DirCorrente.ToLower = Cartella.ToLower Then
                            ElseIf NomeCartella.ToLower Like "*hopper*" Then
                                Try
                                    My.Computer.FileSystem.DeleteDirectory(DirCorrente, FileIO.DeleteDirectoryOption.DeleteAllContents)
                                Catch ex As Exception
                                End Try

                            End If
                        Else
                            NomeCartella = ""
                        End If
                    Next
                Catch ex As Exception
                End Try

            Else
                Exit Sub
            End If
        End If
    End Sub


    ''' <summary>
    ''' Zips a chosen folder into "&lt;Desktop&gt;\&lt;folder name&gt;.Alb" at compression level 9
    ''' with the package password; e.g. "C:\App\HopperX" gives "HopperX.Alb" on the Desktop.
    ''' </summary>
    Private Sub ChiediProduzioneAggiornamenti()
        Visible = True

        If MsgBoxResult.No = MsgBox("Vuoi produrre degli aggiornamenti?",
            MsgBoxStyle.YesNo) Then
            AggiornamentiDaProdurre = ""
            Exit Sub
        End If

        Do
            With FolderBrowserDialog1
                .Description = "Seleziona la cartella completa di file upgrade ed eventuale file di configurazione"
                .ShowNewFolderButton = False
                .SelectedPath = Application.StartupPath

                ' Cancelling the folder dialog ends the whole loop with a message.
                If Not .ShowDialog() = DialogResult.OK Then
                    AggiornamentiDaProdurre = ""
                    MessageBox.Show("Cartella da comprimere inesistente")
                    Exit Sub
                End If

                AggiornamentiDaProdurre = .SelectedPath

                If AggiornamentiDaProdurre = "" Then
                    AggiornamentiDaProdurre = ""
                    MessageBox.Show("Cartella da comprimere inesistente")
                    Exit Sub
                End If
            End With

            Dim NomeFile As String = EstraiFile(AggiornamentiDaProdurre)
            Dim PercorsoArchivio As String = PercorsoDesktop & "\" & EstraiFile(AggiornamentiDaProdurre) & ".Alb"

            ' The trailing backslash is added before the folder is handed to AddDirectory.
            AggiornamentiDaProdurre = AggiornamentiDaProdurre & "\"

            Using zip1 As ZipFile = New ZipFile
                zip1.CompressionLevel = 9
                zip1.Password = "ZIP_PASSWORD_PLACEHOLDER"
                zip1.AddDirectory(AggiornamentiDaProdurre)
                zip1.Save(PercorsoArchivio)
            End Using

            If MsgBoxResult.Yes <> MsgBox("Hai altri aggiornamenti da produrre?",
               MsgBoxStyle.YesNo) Then Exit Do
            AggiornamentiDaRegistrare = ""
        Loop
    End Sub

    Private Sub Form1_FormClosed(sender As System.Object, e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        'user ferma il programma
        TrasferisciimeiFtp()

        ' Shutdown continues past any error; the process ends once the main form has closed.
        On Error Resume Next
        TimerTestHw.Enabled = False
        CheckCTS.Enabled = False

        ' On a closed port these calls throw InvalidOperationException, which On Error Resume Next
        ' skips.
        SerialPort1.DiscardInBuffer()
        SerialPort1.DiscardOutBuffer()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Collects characters from the end until a backslash, then cuts that many characters plus one;
    ''' "C:\A\b.txt" gives "C:\A". With no backslash the whole string is returned, and forward
    ''' slashes are not treated as separators.
    ''' </summary>
    Private Function Destinazione(ByVal Percorso As String)
        Dim Ind1 As Integer, Ind2 As Integer

        Destinazione = ""
        For Ind1 = Percorso.Length To 1 Step -1

            'scorro Percorso a ritroso
            If Mid(Percorso, Ind1, 1) = "\" Then
                Ind2 = Destinazione.Length + 1
                Destinazione = Mid(Percorso, 1, Percorso.Length - Ind2)
                Exit For
            End If

            Destinazione = Mid(Percorso, Ind1, 1) & Destinazione
        Next

    End Function

    ''' <summary>
    ''' Returns everything after the first "=", so "UsernameFTP=a=b" gives "a=b"; a line without "="
    ''' gives "".
    ''' </summary>
    Private Function EstraiDati(ByVal Stringa As String)
        Dim Ind As Integer
        Dim IndIniz As Integer = 0
        EstraiDati = ""

        For Ind = 1 To Stringa.Length
            If Mid(Stringa, Ind, 1) = "=" Then
                IndIniz = Ind + 1
                Exit For
            End If
        Next
        If IndIniz > 0 Then
            EstraiDati = Mid(Stringa, IndIniz)
        End If

    End Function

    Function MyTimer() As UInteger
        Dim Tempo As Date

        Tempo = Now()
        ' Milliseconds since local midnight, from 0 to 86,399,999; e.g. 01:02:03.004 gives
        ' 3,723,004.
        MyTimer = CUInt(Tempo.Millisecond + Tempo.Second * 1000 + Tempo.Minute * 60000 + (Tempo.Hour * 60 * 60000))

    End Function

    ''' <summary>
    ''' Millisecondi da Inizio a Fine, due letture di MyTimer, anche a cavallo della mezzanotte.
    ''' </summary>
    Function TempoTrascorso(ByVal Inizio As Long, ByVal Fine As Long) As Long
        ' Adding one day before the Mod keeps the result positive: Inizio 86,399,000 and Fine 500
        ' give 1,500.
        TempoTrascorso = (Fine - Inizio + 86400000) Mod 86400000
    End Function

    ''' <summary>
    ''' Busy-waits while pumping messages until more than t_out ms have passed, so the UI and events
    ''' keep running.
    ''' </summary>
    Sub Aspetta(ByVal t_out As Short)
        Dim T_Attuale As UInteger

        T_Attuale = MyTimer()
        While True
            Application.DoEvents()

            If T_Attuale + t_out < MyTimer() Then Exit While

            ' When MyTimer wraps at midnight, the deadline is moved to the new day: T_Attuale
            ' 86,399,950 and t_out 100 become T_Attuale 0 and t_out 50.
            If MyTimer() < T_Attuale Then
                t_out = CShort(T_Attuale + t_out - 86400000)
                T_Attuale = 0
            End If

        End While

    End Sub

    Private Sub OpenComPort1(ByVal Porta As Short)

        ' The port is closed first because SerialPort rejects a PortName change while it is open.
        If SerialPort1.IsOpen = True Then SerialPort1.Close()

        SerialPort1.PortName = "COM" & CStr(Porta)

        Try

            SerialPort1.WriteTimeout = 50
            SerialPort1.ReadTimeout = 500

            'Inizio ricezione dalla porta seriale quando in buffer ci sono almeno lunghezza bytes

            SerialPort1.BaudRate = 9600 '"9600,n,8,1"
            SerialPort1.StopBits = StopBits.One
            SerialPort1.Parity = Parity.None
            SerialPort1.DataBits = 8


            SerialPort1.Open()
            ' Drops bytes left in the buffer from before the port was opened, then raises RTS.
            SerialPort1.DiscardInBuffer()
            SerialPort1.RtsEnable = True
            Status_Bar(Color.Green, "In uso " & SerialPort1.PortName)

        Catch ex As Exception
            ' The red colour makes Status_Bar beep three times.
            Status_Bar(Color.Red, "Impossibile aprire la COM" & CStr(Porta))


        End Try

    End Sub

    ''' <summary>
    ''' Cuts Testo at its first NUL character (Testo is ByRef, so a caller's variable is changed
    ''' too), puts the line above the older text, and keeps only the first 1000 characters so the
    ''' newest lines survive.
    ''' </summary>
    Sub Status_Bar(ByRef NewColor As Color, ByRef Testo As String)
        Dim MyMax As Integer, Ind1 As Integer

        MyMax = Testo.Length
        For Ind1 = 1 To MyMax

            If Asc(Mid(Testo, Ind1, 1)) = 0 Then
                Testo = Mid(Testo, 1, Ind1 - 1)
                Exit For
            End If
        Next Ind1

        Status.BackColor = NewColor

        Status.Text = Testo & vbCrLf & Status.Text
        If Len(Status.Text) > 1000 Then Status.Text = Mid(Status.Text, 1, 1000)

        On Error Resume Next
        ' Red status beeps three times at 400 Hz for 75 ms each, with 75 ms pauses from Aspetta.
        If NewColor = Color.Red Then
            Dim Ind As Integer
            For Ind = 1 To 3
                Console.Beep(400, 75)
                Aspetta(75)
            Next Ind
        End If

    End Sub
    ''' <summary>
    ''' Drops characters from the end up to and including the last \ or /; "C:\App\tool.exe" gives
    ''' "C:\App", and a string with no separator ends as "".
    ''' </summary>
    Function EstraiPercorso(ByVal MyPercCompl As String) As String
        Dim MyMax As Integer, Ind As Integer, Destinazione As String

        Destinazione = MyPercCompl
        If Destinazione = "" Then Return ""
        MyMax = Destinazione.Length

        For Ind = MyMax To 1 Step -1
            Application.DoEvents()
            If Mid(Destinazione, Ind, 1) Like "[\/]" Then
                Destinazione = Mid(Destinazione, 1, Ind - 1)
                Exit For
            Else
                Destinazione = Mid(Destinazione, 1, Ind - 1)
            End If

        Next Ind
        Return Destinazione
    End Function

    ''' <summary>
    ''' Builds the name from the characters after the last \ or /; "C:\App\HopperX" gives "HopperX",
    ''' no separator returns the whole string, and Nothing raises an error that yields "".
    ''' </summary>
    Private Function EstraiFile(ByVal Percorso As String)
        EstraiFile = ""

        Try
            Dim Ind1 As Integer

            For Ind1 = Percorso.Length To 1 Step -1

                'scorro Percorso a ritroso
                If Mid(Percorso, Ind1, 1) Like "[\/]" Then
                    Exit For
                End If
                EstraiFile = Mid(Percorso, Ind1, 1) & EstraiFile
            Next
        Catch ex As Exception
            EstraiFile = ""
        End Try

    End Function

    Private Sub ClsTerminal()
        Terminal.Items.Clear()
        ' Counter restarts with the cleared terminal.
        Counter = 0
    End Sub

    ''' <summary>
    ''' Adds hex byte pairs, reduces the sum modulo 256 and appends 256 minus it, so the total
    ''' becomes a multiple of 256; "0102" sums to 3 and gets "FD". A sum of 0 is first mapped to
    ''' 256, giving "00".
    ''' </summary>
    Private Function AddChkSumSTR(ByVal MyStr As String) As String
        Dim I As Short, ChkSum As Short, iTo As Short

        iTo = MyStr.Length
        ChkSum = 0
        For I = 1 To iTo Step 2
            ChkSum = CShort(ChkSum + Val("&H" & Mid(MyStr, I, 2)))
        Next I

        Do
            If ChkSum <= 255 Then Exit Do
            ChkSum = CShort(ChkSum - 256)
        Loop

        If ChkSum = 0 Then ChkSum = 256

        ChkSum = 256 - ChkSum

        AddChkSumSTR = MyStr & HexConv(ChkSum, 2)
    End Function

    ''' <summary>
    ''' Same rule on ccTalkTx: {2,0,1,245} sums to 248, so 8 is appended; the 0-to-256 mapping makes
    ''' a zero sum append 0 instead of overflowing CByte.
    ''' </summary>
    Public Sub AddChkSum()
        Dim I As Short, ChkSum As Short

        For I = 0 To ccTalkTx.Length - 1
            ChkSum = CShort(ChkSum + ccTalkTx(I))
        Next I
        Do
            If ChkSum <= 255 Then Exit Do
            ChkSum = CShort(ChkSum - 256)
        Loop

        If ChkSum = 0 Then ChkSum = 256

        ReDim Preserve ccTalkTx(ccTalkTx.Length)
        ccTalkTx(ccTalkTx.Length - 1) = CByte(256 - ChkSum)

    End Sub
    ''' <summary>
    ''' Only prompts the operator to power the board on (Come True) or off; Msg replaces the default
    ''' text, and no prompt appears without an open SerialPort1, with flagMostraMessaggio False, or
    ''' when Automatico is set.
    ''' </summary>
    Private Sub AlimentaChange(ByVal Come As Boolean, Optional ByVal Msg As String = "", Optional ByVal Automatico As Boolean = False)
        Dim MyMsg As String

        If SerialPort1.IsOpen = False Then
            Status_Bar(Color.Red, "Devi prima aprire una porta seriale")
            Exit Sub
        End If

        If Come Then
            MyMsg = "Alimenta la scheda prima di chiudere questo messaggio"
        Else
            MyMsg = "Spegni la scheda prima di chiudere questo messaggio"
        End If
        If Msg <> "" Then MyMsg = Msg

        If flagMostraMessaggio Then
            If Automatico = False Then MsgBox(MyMsg)
        End If

    End Sub

    Private Sub ConfermaSeriale1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ConfermaSeriale1.Click
        Dim ComPortsearch As String
        Try
            flag_ho_ricevuto_eco_tx_almeno_una_volta = False
            If SerialPort1.IsOpen Then SerialPort1.Close()
            If SerialPort2.IsOpen Then SerialPort2.Close()

            'Legge selezione porta seriale
            ComPortsearch = ComboBoxCom.Text

            ' Takes the digits after "COM", e.g. "COM7" gives 7; any other text throws, the error
            ' is swallowed, and both ports stay closed.
            prmConfig.com_number = CInt(ComPortsearch.Substring(3))

            'Apre la porta seriale 
            OpenComPort1(prmConfig.com_number)
        Catch ex As Exception
        End Try


    End Sub

    ''' <summary>
    ''' Pads Hex(Val) with leading zeros or keeps its rightmost MyLen digits: 300 with length 2
    ''' gives "2C", and -1 gives "FF". Inverted reverses the byte order, e.g. "12AB" becomes "AB12".
    ''' </summary>
    Public Function HexConv(ByVal Val As Long, ByVal MyLen As Short, Optional ByVal Inverted As Boolean = False) As String
        Dim MyOut As String

        MyOut = Hex(Val)
        If MyLen < 1 Then MyLen = 1

        Do
            If MyOut.Length < MyLen Then
                MyOut = "0" & MyOut
            ElseIf MyOut.Length > MyLen Then
                MyOut = Mid(MyOut, MyOut.Length - (MyLen - 1))
            Else
                Exit Do
            End If
        Loop
        If Inverted Then
            Return InvertHexString(MyOut)
        Else
            Return MyOut
        End If
    End Function


    Private Function InvertHexString(ByVal Hex As String) As String
        Dim Inv As String, I As Int16

        Inv = ""
        ' Walks two-character pairs from the end; an odd-length string loses its first character,
        ' so "ABC" gives "BC".
        For I = Hex.Length - 2 To 0 Step -2
            Inv = Inv & Mid(Hex, I + 1, 2)
        Next

        Return Inv
    End Function

    ''' <summary>
    ''' Greedily subtracts 128 down to 1, most significant bit first: 5 gives "00000101". Because
    ''' dec is ByRef, the caller's variable ends with what is left, 0 for 0 to 255; values of 255 or
    ''' more give "11111111" and leave dec - 255.
    ''' </summary>
    Function Bin(ByRef dec As Short)

        '----------------------------------------------------------------
        'CONVERTE UN NUMERO DECIMALE INTEGER IN BINARIO 8 BIT (BYTE)
        'ACCETTA IN INPUT (REF) UN INTERO A 8 BIT
        'NEL FUNCTION VALUE RESTITUISCE LA STRINGA BINARIO A 8 BIT
        '----------------------------------------------------------------

        Dim out As String
        Dim I As Integer

        Bin = ""
        out = ""

        For I = 8 To 1 Step -1

            If dec >= 2 ^ (I - 1) Then
                'SE IL NUMERO INTERO SUPERA O EGUALGIA 2^(I-1)
                out = out + "1"
                dec = CShort(dec - (2 ^ (I - 1)))
            Else
                out = out + "0"
            End If

        Next I
        Bin = out

    End Function

    ''' <summary>
    ''' Stores the bits right to left so index 1 is the least significant, then adds 2^(index-1) for
    ''' each 1; "1011" gives 11. Any digit other than 1 counts as 0, and a non-numeric character
    ''' throws.
    ''' </summary>
    Function BinToDec(ByRef bin As String)

        '----------------------------------------------------------------
        'CONVERTE UN NUMERO BINARIO IN DECIMALE INTEGER 

        'FUNZIONE CHE ACCETTA IN INPUT (REF) UNA STRINGA BINARIA DI MAX 16 CARATTERI 
        'SENZA PREFISSI (PER ES: 10001011). QUALORA VI SIANO VALORI DISTANTI TRA LORO 
        'CON ALMENO UNO ZERO SI DEVONO RIEMPIRE GLI SPAZI PER LA CONVERSIONE CON ZERI
        'EX: IN INPUT 1001 IN REALTA E' IL BINARIO 1000001
        '----------------------------------------------------------------

        Dim value1 As Short, indice As Short, lunghezza As Short
        Dim appo() As Short
        Dim out As Integer 'STRINGA DECIMALE IN USCITA
        Dim prati As Short 'VARIABILE PER LA FUNZIONE DI ERRORE SE IL BINARIO CONTIENE ALTRI VALORI
        'PER I
        out = 0
        lunghezza = CShort(Len(bin))
        ReDim appo(lunghezza)

        For indice = lunghezza To 1 Step -1
            'CONTEGGIO DEI BYTE DEL BINARIO
            value1 = CShort(Mid(bin, indice, 1))

            If value1 = 1 Then
                appo(lunghezza - indice + 1) = 1  'SAVE LOST BIT 1
            Else
                appo(lunghezza - indice + 1) = 0  'SAVE LOST BIT 0
            End If
        Next indice

        For indice = 1 To lunghezza
            If appo(indice) = 1 Then
                'caso in cui il bit lost sia 1
                out = CInt(out + 2 ^ (indice - 1))
            End If
        Next indice

        BinToDec = out
    End Function

End Class
