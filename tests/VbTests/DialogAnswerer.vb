Imports System.Reflection
Imports System.Windows.Forms

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Answers the modal windows that the code under test shows, as a person would: a timer on the test's
''' thread (it ticks inside ShowDialog's message loop) hands each new modal form, in order, to the next
''' answer, and records its title and text.
''' </summary>
Public Class DialogAnswerer
    Implements IDisposable

    Private ReadOnly Answers As New Queue(Of Action(Of Form))
    Private ReadOnly Handled As New HashSet(Of Form)
    Private WithEvents Ticker As New Timer With {.Interval = 200}
    ''' <summary>"title: text" of each modal form seen.</summary>
    Public ReadOnly Seen As New List(Of String)

    Public Sub New(ParamArray AnswerList As Action(Of Form)())
        For Each Answer In AnswerList
            Answers.Enqueue(Answer)
        Next
        Ticker.Start()
    End Sub

    ''' <summary>An answer that presses the button with this text.</summary>
    Public Shared Function Press(ButtonText As String) As Action(Of Form)
        Return Sub(Dialog) Find(Of Button)(Dialog, Function(b) b.Text.Replace("&", "") = ButtonText).PerformClick()
    End Function

    Public Shared Function Find(Of T As Control)(Parent As Control, Match As Func(Of T, Boolean)) As T
        For Each Child As Control In Parent.Controls
            If TypeOf Child Is T AndAlso Match(DirectCast(Child, T)) Then Return DirectCast(Child, T)
            Dim Found As T = Find(Child, Match)
            If Found IsNot Nothing Then Return Found
        Next
        Return Nothing
    End Function

    Private Sub Ticker_Tick(sender As Object, e As EventArgs) Handles Ticker.Tick
        For Each Dialog As Form In Application.OpenForms.Cast(Of Form).ToList()
            If Dialog.Modal AndAlso Dialog.Visible AndAlso Not Handled.Contains(Dialog) Then
                Handled.Add(Dialog)
                ' A message box draws its text, held in a private field, instead of showing a label.
                Dim MessageField As FieldInfo = Dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                Dim Texts As IEnumerable(Of String) = Dialog.Controls.Cast(Of Control).Select(Function(c) c.Text)
                Seen.Add(Dialog.Text & ": " & If(MessageField IsNot Nothing, CStr(MessageField.GetValue(Dialog)), String.Join(" ", Texts)))
                If Answers.Count > 0 Then Answers.Dequeue()(Dialog) Else Dialog.Close()
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Ticker.Stop()
        Ticker.Dispose()
    End Sub
End Class
