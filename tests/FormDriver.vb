''' <summary>
''' Plays the user while a test drives a form: each message box that opens is recorded and closed
''' with the next scripted answer (OK when none is left), and when none is open the next scripted
''' step runs. After 30 seconds every open dialog is cancelled, so a test cannot hang.
''' </summary>
Friend Class FormDriver
    Implements IDisposable

    Friend ReadOnly Messages As New List(Of String)
    Private ReadOnly moAnswers As Queue(Of DialogResult)
    Private ReadOnly moSteps As Queue(Of Action)
    Private ReadOnly moAnswered As New HashSet(Of Form)
    Private ReadOnly moDialogs As New HashSet(Of Form)
    Private ReadOnly mdEnd As Date = Now.AddSeconds(30)
    Private mbInStep As Boolean
    Private WithEvents moTimer As New Timer With {.Interval = 50}

    Friend Sub New(ByVal aAnswers() As DialogResult, ByVal ParamArray aSteps() As Action)
        moAnswers = New Queue(Of DialogResult)(aAnswers)
        moSteps = New Queue(Of Action)(aSteps)
        moTimer.Start()
    End Sub

    Private Sub moTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles moTimer.Tick
        For Each oForm As Form In Application.OpenForms.Cast(Of Form).ToArray
            If Now > mdEnd And oForm.Modal Then
                oForm.DialogResult = DialogResult.Cancel
            ElseIf oForm.GetType.Name = "MessageBoxForm" AndAlso moAnswered.Add(oForm) Then
                Messages.Add(CStr(oForm.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(oForm)))
                oForm.DialogResult = If(moAnswers.Count > 0, moAnswers.Dequeue, DialogResult.OK)
                Return
            End If
        Next
        ' Steps work on a dialog, so each waits until one is open. It runs after this tick, from
        ' the dialog's message loop, so that the timer goes on ticking to answer the message boxes
        ' that the step opens.
        If mbInStep Or moSteps.Count = 0 Or Application.OpenForms.Count = 0 Then Return
        Dim oTop As Form = Application.OpenForms(Application.OpenForms.Count - 1)
        If oTop.Modal And oTop.Visible Then
            moDialogs.Add(oTop)
            mbInStep = True
            Dim aStep As Action = moSteps.Dequeue()
            oTop.BeginInvoke(Sub()
                                 aStep()
                                 mbInStep = False
                             End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Also disposes the dialogs that the steps worked on, which the console leaves to the
    ''' finalizer; under Mono a form finalized at the process's end fails to draw and ends it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        moTimer.Dispose()
        For Each oDialog As Form In moDialogs
            oDialog.Dispose()
        Next
    End Sub
End Class
