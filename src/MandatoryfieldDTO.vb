Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' Carries one MANDATORYFIELDS row's key (module, screen, field), its MDC_REQ flag and the
    ''' user's code to Updatemandatoryfields.
    ''' </summary>
    Public Class MandatoryfieldDTO
        Public Property MDC_FIELD As String
        Public Property MDC_SCREEN As String
        Public Property MDC_MODULE As String
        Public Property US_CODE As String
        Public Property MDC_REQ As String
        ''' <summary>
        ''' GenerateMandatory runs these statements in list order. A Nothing list fails there.
        ''' </summary>
        Public Property SQL As List(Of GenerateMandatoryDto)
    End Class

    Public Class GenerateMandatoryDto
        Public Property GenerateSql As String
    End Class

End Namespace
