Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>How a claim batch (INS_ECLAIMSUB row) was sent.</summary>
    Public Class InsuranceClaimBatchDto
        ''' <summary>
        ''' The INN_SUBNO that UpdateBatchDetails writes; if no row has it, that method returns
        ''' False.
        ''' </summary>
        Public Property BatchNo As Long
        ''' <summary>
        ''' Strings start empty, so fields left unset are written as empty text, not NULL.
        ''' </summary>
        Public Property SendMode As String = ""
        Public Property CositementNo As String = ""
        Public Property CourierName As String = ""
        Public Property DespStatus As String = ""
        Public Property SendDate As Date
        Public Property SendRemarks As String = ""
        Public Property SendUser As String = ""
        Public Property Filename As String = ""
    End Class
End Namespace
