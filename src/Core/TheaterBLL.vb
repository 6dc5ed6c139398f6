Namespace Cylaza.Mediware.CAS.Core

    Public Class TheaterBLL

        ''' <summary>
        ''' that admission of the patient, discharged or not
        ''' </summary>
        Public Function GetInPatientListDisch(ByVal PtNo As String, ByVal IpNo As String) As DataTable
            Return GetDataTable(InPatientBLL.AdmissionSql & "PT_NO = @p0 AND IP_NO = @p1", PtNo, IpNo)
        End Function

        ''' <summary>
        ''' the patient's OP visits, newest first
        ''' </summary>
        Public Function GetVisitKey(ByVal PtNo As String, ByVal VisitDate As Date) As DataTable
            Return GetDataTable("SELECT VSC_SLNO, VSD_DATE FROM OP_VISIT WHERE PT_NO = @p0 ORDER BY VSD_DATE DESC, VSC_SLNO DESC", PtNo)
        End Function

        ''' <summary>
        ''' opens a new OP visit for the patient today and returns its number
        ''' </summary>
        Public Function DirectBill(ByVal PtNo As String, ByVal DoctorCode As String, ByVal HoCode As String) As String
            Return GetDataTable("INSERT INTO OP_VISIT (PT_NO, VSD_DATE, US_CODE, HO_CODE) VALUES (@p0, CURRENT_DATE, @p1, @p2) RETURNING VSC_SLNO",
                                PtNo, DoctorCode, HoCode).Rows(0)("VSC_SLNO")
        End Function

        ''' <summary>
        ''' the surgery entries that meet the condition, which is appended to the WHERE clause
        ''' </summary>
        Public Function GetSurgeryEntrySearchData(ByVal CriteriaCond As String) As DataTable
            Return GetDataTable("SELECT SURGERY_ENTRY.SRD_DATE, SURGERY_ENTRY.SR_SLNO, CASE WHEN SURGERY_ENTRY.IP_NO IS NULL THEN 'OP' ELSE 'IP' END AS ""Type"", " &
                "PATIENT.PT_NO, PATIENT.PTC_PTNAME AS ""PtName"", SURGERY_MASTER.SRC_DESC, SURGEON.USC_NAME, SURGERY_ENTRY.SRC_CANCEL, " &
                "SURGERY_ENTRY.IP_NO, SURGERY_ENTRY.VSC_SLNO, SURGERY_ENTRY.SR_CODE, SURGERY_ENTRY.TH_CODE FROM SURGERY_ENTRY " &
                "JOIN PATIENT ON PATIENT.PT_NO = SURGERY_ENTRY.PT_NO JOIN SURGERY_MASTER ON SURGERY_MASTER.SR_CODE = SURGERY_ENTRY.SR_CODE " &
                "JOIN SURGEON ON SURGEON.US_CODE = SURGERY_ENTRY.US_CODE WHERE 1 = 1 " & CriteriaCond & " ORDER BY SURGERY_ENTRY.SRD_DATE DESC, SURGERY_ENTRY.SR_SLNO")
        End Function
    End Class

End Namespace
