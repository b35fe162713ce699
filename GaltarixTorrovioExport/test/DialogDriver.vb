Imports System.Reflection
Imports Galtarix.ReleaseLib
Imports Galtarix.TAPCommon.TAPLib

''' <summary>
''' Opens the setup dialog through Setup.ShowForm and, once it is shown, does each step on it in
''' turn; every message box is kept by its text and answered with Answer. A dialog still open long
''' after the last step is aborted, so that a test fails instead of hanging.
''' </summary>
Public Class DialogDriver
    Public ReadOnly Messages As New List(Of String)
    Public Answer As DialogResult = DialogResult.OK
    Public ReadOnly Setup As New Setup()
    Private ReadOnly _steps As Queue(Of Action(Of SetupForm))

    Public Sub New(ParamArray steps() As Action(Of SetupForm))
        _steps = New Queue(Of Action(Of SetupForm))(steps)
    End Sub

    Public Function Run(setupData As ReleaseSetupData) As KfxReturnValue
        Dim idleTicks = 0
        Dim timer As New Timer With {.Interval = 300}
        AddHandler timer.Tick,
            Sub()
                Dim forms = Application.OpenForms.Cast(Of Form)().ToList()
                Dim boxes = forms.Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                For Each box In boxes
                    Messages.Add(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                    box.BeginInvoke(Sub() box.DialogResult = Answer)
                Next
                Dim dialog = forms.OfType(Of SetupForm)().FirstOrDefault()
                If boxes.Count > 0 OrElse dialog Is Nothing Then Return
                If _steps.Count > 0 Then
                    Dim [step] = _steps.Dequeue()
                    dialog.BeginInvoke(Sub() [step](dialog))
                Else
                    idleTicks += 1
                    If idleTicks > 20 Then dialog.DialogResult = DialogResult.Abort
                End If
            End Sub
        timer.Start()
        Try
            Return Setup.ShowForm(New ReleaseSetupDataAdapter(setupData))
        Finally
            timer.Dispose()
        End Try
    End Function

    ''' <summary>The source text box of the grid row for a method element.</summary>
    Public Shared Function Row(dialog As SetupForm, id As String) As TextBox
        Return dialog.documentTAPLinks.GetRowByID(id).Source
    End Function
End Class
