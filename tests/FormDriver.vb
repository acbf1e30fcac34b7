' Runs a body on an STA thread, as the program runs its window, with a timer that answers what the
' window shows: each file dialog gets the next name of Files (or is cancelled when none is left),
' and each message box is answered with its default button, its text kept in Messages.
Friend Class FormDriver
    Public ReadOnly Files As New Queue(Of String)
    Public ReadOnly Messages As New List(Of String)
    Private answered As Form

    Public Sub Run(body As Action)
        Dim failure As ExceptionDispatchInfo = Nothing
        Dim sta As New Thread(Sub()
                                  Using timer As New System.Windows.Forms.Timer With {.Interval = 50}
                                      AddHandler timer.Tick, AddressOf Answer
                                      timer.Start()
                                      Try
                                          body()
                                      Catch ex As Exception
                                          failure = ExceptionDispatchInfo.Capture(ex)
                                      End Try
                                  End Using
                              End Sub)
        sta.SetApartmentState(ApartmentState.STA)
        sta.Start()
        sta.Join()
        failure?.Throw()
    End Sub

    ' Answers the form shown last, the one whose modal loop is running.
    Private Sub Answer(sender As Object, e As EventArgs)
        Dim shown = Application.OpenForms(Application.OpenForms.Count - 1)
        If shown Is answered Then Return
        answered = shown
        Select Case shown.GetType().Name
            Case "DialogForm"
                If Files.Count = 0 Then
                    shown.Close()
                Else
                    Descendants(shown).OfType(Of ComboBox).First(Function(box) box.DropDownStyle = ComboBoxStyle.DropDown).Text = Files.Dequeue()
                    Press(shown)
                End If
            Case "MessageBoxForm"
                Messages.Add(shown.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(shown))
                Press(shown)
        End Select
    End Sub

    ' Posted, not called: what the button opens (such as an overwrite prompt) gets the next ticks.
    Private Shared Sub Press(shown As Form)
        shown.BeginInvoke(New Action(AddressOf CType(shown.AcceptButton, Button).PerformClick))
    End Sub

    Private Shared Iterator Function Descendants(parent As Control) As IEnumerable(Of Control)
        For Each child As Control In parent.Controls
            Yield child
            For Each grandchild In Descendants(child)
                Yield grandchild
            Next
        Next
    End Function
End Class
