Namespace Cylaza.Mediware.CAS.Core
    Public Class SettingsBLL
        ''' <summary>The FTP store of the signed-in hospital.</summary>
        Public Function GetHospitalSettings() As HospitalSettingsDto
            ' Rows(0) needs a HOSPITAL row for the session's hospital code; with none, or no code
            ' in the session, it throws IndexOutOfRangeException.
            Dim row As DataRow = New ClassDbFunctions().GetDataTable("SELECT HOC_FTPPATH, HOC_FTPUSER, HOC_FTPPWD FROM HOSPITAL WHERE HOC_CODE = @ho",
                                                                    New NpgsqlParameter("ho", New Criteria().GetCriteria().HoCode)).Rows(0)
            ' Copies the three FTP columns as they are, password included, into the settings
            ' object.
            Return New HospitalSettingsDto With {.FtpImagePath = row("HOC_FTPPATH"), .FtpUserName = row("HOC_FTPUSER"), .FtpPassword = row("HOC_FTPPWD")}
        End Function
    End Class
End Namespace
