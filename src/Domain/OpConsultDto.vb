Namespace Cylaza.Mediware.CAS.Domain
    ' One outpatient consultation: the visit of a patient to a doctor.
    Public Class OpConsultDto
        Public Property OpnKey As Long
        Public Property DoctorCode As String
        Public Property VisitSlNo As String
        Public Property PatientNo As String
        Public Property UserCode As String
        Public Property VisitDate As Date
    End Class
End Namespace
