Namespace Cylaza.Mediware.CAS.Domain
    ' One row of the investigations grid.
    Public Class ObstetricsRemarks
        ''' <summary>
        ''' Stored in ord_date; Date.MinValue saves as NULL.
        ''' </summary>
        Public Property ORD_DATE As Date
        Public Property ORC_HAEMOGLOBIN As String
        Public Property ORC_PLATELET As String
        Public Property ORC_BT As String
        Public Property ORC_CT As String
        Public Property ORC_HBSAG As String
        Public Property ORC_VRDL As String
        Public Property ORC_HIV As String
        Public Property ORC_TSH As String
        Public Property ORC_GTT As String
        Public Property ORC_RBS As String
        ''' <summary>
        ''' A String that SaveAntenatalCard never reads; each row takes the saved consultation's key
        ''' instead.
        ''' </summary>
        Public Property OPN_KEY As String
        ''' <summary>
        ''' Rows with this set are left out when the card is saved.
        ''' </summary>
        Public Property Removed As Boolean
    End Class
End Namespace
