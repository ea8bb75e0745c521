Imports Cylaza.Mediware.CAS.Domain

Namespace Cylaza.Mediware.CAS.Core
    Public Class SettingsBLL

        ' A doctor's settings: none are kept for the antenatal card.
        Public Function GetDoctorSettings(ByVal strDoctorCode As String) As DoctorSettingsDto
            Return New DoctorSettingsDto
        End Function
    End Class
End Namespace
