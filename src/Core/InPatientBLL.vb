Namespace Cylaza.Mediware.CAS.Core

    Public Class InPatientBLL
        ''' <summary>
        ''' Callers append their own WHERE condition. TRUNCIPD_DATE is the admission date the
        ''' surgery page compares against.
        ''' </summary>
        Friend Const AdmissionSql As String = "SELECT PT_NO, IP_NO, trunc(IPD_DATE) AS TRUNCIPD_DATE FROM IP_ADMISSION WHERE "

        ''' <summary>
        ''' the patients admitted now and not yet discharged
        ''' </summary>
        Public Function GetInPatientList(ByVal sOption1 As String, ByVal sOption2 As String, ByVal bOption1 As Boolean, ByVal dOption As Date, ByVal bOption2 As Boolean,
                                         ByVal sOption3 As String, ByVal sOption4 As String, ByVal sOption5 As String, ByVal bOption3 As Boolean, ByVal sOption6 As String) As DataTable
            ' Every open admission comes back, and the patient page picks its own patient from
            ' these rows.
            Return GetDataTable(AdmissionSql & "IPD_DISCHARGE IS NULL")
        End Function
    End Class

End Namespace
