Imports System.Reflection

''' <summary>
''' While a test drives the program's forms, closes every modal dialog that opens (message boxes
''' included) and keeps its text, so an error box fails the test instead of waiting for a click.
''' </summary>
Friend NotInheritable Class DialogWatch
    Implements IDisposable
    Private ReadOnly timer As New Timer With {.Interval = 100}
    Friend ReadOnly Seen As New List(Of String)
    ''' <summary>The button each dialog is closed with.</summary>
    Friend Property Answer As DialogResult = DialogResult.Cancel

    Friend Sub New()
        AddHandler timer.Tick, Sub()
                                   For Each dialog In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal).ToArray()
                                       Dim message = dialog.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                                       Seen.Add(dialog.GetType().Name & " " & dialog.Text & ": " & If(message Is Nothing, "", CStr(message.GetValue(dialog))))
                                       dialog.DialogResult = Answer
                                       dialog.Close()
                                   Next
                               End Sub
        timer.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        timer.Dispose()
    End Sub
End Class
