Namespace Cylaza.Mediware.CAS.Core
    Public Class BloodBankBLL

        ' The blood groups of that code and alias; an empty one matches all.
        Public Function GetBloodGroups(ByVal strBGCode As String, ByVal strAlias As String) As DataTable
            Return GetDataTable("SELECT bg_code AS ""BG_Code"", bgc_alias AS ""BGC_Alias"" FROM blood_group WHERE (@p0 = '' OR bg_code = @p0) AND (@p1 = '' OR bgc_alias = @p1)", strBGCode, strAlias)
        End Function
    End Class
End Namespace
