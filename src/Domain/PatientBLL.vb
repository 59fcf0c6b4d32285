Imports Cylaza.Sysatro.CAS.Core
Imports Npgsql

Namespace Cylaza.Sysatro.CAS.Domain

    Public Class PatientBLL
        ''' <summary>The patient's row, with PtAge in whole years from PTD_DOB.</summary>
        Public Function GetPatientById(ByVal ptNo As String, ByVal a As String, ByVal b As String, ByVal c As String, ByVal d As String) As DataTable
            ' age() gives the interval from ptd_dob to today and date_part takes its whole years,
            ' so a patient one day short of a birthday still shows the lower age; a null ptd_dob
            ' gives a null ptage.
            Return Fill("SELECT pt_no, ptc_ptname, ptc_loadd1, ptc_loadd2, ptc_loadd3, ptc_loadd4, ptc_sex, " &
                        "date_part('year', age(ptd_dob))::integer AS ptage, ptd_dob, ptc_email, ptc_mobile, bloodgroup " &
                        "FROM patient WHERE pt_no = @p0", ptNo)
        End Function
    End Class

    Public Class DiagnosisBLL
        Public Function LoadDiagnosis(ByVal ptNo As String, ByVal visit As Integer, ByVal a As String, ByVal b As String) As DataTable
            Return Fill("SELECT icd_desc, icd_code, icd_level, icd_type FROM diagnosis WHERE pt_no = @p0 ORDER BY icd_level, icd_code", ptNo)
        End Function
    End Class

    Public Class ImmunizationBLL
        Public Function LoadImmunization(ByVal ptNo As String, ByVal a As String, ByVal b As Boolean, ByVal c As Boolean, ByVal d As String, ByVal e As String) As DataTable
            ' ORDER BY uses the qualified i.given_date, so rows sort by the stored date rather
            ' than the DD/MM/YYYY text of the output column with that name; the outer users join
            ' keeps entries whose user is unknown.
            Return Fill("SELECT i.vaccination, to_char(i.given_date, 'DD/MM/YYYY') AS given_date, u.username AS usc_name, " &
                        "to_char(i.end_duedate, 'DD/MM/YYYY') AS end_duedate, i.nurse_remarks " &
                        "FROM immunization i LEFT JOIN users u ON u.usercode = i.usercode WHERE i.pt_no = @p0 ORDER BY i.given_date", ptNo)
        End Function
    End Class

    Public Class UserProfileBLL
        Public Function GetDatatable(ByVal condition As String) As DataTable
            Return Fill("SELECT usercode, username FROM users ORDER BY usercode")
        End Function
    End Class

    Public Class DoctorDto
        Public Property DocName As String
        Public Property DocQualification As String
        Public Property Speciality As String
    End Class

    Public Class DoctorBLL
        ''' <summary>The doctors that meet the criteria, whose fields are the doctor table's columns.</summary>
        Public Function Retrieve(ByVal criteria As Criteria) As List(Of DoctorDto)
            Dim doctors As New List(Of DoctorDto)
            Using command As New NpgsqlCommand()
                ' ToWhere runs while the SQL is built and adds p0, p1 and so on to this same
                ' command, so the parameters exist before Fill executes it; criteria field and
                ' operator text go into the SQL as written, and empty criteria add no WHERE and
                ' return every doctor.
                command.CommandText = "SELECT docname, docqualification, speciality FROM doctor" & criteria.ToWhere(command) & " ORDER BY docode"
                For Each row As DataRow In Fill(command).Rows
                    ' A null column gives "" because DBNull.ToString returns an empty string.
                    doctors.Add(New DoctorDto With {.DocName = row("docname").ToString(), .DocQualification = row("docqualification").ToString(), .Speciality = row("speciality").ToString()})
                Next
            End Using
            Return doctors
        End Function
    End Class

End Namespace
