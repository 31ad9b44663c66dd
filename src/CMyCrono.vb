''' <summary>
''' Scadenza a tempo: appena creato è già scaduto.
''' </summary>
Public Class CMyCrono

    Private Scadenza As Date = Date.MinValue

    Public Sub SetTimeoutSec(ByVal Secondi As Integer)
        Scadenza = Now.AddSeconds(Secondi)
    End Sub

    Public Sub SetTimeoutMs(ByVal Millisecondi As Integer)
        Scadenza = Now.AddMilliseconds(Millisecondi)
    End Sub

    Public Function TimeoutExpired() As Boolean
        Return Now >= Scadenza
    End Function

End Class
