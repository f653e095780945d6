' Answers the modal message boxes that the program shows, from a timer on the test's thread.
Friend Module MessageBoxes
    Friend LastCaption As String

    ' Starts a timer that gives the next message box the answer; dispose it after the call.
    Friend Function Answering(answer As DialogResult) As Timer
        LastCaption = Nothing
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   ' A copy, since closing a box while looping over the live collection throws.
                                   For Each box In Application.OpenForms.Cast(Of Form)().ToList()
                                       If TypeOf box IsNot FormWebScrapper Then LastCaption = box.Text : box.DialogResult = answer : timer.Stop()
                                   Next
                               End Sub
        timer.Start()
        Return timer
    End Function
End Module
