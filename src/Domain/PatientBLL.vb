Namespace Cylaza.Mediware.CAS.Domain
    Public Class PatientBLL
        'The patient's pay scheme of scheme sc_code in hospital mh.
        Public Function GetPatientPayScheme(ByVal PtNo As String, ByVal sc_code As String, ByVal mh As String) As DataTable
            Return GetDataTable("SELECT ptd_validto FROM patient_payscheme WHERE pt_no = @p0 AND sc_code = @p1 AND mhcode = @p2", PtNo, sc_code, mh)
        End Function
    End Class
End Namespace
