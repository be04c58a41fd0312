''' <summary>
''' Calls the page method btnRemovAFileSatus with a JSON body and checks that it deletes files in
''' src/Uploads named by a relative path or a full URL, answers rmvStat with the div id appended,
''' deletes nothing without a session, and removes nothing outside Uploads for a path that climbs
''' out with '..'.
''' </summary>
Public Class RemoveFileTests
    ''' <summary>Calls the page method as ASP.NET Ajax does, signed in unless told not to; what it answers.</summary>
    Private Shared Function Remove(ByVal divId As String, ByVal path As String, Optional ByVal signedIn As Boolean = True) As String
        ' Backslashes are doubled to keep the path valid inside the JSON string.
        Dim json As String = $"{{""paramData"":{{""divId"":""{divId}"",""path"":""{path.Replace("\", "\\")}""}}}}"
        Using response As HttpResponseMessage = Browser(signedIn).PostAsync("/Insurance/batchdetailsview.aspx/btnRemovAFileSatus",
                                                                     New StringContent(json, Encoding.UTF8, "application/json")).Result
            Return response.Content.ReadAsStringAsync().Result
        End Using
    End Function

    <Fact>
    Public Sub RemovesTheUploadedFile()
        Dim first As String = Path.Combine(Root, "src", "Uploads", $"a{Guid.NewGuid():N}.pdf")
        Dim second As String = Path.Combine(Root, "src", "Uploads", $"c{Guid.NewGuid():N}.pdf")
        File.WriteAllText(first, "claim")
        File.WriteAllText(second, "claim")

        Remove("A", "Uploads/" & IO.Path.GetFileName(first), signedIn:=False)
        Assert.True(File.Exists(first))
        ' The answer is the return value wrapped in the 'd' property that ASP.NET Ajax page
        ' methods use.
        Assert.Equal("{""d"":""rmvStatA""}", Remove("A", "http://localhost:8080/Uploads/" & IO.Path.GetFileName(first)))
        Assert.Equal("{""d"":""rmvStatC""}", Remove("C", "Uploads/" & IO.Path.GetFileName(second)))

        Assert.False(File.Exists(first))
        Assert.False(File.Exists(second))
    End Sub

    <Fact>
    Public Sub PathClimbingOutOfUploadsDeletesNothingOutside()
        Dim outside As String = Path.Combine(Root, "src", "Documents", $"keep{Guid.NewGuid():N}.txt")
        File.WriteAllText(outside, "keep")
        Try
            Remove("A", "..\Documents\" & IO.Path.GetFileName(outside))
            Remove("A", "..\..\src\Documents\" & IO.Path.GetFileName(outside))
            Assert.True(File.Exists(outside))
        Finally
            ' Removes the test file even when the assertion fails, so later runs start clean.
            File.Delete(outside)
        End Try
    End Sub
End Class
