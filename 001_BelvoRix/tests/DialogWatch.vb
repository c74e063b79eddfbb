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
    ''' <summary>When set, each dialog is first handed to this action once (to fill it in and press its button).</summary>
    Friend Property Act As Action(Of Form)
    Private ReadOnly handed As New HashSet(Of Form)

    Friend Sub New()
        AddHandler timer.Tick, Sub()
                                   ' Only the innermost dialog is handled, so a dialog waiting on one it opened stays open.
                                   Dim dialog = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal)
                                   If dialog Is Nothing Then Return
                                   If Act IsNot Nothing AndAlso handed.Add(dialog) Then dialog.BeginInvoke(Act, dialog) : Return
                                   Dim message = dialog.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                                   Seen.Add(dialog.GetType().Name & " " & dialog.Text & ": " & If(message Is Nothing, "", CStr(message.GetValue(dialog))))
                                   dialog.DialogResult = Answer
                                   dialog.Close()
                               End Sub
        timer.Start()
    End Sub

    ''' <summary>Clicks the first button under root that shows text; False when there is none.</summary>
    Friend Shared Function Click(root As Control, text As String) As Boolean
        Dim button = Find(Of Button)(root, Function(b) b.Text = text)
        If button IsNot Nothing Then button.PerformClick()
        Return button IsNot Nothing
    End Function

    ''' <summary>The first control of type T under root that matches, depth first.</summary>
    Friend Shared Function Find(Of T As Control)(root As Control, Optional match As Func(Of T, Boolean) = Nothing) As T
        For Each child As Control In root.Controls
            Dim found = If(TypeOf child Is T AndAlso (match Is Nothing OrElse match(CType(child, T))), CType(child, T), Find(child, match))
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        timer.Dispose()
    End Sub
End Class
