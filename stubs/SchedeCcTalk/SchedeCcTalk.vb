' STAND-IN delle schede sulla linea ccTalk: non è una scheda vera. Legge i byte che il programma
' scrive sulla porta seriale (standard input, collegato da socat alla pty COM1) e risponde
' (standard output) per le schede elencate nel file passato come argomento, calcolando ogni
' risposta da ciò che riceve: checksum, S-record, record Intel HEX, eeprom.
' Una riga del file per scheda, campi separati da ";":
'   indirizzo;codice scheda;codice prodotto;versione;IMEI o numero di serie;tipo;boot;eco
'   tipo: chiaro, criptato, separatore2, separatore3, separatore5; boot ed eco: si/no

Module SchedeCcTalk

    Class Scheda
        Public Indirizzo As Byte
        Public CodiceScheda, CodiceProdotto, Versione, Seriale, Tipo As String
        Public InBoot, ConEco, Password, InMonitor As Boolean
        Public Eeprom(65535) As Byte
        Public RitardoFrenata(1) As Byte
        Public LettureImei As Integer = -1
        Public CrcSeparatore As Integer = &HFFFF
        Public FlashSeparatore As New List(Of Byte)
    End Class

    ' Silenzio che chiude un messaggio: una parte di pacchetto rimasta sola viene scartata
    Private Const SILENZIO_MS As Integer = 15

    Private Schede As New List(Of Scheda)
    Private Uscita As Stream

    Sub Main(ByVal Argomenti() As String)
        For Each Riga As String In File.ReadAllLines(Argomenti(0))
            If Riga.Trim = "" Or Riga.StartsWith("#") Then Continue For
            Dim c() As String = Riga.Split(";"c)
            Schede.Add(New Scheda With {.Indirizzo = CByte("&H" & c(0)), .CodiceScheda = c(1), .CodiceProdotto = c(2),
                .Versione = c(3), .Seriale = c(4), .Tipo = c(5).ToLower, .InBoot = c(6) = "si", .ConEco = c(7) = "si"})
        Next
        Dim Ingresso As Stream = Console.OpenStandardInput()
        Uscita = Console.OpenStandardOutput()
        Dim Coda As New Concurrent.BlockingCollection(Of Byte())
        Dim Lettore As New Threading.Thread(
            Sub()
                Dim Buffer(4095) As Byte
                Do
                    Dim n As Integer = Ingresso.Read(Buffer, 0, Buffer.Length)
                    If n <= 0 Then Exit Do
                    Coda.Add(Buffer.Take(n).ToArray)
                Loop
                Coda.CompleteAdding()
            End Sub)
        Lettore.IsBackground = True
        Lettore.Start()
        Dim Pezzo() As Byte = Nothing
        Do
            Try
                Pezzo = Coda.Take()
            Catch ex As InvalidOperationException
                Exit Do
            End Try
            Dim Messaggio As New List(Of Byte)(Pezzo)
            While Coda.TryTake(Pezzo, SILENZIO_MS)
                Messaggio.AddRange(Pezzo)
            End While
            Elabora(Messaggio.ToArray)
        Loop
    End Sub

    Private Sub Invia(ByVal Dati As IEnumerable(Of Byte))
        Dim b() As Byte = Dati.ToArray
        Uscita.Write(b, 0, b.Length)
        Uscita.Flush()
        Console.Error.WriteLine("< " & BitConverter.ToString(b))
    End Sub

    Private Function Ascii(ByVal Testo As String) As Byte()
        Return Encoding.ASCII.GetBytes(Testo)
    End Function

    Private Sub Elabora(ByVal m() As Byte)
        Console.Error.WriteLine("> " & BitConverter.ToString(m))
        Dim InBoot As Scheda = Schede.FirstOrDefault(Function(s) s.InBoot)
        If EPacchettoCcTalk(m) Then
            Dim Destinatari = Schede.Where(Function(s) s.Indirizzo = m(0) And Not s.InBoot).ToList
            ' L'eco della linea manca solo verso una scheda senza eco
            If Destinatari.Count = 0 OrElse Destinatari(0).ConEco Then Invia(m)
            If m(0) = 0 Then
                ' Broadcast: risponde solo al poll degli indirizzi, ogni scheda con il suo indirizzo
                If m(3) = &HFD Then Invia(Schede.Where(Function(s) Not s.InBoot).Select(Function(s) s.Indirizzo))
            ElseIf Destinatari.Count > 0 Then
                Dim Dati() As Byte = m.Skip(4).Take(m(1)).ToArray
                Dim Header As Byte = 0
                Dim Risposta As List(Of Byte) = RispostaCcTalk(Destinatari(0), m(3), Dati, Header)
                If Risposta IsNot Nothing Then Invia(Pacchetto(Destinatari(0).Indirizzo, Header, Risposta))
            End If
        ElseIf InBoot IsNot Nothing Then
            If InBoot.ConEco Then Invia(m)
            Dim Risposta() As Byte = RispostaBoot(InBoot, m)
            If Risposta IsNot Nothing Then Invia(Risposta)
        Else
            Invia(m)
            Dim Testo As String = Encoding.ASCII.GetString(m)
            If Testo.ToUpper.StartsWith("AT") And Testo.EndsWith(vbCr) Then Invia(Ascii(vbCrLf & "OK" & vbCrLf))
        End If
    End Sub

    Private Function EPacchettoCcTalk(ByVal m() As Byte) As Boolean
        Return m.Length >= 5 AndAlso m.Length = m(1) + 5 AndAlso m.Sum(Function(b) CInt(b)) Mod 256 = 0
    End Function

    ''' <summary>
    ''' Risposta: 01, lunghezza, indirizzo della scheda, header (00, o 05 per il NAK), dati, checksum.
    ''' </summary>
    Private Function Pacchetto(ByVal Indirizzo As Byte, ByVal Header As Byte, ByVal Dati As List(Of Byte)) As Byte()
        Dim p As New List(Of Byte) From {1, CByte(Dati.Count), Indirizzo, Header}
        p.AddRange(Dati)
        p.Add(CByte((256 - p.Sum(Function(b) CInt(b)) Mod 256) Mod 256))
        Return p.ToArray
    End Function

    Private Function Indirizzo16(ByVal Dati() As Byte) As Integer
        Return Dati(1) * 256 + Dati(2)
    End Function

    ''' <summary>
    ''' Dati della risposta al comando, Nothing per nessuna risposta; Header 5 per il NAK.
    ''' </summary>
    Private Function RispostaCcTalk(ByVal s As Scheda, ByVal h As Byte, ByVal d() As Byte, ByRef Header As Byte) As List(Of Byte)
        Dim Vuota As New List(Of Byte)
        Select Case h
            Case &HFE
                ' Una scheda criptata non risponde in chiaro
                If s.Tipo = "criptato" Then Return Nothing
                Return Vuota
            Case &HC8
                If s.Tipo <> "criptato" Then Return Nothing
                Return Ascii("C:" & s.Versione).ToList
            Case &HF1
                Return Ascii(s.Versione).ToList
            Case &HF4
                Return Ascii(s.CodiceProdotto).ToList
            Case &HD7
                Return New List(Of Byte) From {s.RitardoFrenata(d(0) - 3)}
            Case &HD6
                s.RitardoFrenata(d(0) - 3) = d(1)
                Return Vuota
            Case &H1
                s.Password = False
                s.LettureImei = -1
                Return Vuota
            Case &HA6
                ' Stato dell'hopper: contatore eventi, monete ancora da pagare, pagate, non pagate
                Return New List(Of Byte) From {0, 0, 0, 0}
            Case &HFF
                If d.Length = 0 Then Return Nothing
                Select Case d(0)
                    Case &H6
                        s.InBoot = True
                        Return Vuota
                    Case &H8
                        Return Ascii(s.CodiceScheda).ToList
                    Case &H1, &HFA
                        ' Password del costruttore (01 + sei byte) o quella di ACS e LYNX (sei byte)
                        If d.Length <> 7 And d.Length <> 6 Then Return Nothing
                        s.Password = True
                        Return Vuota
                    Case &H2
                        Return s.Eeprom.Skip(Indirizzo16(d)).Take(d(3)).ToList
                    Case &H3
                        ' Scrittura in eeprom; FF 03 da solo è il salvataggio
                        If d.Length > 3 Then Array.Copy(d, 3, s.Eeprom, Indirizzo16(d), d.Length - 3)
                        Return Vuota
                    Case &H23
                        s.LettureImei = 0
                        Return Vuota
                    Case &H22
                        If s.Seriale = "" Or s.LettureImei < 0 Then Return Nothing
                        s.LettureImei += 1
                        ' Alla prima lettura l'IMEI non è ancora pronto: 15 byte a zero
                        If s.LettureImei = 1 Then Return New List(Of Byte)(New Byte(14) {})
                        Return Ascii(s.Seriale).ToList
                    Case &HA
                        If Not s.Tipo.StartsWith("separatore") Then Return Nothing
                        If Not s.Password Then
                            Header = 5
                            Return Vuota
                        End If
                        Return RispostaSeparatore(s, d)
                End Select
        End Select
        Return Nothing
    End Function

    Private Function RispostaSeparatore(ByVal s As Scheda, ByVal d() As Byte) As List(Of Byte)
        Dim Ok As New List(Of Byte) From {&H80}
        Select Case d(1)
            Case &HCC
                Return New List(Of Byte) From {CByte(&H80 + Val(s.Tipo.Substring(10)))}
            Case &HD0
                Select Case d(d.Length - 1)
                    Case 0
                        Ok.AddRange(Ascii(s.CodiceProdotto))
                    Case 1
                        Ok.AddRange(Ascii(s.Seriale))
                    Case 2
                        Ok.Add(CByte(s.CrcSeparatore >> 8))
                        Ok.Add(CByte(s.CrcSeparatore And &HFF))
                    Case 3
                        Ok.AddRange(Ascii(s.Versione))
                End Select
                Return Ok
            Case &HE0
                s.InMonitor = True
                s.FlashSeparatore.Clear()
                Return Ok
            Case &HE1
                ' 0A E1 lunghezza record Intel HEX: i byte del record sommano a 0
                Dim Record() As Byte = d.Skip(3).ToArray
                If Not s.InMonitor Or Record.Length <> d(2) Or Record.Sum(Function(b) CInt(b)) Mod 256 <> 0 Then
                    Return New List(Of Byte) From {&HF}
                End If
                If Record(3) = 0 Then s.FlashSeparatore.AddRange(Record.Skip(4).Take(Record(0)))
                Return Ok
            Case &HEA
                If s.InMonitor And s.FlashSeparatore.Count > 0 Then s.CrcSeparatore = Crc16(s.FlashSeparatore)
                s.InMonitor = False
                Return Ok
        End Select
        Return Nothing
    End Function

    Private Function Crc16(ByVal Dati As IEnumerable(Of Byte)) As Integer
        Dim crc As Integer = &HFFFF
        For Each b As Byte In Dati
            crc = crc Xor (CInt(b) << 8)
            For i As Integer = 1 To 8
                crc = If((crc And &H8000) <> 0, (crc << 1) Xor &H1021, crc << 1) And &HFFFF
            Next
        Next
        Return crc
    End Function

    ''' <summary>
    ''' Una scheda in boot: "&amp;" modo veloce, S-record, "V" identificazione, "L" "E" / "L" "W"
    ''' del monitor ARM, "X" ritorno al funzionamento normale.
    ''' </summary>
    Private Function RispostaBoot(ByVal s As Scheda, ByVal m() As Byte) As Byte()
        Select Case Chr(m(0))
            Case "&"
                Return Ascii("0")
            Case "S"
                ' Tipo, conteggio, poi indirizzo, dati e checksum: la somma dal conteggio in poi è FFh
                Dim Ok As Boolean = m.Length >= 3 AndAlso m.Length = m(2) + 3 AndAlso m.Skip(2).Sum(Function(b) CInt(b)) Mod 256 = 255
                Return New Byte() {If(Ok, &H30, &H32)}
            Case "V"
                Return Ascii(s.CodiceScheda.PadRight(9))
            Case "L"
                ' Cancellazione (11 byte) o scrittura (7 + n + 1): la somma di tutti i byte è 0
                Dim Lunghezza As Integer = If(m.Length > 6 AndAlso m(1) = Asc("W"), 8 + m(6), 11)
                Dim Ok As Boolean = m.Length = Lunghezza AndAlso m.Sum(Function(b) CInt(b)) Mod 256 = 0
                Return New Byte() {If(Ok, &H5, &H6)}
            Case "X"
                s.InBoot = False
        End Select
        Return Nothing
    End Function

End Module
