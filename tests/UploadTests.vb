''' <summary>
''' Integration tests that drive the discharge-bill upload page over HTTP and check both the
''' returned HTML and the file store on disk. Each test seeds a batch with MakeBatch, opens the page
''' for that batch number, then posts a file with the upload button through the opened FormPage.
''' </summary>
Public Class UploadTests
    ''' <summary>
    ''' All tests read back from this one patient folder.
    ''' </summary>
    Private ReadOnly _store As String = Path.Combine(Root, "var", "ftp", "PatientDocs", "0000000000", "DischargeBill")

    ''' <summary>A file of that name in a folder of its own, holding the given text.</summary>
    Public Shared Function TempFile(ByVal name As String, ByVal text As String) As String
        ' A fresh subfolder lets the file keep the exact name the store should receive, with no
        ' clash between temp files.
        Dim file As String = Path.Combine(Directory.CreateTempSubdirectory().FullName, name)
        IO.File.WriteAllText(file, text)
        Return file
    End Function

    <Fact>
    Public Sub UploadedPdfGoesToTheFtpStoreAndShowsItsLink()
        MakeBatch(9300, "NULL", "NULL", "NULL")
        ' The "N" format gives 32 hex digits without hyphens, so the file read back from the
        ' shared store belongs to this test.
        Dim name As String = $"claim{Guid.NewGuid():N}.pdf"
        Dim pdf As String = TempFile(name, "%PDF-1.4 claim 9300")
        Dim client As HttpClient = Browser()

        Dim page As FormPage = FormPage.Open(client, PageUrl & "9300").Post(client, PageUrl & "9300", pdf, "btn_upload=Upload")

        Assert.Contains("ShowError('Warning','File Uploaded.')", page.Html)
        Assert.Equal("%PDF-1.4 claim 9300", File.ReadAllText(Path.Combine(_store, name)))
        ' The link to the stored file must appear both in the markup and in the hdnhref field.
        Assert.Contains($"href=""http://localhost:8080/store/PatientDocs/0000000000/DischargeBill/{name}""", page.Html)
        Assert.Equal($"http://localhost:8080/store/PatientDocs/0000000000/DischargeBill/{name}", page.Fields("hdnhref"))
    End Sub

    <Fact>
    Public Sub UploadMakesThePatientFoldersThatTheStoreLacks()
        Dim patientDocs As String = Path.Combine(Root, "var", "ftp", "PatientDocs")
        ' Removing the whole PatientDocs tree means the upload itself must create the missing
        ' folders down to DischargeBill.
        If Directory.Exists(patientDocs) Then Directory.Delete(patientDocs, True)
        MakeBatch(9302, "NULL", "NULL", "NULL")
        Dim name As String = $"claim{Guid.NewGuid():N}.pdf"
        Dim client As HttpClient = Browser()

        Dim page As FormPage = FormPage.Open(client, PageUrl & "9302").Post(client, PageUrl & "9302", TempFile(name, "%PDF-1.4 claim 9302"), "btn_upload=Upload")

        Assert.Contains("ShowError('Warning','File Uploaded.')", page.Html)
        Assert.Equal("%PDF-1.4 claim 9302", File.ReadAllText(Path.Combine(_store, name)))
    End Sub

    <Fact>
    Public Sub RefusesNoFileAndFilesThatAreNoPdf()
        MakeBatch(9301, "NULL", "NULL", "NULL")
        Dim client As HttpClient = Browser()
        Dim page As FormPage = FormPage.Open(client, PageUrl & "9301")

        ' Passing Nothing posts without a file.
        Assert.Contains("ShowError('Warning','File cannot be blank')", page.Post(client, PageUrl & "9301", Nothing, "btn_upload=Upload").Html)
        For Each name As String In {$"note{Guid.NewGuid():N}.txt", $"scan{Guid.NewGuid():N}.jpg"}
            Dim refused As FormPage = page.Post(client, PageUrl & "9301", TempFile(name, "not a pdf"), "btn_upload=Upload")
            Assert.Contains("ShowError('Warning','Uploaded file type is not allowed')", refused.Html)
            ' A refused file must leave nothing in the store.
            Assert.False(File.Exists(Path.Combine(_store, name)))
        Next
    End Sub
End Class
