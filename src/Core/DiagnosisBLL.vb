Namespace Cylaza.Mediware.CAS.Core
    ' The antenatal card only creates one.
    Public Class DiagnosisBLL
    End Class
End Namespace
