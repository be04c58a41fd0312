<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Drives the site that start.sh started, over HTTP, and reads its database, FTP store and maildir.</summary>
Public Module Site
    Public ReadOnly Root As String = FindRoot()
    Public ReadOnly PageUrl As String = "/Insurance/batchdetailsview.aspx?BatchNo="

    Private Function FindRoot() As String
        Dim dir As String = AppContext.BaseDirectory
        Do Until File.Exists(Path.Combine(dir, "start.sh"))
            dir = Path.GetDirectoryName(dir.TrimEnd("/"c))
        Loop
        Return dir
    End Function

    ''' <summary>A browser's client: signed in through the sign-in stand-in unless told not to.</summary>
    Public Function Browser(Optional ByVal signedIn As Boolean = True) As HttpClient
        Dim handler As New HttpClientHandler With {.CookieContainer = New CookieContainer, .AllowAutoRedirect = False}
        Dim client As New HttpClient(handler) With {.BaseAddress = New Uri("http://localhost:8080")}
        If signedIn Then client.GetAsync("/SignIn.axd?UserCode=TESTER&HoCode=HO1").Result.Dispose()
        Return client
    End Function

    ''' <summary>Runs SQL through psql on the site's database; what it prints, unaligned.</summary>
    Public Function Sql(ByVal text As String) As String
        Dim info As New ProcessStartInfo("psql", "-qAt -h localhost -U cas -d cas -v ON_ERROR_STOP=1") With {
            .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        info.Environment("PGPASSWORD") = "cas"
        Using p As Process = Process.Start(info)
            p.StandardInput.Write(text)
            p.StandardInput.Close()
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New Exception(p.StandardError.ReadToEnd())
            Return output.Trim()
        End Using
    End Function

    ''' <summary>Makes batch no of HO1 anew, with the given insurer, TPA and customer codes (NULL for none)
    ''' and two bills: B{no}A of 1200.50 (200 paid by the patient) and B{no}B of 500.</summary>
    Public Sub MakeBatch(ByVal no As Long, ByVal insurer As String, ByVal tpa As String, ByVal customer As String)
        Sql($"DELETE FROM INS_ECLAIMBILL WHERE INN_SUBNO = {no}; DELETE FROM INS_ECLAIMSUB WHERE INN_SUBNO = {no};
              INSERT INTO INS_ECLAIMSUB (INN_SUBNO, INC_HOCODE, IND_SUBFROM, IND_SUBTO, INC_INSCODE, INC_TPACODE, INC_CUSTCODE)
              VALUES ({no}, 'HO1', '2026-12-01', '2026-12-10', {insurer}, {tpa}, {customer});
              INSERT INTO INS_ECLAIMBILL (INN_SUBNO, INC_BILLNO, IND_BILLDATE, INC_IPNO, INC_PTNO, INC_PATIENTNAME, INC_POCODE, INN_NETAMOUNT, INN_PTPAYABLE, INN_CREDITAMOUNT)
              VALUES ({no}, 'B{no}A', '2026-12-02', 'IP{no}', 'PT{no}A', 'JOHN SMITH', 'CCN{no}', 1200.50, 200, 1000.50),
                     ({no}, 'B{no}B', '2026-12-03', '', 'PT{no}B', 'MARY JONES', '', 500, 0, 500);")
    End Sub

    ''' <summary>An insurer ('I') or TPA ('T') of that code, name and mail address, made anew.</summary>
    Public Sub MakeCompany(ByVal code As String, ByVal type As String, ByVal name As String, ByVal email As String, Optional ByVal emailReq As String = "Y")
        Sql($"INSERT INTO INS_COMPANY VALUES ('{code}', '{name}', '{type}', '1 Park Street', '', '0401234', '{email}', '{emailReq}')
              ON CONFLICT (INC_CODE) DO UPDATE SET INC_DESC = EXCLUDED.INC_DESC, INC_EMAIL = EXCLUDED.INC_EMAIL, INC_EMAILREQ = EXCLUDED.INC_EMAILREQ;")
    End Sub

    ''' <summary>The mails in the maildir that were sent to that address.</summary>
    Public Function MailsTo(ByVal address As String) As List(Of String)
        Dim dir As String = Path.Combine(Root, "var", "mail", "new")
        Return Directory.GetFiles(dir).Select(Function(f) File.ReadAllText(f)).Where(Function(m) m.Contains("To: " & address & vbLf)).ToList()
    End Function
End Module

''' <summary>A page the site answered, with the form fields that a browser would post back.</summary>
Public Class FormPage
    Public ReadOnly Html As String
    Public ReadOnly Fields As New Dictionary(Of String, String)

    Public Sub New(ByVal html As String)
        Me.Html = html
        For Each input As Match In Regex.Matches(html, "<input ([^>]*)>")
            Dim attributes As New Dictionary(Of String, String)
            For Each attribute As Match In Regex.Matches(input.Groups(1).Value, "(\w+)=""([^""]*)""")
                attributes(attribute.Groups(1).Value) = WebUtility.HtmlDecode(attribute.Groups(2).Value)
            Next
            If attributes.ContainsKey("name") AndAlso Not {"submit", "file", "checkbox"}.Contains(attributes.GetValueOrDefault("type")) Then
                Fields(attributes("name")) = attributes.GetValueOrDefault("value", "")
            End If
        Next
    End Sub

    Public Shared Function Open(ByVal client As HttpClient, ByVal url As String) As FormPage
        Return New FormPage(client.GetStringAsync(url).Result)
    End Function

    ''' <summary>Posts the form back with these "name=value" fields too (the button pressed, the boxes ticked,
    ''' what was typed), and a file in txt_fileupload when one is given.</summary>
    Public Function Post(ByVal client As HttpClient, ByVal url As String, ByVal file As String, ParamArray typed() As String) As FormPage
        Dim content As New MultipartFormDataContent()
        Dim values As New Dictionary(Of String, String)(Fields)
        For Each pair As String In typed
            values(pair.Split("="c)(0)) = pair.Substring(pair.IndexOf("="c) + 1)
        Next
        For Each pair In values
            content.Add(New StringContent(pair.Value), pair.Key)
        Next
        If file IsNot Nothing Then content.Add(New ByteArrayContent(IO.File.ReadAllBytes(file)), "txt_fileupload", Path.GetFileName(file))
        Return New FormPage(client.PostAsync(url, content).Result.Content.ReadAsStringAsync().Result)
    End Function

    ''' <summary>The row of the grid that holds that bill no.</summary>
    Public Function GridRow(ByVal billNo As String) As String
        Return Regex.Matches(Html, "<tr>.*?</tr>", RegexOptions.Singleline).Select(Function(m) m.Value).Single(Function(r) r.Contains("<td>" & billNo & "</td>"))
    End Function
End Class
