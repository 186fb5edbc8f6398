Imports Xunit

Public Class ImportsOutputTests

    <Fact>
    Public Sub SendMailPopupAnswersMapiFailureWhereMapi32CannotBeLoaded()
        Dim mapi As New valrevio.SendFileTo.MAPI
        mapi.AddRecipientTo("buyer@example.com")
        mapi.AddAttachment(IO.Path.Combine(IO.Path.GetTempPath(), "invoice.pdf"))
        mapi.AddAttachment("")
        Assert.Equal(2, mapi.SendMailPopup("Invoice 1001", "Our invoice is attached"))
    End Sub

End Class
