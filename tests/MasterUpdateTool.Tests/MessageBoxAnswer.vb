' A WinForms Timer ticks on the UI thread through the message loop that a modal message box runs.
' Each tick looks through the open forms for one carrying the private msgbox_text field. It
' records that form's text and closes it by setting DialogResult.
Imports System.Reflection

' Answers each message box that the tool shows while a test runs, as a user would, and keeps its text.
Public Class MessageBoxAnswer
    Implements IDisposable

    Public ReadOnly Texts As New List(Of String)
    Private ReadOnly answer As DialogResult
    Private WithEvents ticker As New Timer With {.Interval = 50}

    Public Sub New(ByVal answer As DialogResult)
        Me.answer = answer
        ticker.Start()
    End Sub

    Private Sub Answer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles ticker.Tick
        ' A snapshot, because setting DialogResult closes the box and changes OpenForms.
        For Each box As Form In Application.OpenForms.Cast(Of Form)().ToArray()
            Dim text As FieldInfo = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            If text IsNot Nothing AndAlso box.Visible Then
                Texts.Add(CStr(text.GetValue(box)))
                Dim buttons As Button() = CType(box.GetType().GetField("buttons", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box), Button())
                ' If the box lacks a button with the wanted result, it gets OK; with Yes
                ' requested, an information box is still closed.
                Dim button As Button = buttons.FirstOrDefault(Function(b) b IsNot Nothing AndAlso b.DialogResult = answer)
                box.DialogResult = If(button Is Nothing, DialogResult.OK, button.DialogResult)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Stops the polling so later boxes are no longer answered.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ticker.Dispose()
    End Sub
End Class
