''' <summary>
''' Checks whom the batch page mails when a batch is saved in mail mode: the TPA and not the insurer
''' when the batch has one, otherwise the insurer and every insurer of the same name, the corporate
''' customer when a customer code is given, and no one whose mail flag is N or who has no address.
''' SaveByMail drives the form and MailsTo reads the shared maildir, so each test mails a freshly
''' made address to keep earlier runs' mails out of its counts.
''' </summary>
Public Class MailTests
    ''' <summary>Saves the batch in mail mode, after uploading that claim PDF when one is given.</summary>
    Private Shared Function SaveByMail(ByVal url As String, ByVal pdf As String) As FormPage
        Dim client As HttpClient = Browser()
        Dim page As FormPage = FormPage.Open(client, url)
        ' The save is then posted from the page the upload returned, so it carries whatever fields
        ' that page holds.
        If pdf IsNot Nothing Then page = page.Post(client, url, pdf, "btn_upload=Upload")
        ' A date is always sent because SaveTests shows that a save without one is refused.
        Return page.Post(client, url, Nothing, "btn_hiddensave=Save", "chkMail=on", "txtCourierCo=Ravi", "txtDate=14/12/2026")
    End Function

    <Fact>
    Public Sub TpaBatchIsMailedToTheTpaWithItsBillsLogoAndClaim()
        Dim tpa As String = $"tpa{Guid.NewGuid():N}@test.example"
        MakeCompany("TI5", "I", "Mail Insurance", "mail-ins@test.example")
        MakeCompany("TT5", "T", "Mail TPA", tpa)
        MakeBatch(9500, "'TI5'", "'TT5'", "NULL")
        Dim claim As String = $"claim{Guid.NewGuid():N}.pdf"

        Assert.Contains("ShowSuccess();", SaveByMail(PageUrl & "9500", UploadTests.TempFile(claim, "%PDF-1.4 claim 9500")).Html)

        ' Assert.Single needs exactly one mail to this address, which holds only because the
        ' address was made fresh above.
        Dim mail As String = Assert.Single(MailsTo(tpa))
        Assert.Contains("Subject: IPD Credit Bills For Payment.", mail)
        Assert.Contains("Batch No: 9500", mail)
        Assert.Contains("To,<br />Mail TPA<br/>1 Park Street<br/>0401234", mail)
        Assert.Contains(">B9500A</td>", mail)
        Assert.Contains(">Mary Jones</td>", mail)
        ' The logo and the uploaded claim arrive as attachments, the claim under its own file
        ' name.
        Assert.Contains("filename=HospitalLogo.png", mail)
        Assert.Contains("filename=" & claim, mail)
        Assert.Empty(MailsTo("mail-ins@test.example"))
    End Sub

    <Fact>
    Public Sub BatchWithoutTpaIsMailedToItsInsurer()
        Dim insurer As String = $"ins{Guid.NewGuid():N}@test.example"
        Dim branch As String = $"branch{Guid.NewGuid():N}@test.example"
        MakeCompany("TI6", "I", "Other Insurance", insurer)
        ' GetInsurance finds insurers by name, so both rows match, and the changed INC_ADD1 below
        ' tells the second mail apart.
        MakeCompany("TI9", "I", "Other Insurance", branch)
        Sql("UPDATE INS_COMPANY SET INC_ADD1 = '2 Lake Road' WHERE INC_CODE = 'TI9';")
        MakeBatch(9501, "'TI6'", "NULL", "NULL")

        SaveByMail(PageUrl & "9501", Nothing)

        Dim mail As String = Assert.Single(MailsTo(insurer))
        Assert.Contains("To,<br />Other Insurance<br/>1 Park Street", mail)
        Assert.Contains(">B9501B</td>", mail)
        Assert.DoesNotContain("filename=claim", mail)
        ' an insurer of the same name gets a mail of its own
        Assert.Contains("To,<br />Other Insurance<br/>2 Lake Road", Assert.Single(MailsTo(branch)))
    End Sub

    <Fact>
    Public Sub CustomerBatchIsMailedToTheCustomer()
        Dim customer As String = $"cust{Guid.NewGuid():N}@test.example"
        Sql($"INSERT INTO CU_CUSTOMER (CUC_CODE, CUC_HOCODE, CUC_NAME, CUC_ADD1, CUC_EMAIL) VALUES ('TC7', 'HO1', 'Acme Ltd', '9 Mill Lane', '{customer}')
              ON CONFLICT (CUC_CODE) DO UPDATE SET CUC_EMAIL = EXCLUDED.CUC_EMAIL;")
        MakeBatch(9502, "NULL", "NULL", "'TC7'")

        Dim page As FormPage = SaveByMail(PageUrl & "9502&custcode=TC7", Nothing)

        Assert.Equal("Acme Ltd", page.Fields("txtCustomer"))
        Dim mail As String = Assert.Single(MailsTo(customer))
        Assert.Contains("To,<br />Acme Ltd<br/>9 Mill Lane", mail)
        Assert.Contains(">Acme Ltd</td>", mail)
    End Sub

    <Fact>
    Public Sub RecipientThatWantsNoMailGetsNone()
        Dim tpa As String = $"tpa{Guid.NewGuid():N}@test.example"
        ' emailReq "N" goes into INC_EMAILREQ, which GetInsurance returns as EMAILREQ.
        MakeCompany("TT8", "T", "Quiet TPA", tpa, emailReq:="N")
        MakeBatch(9503, "NULL", "'TT8'", "NULL")

        Assert.Contains("ShowSuccess();", SaveByMail(PageUrl & "9503", Nothing).Html)

        Assert.Empty(MailsTo(tpa))
        ' a customer without a mail address
        Sql("INSERT INTO CU_CUSTOMER (CUC_CODE, CUC_HOCODE, CUC_NAME, CUC_ADD1) VALUES ('TC9', 'HO1', 'Quiet Ltd', '3 Dock Road') ON CONFLICT DO NOTHING;")
        MakeBatch(9504, "NULL", "NULL", "'TC9'")
        Dim page As FormPage = SaveByMail(PageUrl & "9504&custcode=TC9", Nothing)
        Assert.Contains("ShowSuccess();", page.Html)
        ' The save must succeed with no error shown, even though TC9 has no CUC_EMAIL.
        Assert.DoesNotContain("ShowError('", page.Html)
    End Sub
End Class
