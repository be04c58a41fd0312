Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>What the BLLs select by: the hospital that the signed-in user works in.</summary>
    Public Class Criteria
        Public HoCode As String

        ''' <summary>Fills the criteria from the session that the sign-in set.</summary>
        Public Function GetCriteria() As Criteria
            HoCode = HttpContext.Current.Session("HoCode")
            Return Me
        End Function
    End Class
End Namespace
