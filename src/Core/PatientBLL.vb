Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>
    ''' Patient lookups. RetrieveAsDt turns a Criteria into a parameterised query on PATIENT.
    ''' </summary>
    Public Class PatientBLL
        ' the PATIENT column behind each search field
        Private Shared ReadOnly Columns As New Dictionary(Of String, String) From {
            {"PtNo", "PT_NO"}, {"PtMobile", "PTC_MOBILE"}, {"PtFullName", "PTC_PTNAME"}, {"PtGender", "PTC_GENDER"},
            {"PtDOB", "PTD_DOB"}, {"PtEmail", "PTC_EMAIL"}, {"PtNationality", "PTC_NATIONALITY"}}

        ''' <summary>
        ''' the stored form of a typed patient number
        ''' </summary>
        Public Function PatientNumberConvert(ByVal PatientNo As String) As String
            ' Trims and upper-cases the text, so " p001 " becomes "P001".
            Return PatientNo.Trim.ToUpper
        End Function

        ''' <summary>
        ''' patients that match every criterion: "=" exactly, "LIKE" anywhere in the value, in any case
        ''' </summary>
        Public Function RetrieveAsDt(ByVal Criteria As Domain.Criteria, ByVal sOption1 As String, ByVal sOption2 As String) As DataTable
            Dim Sql As String = "SELECT PT_NO AS ""PtNo"", PTC_PTNAME AS ""PtFullName"", PTC_GENDER AS ""PtGender"", " &
                "date_part('year', age(PTD_DOB))::int AS ""PtAge"", PTC_MOBILE AS ""PtMobile"", PTC_EMAIL AS ""PtEmail"", " &
                "PTC_NATIONALITY AS ""PtNationality"" FROM PATIENT"
            Dim Values As New List(Of Object)
            For Each Item In Criteria.Items
                ' The first item opens the WHERE clause and its Conjunction is ignored. Later
                ' items are joined by their own Conjunction.
                Sql &= If(Values.Count = 0, " WHERE ", " " & Item.Conjunction & " ")
                If Item.Comparison = "LIKE" Then
                    ' Example: PtNo "=" "P001" followed by PtFullName "LIKE" "ann" gives WHERE
                    ' PT_NO = @p0 AND upper(PTC_PTNAME) LIKE '%' || upper(@p1) || '%', with the
                    ' values P001 and ann.
                    Sql &= "upper(" & Columns(Item.Field) & ") LIKE '%' || upper(@p" & Values.Count & ") || '%'"
                Else
                    ' Field must be a key of Columns or the dictionary lookup throws. Comparison
                    ' is written into the SQL as given.
                    Sql &= Columns(Item.Field) & " " & Item.Comparison & " @p" & Values.Count
                End If
                ' The value is added after its text is built, so each @p number equals the value's
                ' position in the list.
                Values.Add(Item.Value)
            Next
            Return GetDataTable(Sql & " ORDER BY PT_NO", Values.ToArray)
        End Function

        Public Function GetPatientById(ByVal PtNo As String, ByVal sOption1 As String, ByVal sOption2 As String, ByVal sOption3 As String, ByVal sOption4 As String) As DataTable
            Return GetDataTable("SELECT * FROM PATIENT WHERE PT_NO = @p0", PtNo)
        End Function
    End Class

End Namespace
