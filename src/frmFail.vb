Imports System.Web
Public Class frmFail

    Private _url As String

    ''' <summary>
    ''' With login set, the response replaces the title. Otherwise it is added to the title in
    ''' parentheses.
    ''' </summary>
    Public Sub New(response As String, url As String, message As String, login As Boolean)
        InitializeComponent()

        If Not String.IsNullOrWhiteSpace(response) Then
            If login Then
                MyBase.Text = response
            Else
                MyBase.Text = $"{MyBase.Text} ({response})"
            End If
        End If

        _url = url

        llblUrl.Text = message
        ' Only messages of 45 or more characters get a clickable area, from the word "access" to
        ' the end, or the whole message when it lacks the word.
        If llblUrl.Text.Length >= 45 Then
            Dim index As Integer = Math.Max(0, message.IndexOf("access", StringComparison.OrdinalIgnoreCase))
            llblUrl.Links.Add(index, message.Length - index)
        End If

    End Sub

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' The link opens _url, not the text shown in the label.
    ''' </summary>
    Private Sub llblUrl_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles llblUrl.LinkClicked
        If Not String.IsNullOrWhiteSpace(_url) Then
            Process.Start(_url)
        End If
    End Sub

End Class
