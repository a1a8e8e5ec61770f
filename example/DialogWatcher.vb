Imports System.Windows.Forms

''' <summary>
''' While it lives, prints each modal dialog that the add-on shows (title, texts, linked text) and closes it, as
''' nobody is there to press OK on a display that nobody sees.
''' </summary>
Public Class DialogWatcher
    Implements IDisposable

    Private ReadOnly _timer As New Timer With {.Interval = 200}
    Public ReadOnly Property Dialogs As New List(Of Form)

    Public Sub New()
        AddHandler _timer.Tick, AddressOf CloseDialogs
        _timer.Start()
    End Sub

    Private Sub CloseDialogs(sender As Object, e As EventArgs)
        For Each dialog In System.Windows.Forms.Application.OpenForms.OfType(Of Form)().Where(Function(f) f.Modal).ToList()
            Dim texts = dialog.Controls.OfType(Of Control)().Where(Function(c) TypeOf c IsNot Button AndAlso c.Text <> "").Select(Function(c) c.Text)
            Console.WriteLine($"dialog '{dialog.Text}': {String.Join(" | ", texts)}")
            For Each label In dialog.Controls.OfType(Of LinkLabel)()
                For Each link As LinkLabel.Link In label.Links
                    Console.WriteLine($"  link on '{label.Text.Substring(link.Start, link.Length)}'")
                Next
            Next
            Dialogs.Add(dialog)
            dialog.Close()
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Dispose()
    End Sub
End Class
