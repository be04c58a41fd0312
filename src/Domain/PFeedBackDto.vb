Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>
    ''' Has no members; it carries no fields or behaviour of its own.
    ''' </summary>
    Public Class PFeedBackDto
    End Class
End Namespace
