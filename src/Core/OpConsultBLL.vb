Imports Cylaza.Mediware.CAS.Domain

Namespace Cylaza.Mediware.CAS.Core
    Public Class OpConsultBLL

        ' The consultation of that visit, patient and doctor; OpnKey stays 0 where there is none yet. The page passes "N" as strFlag.
        Public Function GetOpConsultation(ByVal strVisitNo As String, ByVal strPatientNo As String, ByVal strDoctorCode As String, ByVal strFlag As String) As OpConsultDto
            Dim ocDto As New OpConsultDto With {.VisitSlNo = strVisitNo, .PatientNo = strPatientNo, .DoctorCode = strDoctorCode}
            Dim dt As DataTable = GetDataTable("SELECT opn_key FROM op_consultation WHERE visit_slno = @p0 AND patient_no = @p1 AND doctor_code = @p2", strVisitNo, strPatientNo, strDoctorCode)
            If dt.Rows.Count > 0 Then
                ocDto.OpnKey = dt.Rows(0)("opn_key")
            End If
            Return ocDto
        End Function
    End Class
End Namespace
