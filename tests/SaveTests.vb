''' <summary>
''' Checks the save of how a batch was sent: a complete courier save writes every send column of its
''' INS_ECLAIMSUB row, and each incomplete form gets its own warning and writes nothing.
''' </summary>
Public Class SaveTests
    ''' <summary>
    ''' CONCAT_WS skips NULLs, so a row whose send columns were never written reads back as an empty
    ''' string.
    ''' </summary>
    Private Const SentColumns As String = "SELECT CONCAT_WS('|', INC_SENDMODE, INC_CONSIGNNO, INC_COURIER, INC_DESPSTATUS, IND_SENDDATE, INC_SENDREMARKS, INC_SENDUSER, INC_FILENAME) FROM INS_ECLAIMSUB WHERE INN_SUBNO = "

    <Fact>
    Public Sub CourierSaveWritesHowTheBatchWasSent()
        MakeBatch(9400, "NULL", "NULL", "NULL")
        Dim client As HttpClient = Browser()

        Dim page As FormPage = FormPage.Open(client, PageUrl & "9400").Post(client, PageUrl & "9400", Nothing,
            "btn_hiddensave=Save", "chkCourier=on", "txtCourierCo=Blue Dart", "txtConsitmentNo=CN77", "txtDate=14/12/2026", "txtRemarks=first lot")

        Assert.Contains("ShowSuccess();", page.Html)
        ' C and S are what the page stores for courier mode and the status, TESTER is Browser's
        ' user, and the trailing '|' shows the file name saved as empty text, not NULL.
        Assert.Equal("C|CN77|Blue Dart|S|2026-12-14|first lot|TESTER|", Sql(SentColumns & "9400"))
    End Sub

    <Fact>
    Public Sub RefusedSavesLeaveTheRowUntouched()
        MakeBatch(9401, "NULL", "NULL", "NULL")
        Dim client As HttpClient = Browser()
        Dim page As FormPage = FormPage.Open(client, PageUrl & "9401")
        ' Keys are the expected warnings and values the fields posted with the save button; every
        ' post starts from the same opened page.
        Dim refusals As New Dictionary(Of String, String()) From {
            {"Please select date", {"chkHand=on", "txtCourierCo=Ravi"}},
            {"Please select sending mode", {"txtCourierCo=Ravi", "txtDate=14/12/2026"}},
            {"Please enter consignment #", {"chkCourier=on", "txtCourierCo=Blue Dart", "txtDate=14/12/2026"}},
            {"Please enter courier company.", {"chkCourier=on", "txtConsitmentNo=CN1", "txtDate=14/12/2026"}},
            {"Please enter sender name", {"chkHand=on", "txtDate=14/12/2026"}}}

        For Each refusal In refusals
            Dim answer As FormPage = page.Post(client, PageUrl & "9401", Nothing, refusal.Value.Append("btn_hiddensave=Save").ToArray())
            Assert.Contains($"ShowError('Warning','{refusal.Key}')", answer.Html)
            Assert.DoesNotContain("ShowSuccess();", answer.Html)
        Next
        Assert.Equal("", Sql(SentColumns & "9401"))
    End Sub
End Class
