''' <summary>
''' Builds frmFail dialogs and checks their caption and link. With False as the last argument, the
''' caption wraps the response in "Automated data sending failed (…)", and the single link starts at
''' the word "access" in the message. With True, the caption is the bare response, and a message
''' without that word gets one link over the whole label text.
''' </summary>
Public Class FrmFailTests

    <Fact>
    Public Sub LinksTheMessageFromTheWordAccess()
        Const Message = "Sending the materials failed. Open this link to access the service's report."
        Using dialog As New frmFail("(500): calculation failed", "http://127.0.0.1/help?topic=error", Message, False)
            Assert.Equal("Automated data sending failed ((500): calculation failed)", dialog.Text)
            Dim link = Assert.Single(dialog.llblUrl.Links.Cast(Of LinkLabel.Link))
            Assert.Equal("access the service's report.", Message.Substring(link.Start, link.Length))
        End Using
        Using dialog As New frmFail("(403): wrong", "http://127.0.0.1/help", "This message is long enough but has no such word in it.", True)
            Assert.Equal("(403): wrong", dialog.Text)
            Dim link = Assert.Single(dialog.llblUrl.Links.Cast(Of LinkLabel.Link))
            Assert.Equal(0, link.Start)
            Assert.Equal(dialog.llblUrl.Text.Length, link.Length)
        End Using
    End Sub

End Class
