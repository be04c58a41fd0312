Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>A hospital with the mail settings it sends from.</summary>
    Public Class HospitalDto
        Public Property HospitalName As String
        Public Property HospitalAddress1 As String
        Public Property HospitalAddress2 As String
        Public Property HospitalAddress3 As String
        Public Property HospitalAddress4 As String
        ''' <summary>
        ''' Set by HospitalBLL.Retrieve from HOC_MAILSERVER; the four below come from HOC_MAILPORT,
        ''' HOC_MAILID, HOC_MAILPWD and HOC_SSL.
        ''' </summary>
        Public Property mailserverip As String
        ''' <summary>
        ''' An Integer, so Retrieve fails unless HOC_MAILPORT converts to a number.
        ''' </summary>
        Public Property smtpport As Integer
        Public Property flashmail As String
        Public Property mailidpwd As String
        Public Property sslenable As String
    End Class
End Namespace
