''' <summary>
''' Finestra del collaudo hopper: mostra l'ultimo pacchetto trasmesso e l'ultimo ricevuto, che
''' SendHeader scrive in TxTerminal e RxTerminal.
''' </summary>
Public Class FormCollaudoHopper

End Class
