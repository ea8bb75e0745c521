Namespace Cylaza.Mediware.CAS.Domain
    ' The antenatal card of one consultation with its course and investigation rows.
    Public Class AntenatalDTO
        ''' <summary>
        ''' Both lists start empty instead of Nothing, so SaveAntenatalCard can loop over them for a
        ''' card without rows.
        ''' </summary>
        Public Property lstAntenatalcourse As New List(Of AntenatalCourseDTO)
        Public Property ObsterticsRemarksList As New List(Of ObstetricsRemarks)
        ''' <summary>
        ''' Stored in and_phyexamdate. Like LMP and EDD, a date left at Date.MinValue saves as NULL.
        ''' </summary>
        Public Property UPT As Date
        Public Property LMP As Date
        Public Property EDD As Date
        ''' <summary>
        ''' An Integer, so an unset count saves as 0, not NULL.
        ''' </summary>
        Public Property TotalAbortions As Integer
        Public Property TotallivBirth As Integer
        ''' <summary>
        ''' Stored in anc_maturity.
        ''' </summary>
        Public Property ML As String
        ''' <summary>
        ''' Stored in menstrual.
        ''' </summary>
        Public Property PastMc As String
        Public Property HusName As String
        Public Property Gravida As String
        Public Property Para As String
        Public Property BG_CODE As String
        Public Property ICT As String
        Public Property ANC_MARITALHIST As String
        Public Property USFL As String
        Public Property ANC_USG1 As String
        Public Property ANC_USG2 As String
        Public Property ANC_USG3 As String
        Public Property ANC_USG4 As String
        Public Property ANC_USG5 As String
        ''' <summary>
        ''' Stored in anc_medicalhist.
        ''' </summary>
        Public Property MedicalHistory As String
        Public Property ANC_PASTSURGICAL As String
        Public Property ANC_ALLERGIES As String
        ''' <summary>
        ''' Stored in anc_others.
        ''' </summary>
        Public Property DisccusionOthers As String
        ''' <summary>
        ''' Stored in da_antenotes.
        ''' </summary>
        Public Property AntenatalNotes As String
        Public Property ANC_REVIEW As String
        Public Property ANC_OBSTETRICSCHART As String
    End Class
End Namespace
