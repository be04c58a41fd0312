Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>
    ''' Reads the hospitals of a criteria's code, with their address lines and mail settings, from
    ''' the HOSPITAL table.
    ''' </summary>
    Public Class HospitalBLL
        Private ReadOnly _db As New ClassDbFunctions

        ''' <summary>The hospitals of the criteria, with the mail settings they send from.</summary>
        Public Function Retrieve(ByVal criteria As Criteria) As List(Of HospitalDto)
            ' A Nothing hospital code compares as NULL in SQL, so it matches no row and the list
            ' comes back empty.
            Dim dt As DataTable = _db.GetDataTable("SELECT * FROM HOSPITAL WHERE HOC_CODE = @ho", New NpgsqlParameter("ho", criteria.HoCode))
            ' Columns are assigned by implicit conversion, so HOC_MAILPORT must convert to
            ' Integer.
            Return (From row As DataRow In dt.Rows
                    Select New HospitalDto With {
                        .HospitalName = row("HOC_NAME"), .HospitalAddress1 = row("HOC_ADD1"), .HospitalAddress2 = row("HOC_ADD2"),
                        .HospitalAddress3 = row("HOC_ADD3"), .HospitalAddress4 = row("HOC_ADD4"),
                        .mailserverip = row("HOC_MAILSERVER"), .smtpport = row("HOC_MAILPORT"), .flashmail = row("HOC_MAILID"),
                        .mailidpwd = row("HOC_MAILPWD"), .sslenable = row("HOC_SSL")}).ToList()
        End Function
    End Class
End Namespace
