''' <summary>
''' Checks the batch page for a signed-in user and for an anonymous one: the first test reads the
''' header fields, two grid rows and the total of a freshly made batch, and the second expects a
''' redirect to the sign-in.
''' </summary>
Public Class BatchViewTests
    <Fact>
    Public Sub ShowsHeaderBillsResubmissionLabelsAndTotal()
        MakeCompany("TI2", "I", "View Insurance", "view-ins@test.example")
        MakeCompany("TT2", "T", "View TPA", "view-tpa@test.example")
        MakeBatch(9200, "'TI2'", "'TT2'", "NULL")
        MakeBatch(9201, "'TI2'", "'TT2'", "NULL")
        ' Gives batch 9200 a bill numbered B9201A, so that bill no is held by two batches while
        ' B9201B is held by one, which the two grid rows tell apart.
        Sql("UPDATE INS_ECLAIMBILL SET INC_BILLNO = 'B9201A' WHERE INN_SUBNO = 9200 AND INC_BILLNO = 'B9200A';")

        Dim page As FormPage = FormPage.Open(Browser(), PageUrl & "9201")

        Assert.Equal("9201", page.Fields("txtBatchNo"))
        Assert.Equal("01/12/2026", page.Fields("txtFromDate"))
        Assert.Equal("10/12/2026", page.Fields("txtToDate"))
        Assert.Equal("View Insurance", page.Fields("txtInsurance"))
        Assert.Equal("2", page.Fields("txtNoOfBills"))
        Assert.Equal("View TPA", page.Fields("txtTPA"))
        Assert.Equal("", page.Fields("txtCustomer"))
        Assert.Matches("<td>1</td><td>IP9201</td><td>PT9201A</td><td>JOHN SMITH</td>.*<td>1200.50</td><td>200.00</td><td>1000.50</td><td>First</td>", page.GridRow("B9201A"))
        Assert.Matches("<td>500.00</td><td>0.00</td><td>500.00</td><td>Nil</td>", page.GridRow("B9201B"))
        ' The total is the credit amounts, 1000.50 plus 500.00, not the net amounts, which would
        ' give 1700.50.
        Assert.Contains("<span id=""lbl_totalamt"">1500.50</span>", page.Html)
        Assert.Contains("Mary Jones", page.Html)
    End Sub

    <Fact>
    Public Sub WithoutSessionSendsToSignIn()
        Using response As HttpResponseMessage = Browser(signedIn:=False).GetAsync(PageUrl & "9201").Result
            Assert.Equal(HttpStatusCode.Found, response.StatusCode)
            Assert.StartsWith("/SignIn.axd?ReturnUrl=", response.Headers.Location.OriginalString)
        End Using
    End Sub
End Class
