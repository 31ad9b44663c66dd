''' <summary>
''' Shows a modal checklist of descriptions, pre-checked from a flag array, and writes the user's
''' choices back to the caller's array. SelezionaIndirizzi copies both arrays into private fields
''' and then calls ShowDialog, which blocks. While it waits, the Load handler fills CheckedListBox1
''' from those fields, and the OK button rewrites the flags and the count before closing. The count
''' left behind decides whether the caller's flags are updated.
''' </summary>
Public Class FormSelezionaIndirizzi

    Private listaDescrizioneDevice() As String
    Private listaFlagSelezione() As Boolean
    Private countSelezionati As Integer

    ''' <summary>
    ''' Ritorna il numero dei selezionati
    ''' </summary>
    Public Function SelezionaIndirizzi(ByVal lista As [String](), ByRef listaSelezione As [Boolean]()) As Integer

        ' This is reset before the dialog opens, so closing the window by any route other than OK
        ' returns zero.
        countSelezionati = 0
        ReDim listaDescrizioneDevice(UBound(lista))
        ReDim listaFlagSelezione(UBound(lista))

        For i As Integer = 0 To UBound(lista)
            listaDescrizioneDevice(i) = lista(i)
            ' listaSelezione must have at least as many elements as lista, or this indexing fails.
            listaFlagSelezione(i) = listaSelezione(i)
        Next

        Me.ShowDialog()

        ' When the count is zero (Annulla, window closed, or OK with nothing checked), the
        ' caller's flags stay exactly as passed in.
        If countSelezionati > 0 Then
            For i As Integer = 0 To UBound(lista)
                listaSelezione(i) = listaFlagSelezione(i)
            Next
        End If

        Return countSelezionati

    End Function

    Private Sub FormSelezionaIndirizzi_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim i As Integer = 0
        Me.CheckedListBox1.Items.Clear()
        For i = 0 To UBound(listaDescrizioneDevice)
            Me.CheckedListBox1.Items.Add(listaDescrizioneDevice(i))
            ' Item index i matches array index i because the list was cleared before adding.
            Me.CheckedListBox1.SetItemCheckState(i, IIf(listaFlagSelezione(i), CheckState.Checked, CheckState.Unchecked))
        Next

    End Sub

    Private Sub ButtonOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonOk.Click

        Try
            Dim j As Integer = 0
            For i As Integer = 0 To Me.CheckedListBox1.Items.Count - 1
                If Me.CheckedListBox1.GetItemCheckState(i) = CheckState.Checked Then
                    listaFlagSelezione(i) = True
                    j += 1
                Else
                    listaFlagSelezione(i) = False
                End If
            Next
            ' The count is stored only after every item has been read; on an exception it becomes
            ' zero and the form stays open.
            countSelezionati = j
            Me.Close()
        Catch ex As Exception
            countSelezionati = 0
        End Try

    End Sub

    Private Sub ButtonAnnulla_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonAnnulla.Click
        countSelezionati = 0
        Me.Close()
    End Sub

End Class
