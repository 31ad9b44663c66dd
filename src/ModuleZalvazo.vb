''' <summary>
''' Holds the shared Log instance and string helpers: emptiness checks for strings, objects and
''' arrays, validation of even-length hex strings, and fixed-width hex formatting. HexConv pads or
''' truncates the hex digits to the requested width and can then pass the result to InvertHexString
''' to reverse its byte order.
''' </summary>
Module ModuleZalvazo

    Public Log As New CMyLog(True, 90, "LOG", "") ' 20100207 Classe per la gestione del log

#Region "gestion string"

    Public Function IsEmpty(ByVal s As String) As Boolean

        Try
            If s <> Nothing Then
                ' A string of only spaces counts as empty because it is trimmed first.
                If s.Trim.Length > 0 Then Return False
            End If
        Catch ex As Exception

        End Try
        Return True

    End Function

    Public Function IsEmpty(ByVal obj As Object) As Boolean

        Try
            If Not IsNothing(obj) Then Return False
        Catch ex As Exception

        End Try
        Return True

    End Function

    Public Function IsEmpty(ByVal array() As Object) As Boolean

        Try
            ' Both a null array and a zero-length array count as empty.
            If IsNothing(array) Then Return True
            If array.Length <= 0 Then Return True
            Return False
        Catch ex As Exception

        End Try
        Return True

    End Function

    ' verifica che sia un numero hex
    Public Function IsValidHex(ByVal sHexString As String) As Boolean
        Try
            Dim i As Integer
            Dim sHexChar As String
            ' Surrounding spaces are ignored; a Nothing argument throws here and ends in the final
            ' Return False.
            sHexString = sHexString.Trim()
            ' è ccomunqeu valido solo se ha un numtro pari di caratteri
            If sHexString.Length < 2 Or sHexString.Length Mod 2 Then Return False
            For i = 0 To sHexString.Length - 1
                ' VB conversion method
                sHexChar = sHexString.Substring(i, 1)
                ' Each character is tested alone by prefixing "&H", so "0F" passes and "0G" fails.
                If Not IsNumeric("&H" & sHexChar) Then
                    Return False
                End If
            Next
            ' Parsed successfully. Return true
            Return True
        Catch ex As Exception

        End Try
        Return False
    End Function

    Public Function HexConv(ByVal Val As Long, ByVal MyLen As Short, Optional ByVal Inverted As Boolean = False) As String
        Dim tmp As String
        tmp = Hex(Val)
        ' Widths below 1 are raised to 1.
        If MyLen < 1 Then MyLen = 1
        Do While tmp.Length < MyLen 'io devo restituire una lunghezzA fissa
            tmp = "0" & tmp
        Loop
        If tmp.Length > MyLen Then
            ' Only the rightmost MyLen digits are kept: HexConv(4660, 2) gives Hex "1234", and
            ' Mid("1234", 3) returns "34", while HexConv(255, 4) is padded to "00FF".
            tmp = Mid(tmp, tmp.Length - (MyLen - 1))
        End If
        If Inverted Then
            Return InvertHexString(tmp)
        End If
        Return tmp
    End Function

    Public Function InvertHexString(ByVal Hex As String) As String
        Dim tmp As String = "", i As Int16
        ' Two-character pairs are taken from the end backwards, with i + 1 because Mid is 1-based,
        ' so "1234" becomes "3412".
        For i = Hex.Length - 2 To 0 Step -2
            tmp &= Mid(Hex, i + 1, 2)
        Next
        Return tmp
    End Function

#End Region

End Module
