Namespace Cylaza.Mediware.CAS.Domain
    ' One row of the antenatal course grid.
    Public Class AntenatalCourseDTO
        ''' <summary>
        ''' A date left at Date.MinValue is stored as NULL.
        ''' </summary>
        Public Property Coursedate As Date
        ''' <summary>
        ''' Nullable, so an empty weight is stored as NULL.
        ''' </summary>
        Public Property Weight As Decimal?
        Public Property BP As String
        Public Property UT As String
        Public Property Presentation As String
        Public Property FH As String
        Public Property OnExamination As String
        Public Property Advice As String
        ''' <summary>
        ''' Rows with this set are skipped by SaveAntenatalCard.
        ''' </summary>
        Public Property Removed As Boolean
    End Class
End Namespace
