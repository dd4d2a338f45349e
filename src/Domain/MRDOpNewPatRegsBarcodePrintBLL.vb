Namespace Cylaza.Mediware.CAS.Domain
    Public Class MRDOpNewPatRegsBarcodePrintBLL
        'One row for the patient PtNo, with the doctor Doc and the patient's insurance ins; a missing lookup leaves its fields empty.
        Public Function GetPatientDetlBarcode(ByVal PtNo As String, ByVal Vscslno As String, ByVal Doc As String, ByVal mh As String, ByVal Type As String, ByVal ins As String) As DataTable
            ' The doctor and insurance joins compare against the arguments, and insurance must
            ' also belong to this patient. An unknown Doc or ins therefore only nulls those
            ' columns. The query returns no row only when PtNo matches no patient.
            Return GetDataTable("SELECT p.*, d.doc_name, r.rec_desc, i.inc_desc, i.ins_policyno, s.scc_desc, s.sac_alias FROM patient p" &
                " LEFT JOIN doctor d ON d.doc_code = @p1" &
                " LEFT JOIN relation r ON r.rec_code = p.rec_code" &
                " LEFT JOIN patient_insurance i ON i.ins_no = @p2 AND i.pt_no = p.pt_no" &
                " LEFT JOIN scheme s ON s.sc_code = p.sc_code" &
                " WHERE p.pt_no = @p0", PtNo, Doc, ins)
        End Function

        Public Sub UpdateCardPrintFlag(ByVal PtNo As String)
            ' Sets only the card flag. An unknown PtNo updates zero rows without error.
            ExecuteNonQuery("UPDATE patient SET ptc_cardprinted = TRUE WHERE pt_no = @p0", PtNo)
        End Sub

        Public Sub UpdateBarcodeFlag(ByVal PtNo As String)
            ' The barcode counterpart of UpdateCardPrintFlag; the tests expect each print type to
            ' set only its own flag.
            ExecuteNonQuery("UPDATE patient SET ptc_barcodeprinted = TRUE WHERE pt_no = @p0", PtNo)
        End Sub
    End Class
End Namespace
