
''' <summary>
''' Log del programma: ogni chiamata aggiunge una riga datata al file del giorno, nella cartella
''' indicata accanto all'eseguibile. Alla creazione cancella i file di log più vecchi di
''' GiorniDaTenere giorni.
''' </summary>
Public Class CMyLog

    Private Abilitato As Boolean
    Private Cartella As String
    Private NomeBase As String

    Public Sub New(ByVal Abilita As Boolean, ByVal GiorniDaTenere As Integer, ByVal NomeCartella As String, ByVal Nome As String)
        Abilitato = Abilita
        NomeBase = Nome
        Cartella = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, NomeCartella)
        If Not Abilitato Then Exit Sub
        Try
            If Not Directory.Exists(Cartella) Then Directory.CreateDirectory(Cartella)
            ' Pulizia dei log vecchi
            For Each FileLog As String In Directory.GetFiles(Cartella, "*.log")
                If File.GetLastWriteTime(FileLog) < Now.AddDays(-GiorniDaTenere) Then File.Delete(FileLog)
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Nome del file di log del giorno: [Nome]aaaammgg.log
    ''' </summary>
    Public Function NomeFileLog() As String
        Return Path.Combine(Cartella, NomeBase & Format(Now, "yyyyMMdd") & ".log")
    End Function

    ''' <summary>
    ''' Scrive la riga quando Scrivi è True.
    ''' </summary>
    Public Sub Msg(ByVal Testo As String, ByVal Scrivi As Boolean)
        If Not Abilitato Or Not Scrivi Then Exit Sub
        SyncLock Me
            Try
                File.AppendAllText(NomeFileLog(), Format(Now, "yyyy-MM-dd HH:mm:ss.fff") & " " & Testo & vbCrLf)
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    Public Sub Err(ByVal Testo As String)
        Msg("ERRORE: " & Testo, True)
    End Sub

    Public Sub Ex(ByVal Dove As String, ByVal Eccezione As Exception)
        Msg("ECCEZIONE in " & Dove & ": " & Eccezione.Message, True)
    End Sub

End Class
