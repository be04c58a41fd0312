Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>
    ''' Declares no members, so it holds no state and no behaviour.
    ''' </summary>
    Public Class PhyFileBLL
    End Class
End Namespace
