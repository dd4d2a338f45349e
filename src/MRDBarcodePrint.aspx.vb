Imports Cylaza.Mediware.CAS.Domain

Partial Public Class MRD_MRDBarcodePrint
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' When the request carries a PtNo value, looks up patient details through the barcode business
    ''' layer, marks the patient's card or barcode as printed, and writes each returned row as one
    ''' tab-separated plain-text line. The vscslno, docode, type, mhcode and insno request values go
    ''' straight to that lookup, and type also chooses which print flag is updated. Dates are
    ''' formatted through the shared GenFunction instance. For rows that have a scheme code, a
    ''' second lookup through PatientBLL supplies the scheme's valid-to date as the last field.
    ''' </summary>
    Dim _genFun As New GenFunction

    ''' <summary>
    ''' Without a PtNo value nothing is queried, no flag is updated and no rows are written by this
    ''' handler.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim PatientBarCodeBLL As New MRDOpNewPatRegsBarcodePrintBLL
        Dim PatientList As New DataTable
        ' Every parameter starts as an empty string, so a value missing from the request reaches
        ' the lookup as "" rather than Nothing.
        Dim PtNo As String = ""
        Dim Type As String = ""
        Dim Doc As String = ""
        Dim Vscslno As String = ""
        Dim mh As String = ""
        Dim ins As String = ""
        Dim _patientbll As New PatientBLL
        ' Request(...) searches the query string, form, cookies and server variables in turn, so
        ' the parameters may arrive by either GET or POST.
        If Not IsNothing(Request("PtNo")) Then
            PtNo = Trim(Request("PtNo"))

            If Not IsNothing(Request("vscslno")) Then
                Vscslno = Trim(Request("vscslno"))
            End If

            If Not IsNothing(Request("docode")) Then
                Doc = Trim(Request("docode"))
            End If

            If Not IsNothing(Request("type")) Then
                Type = Trim(Request("type"))
            End If

            If Not IsNothing(Request("mhcode")) Then
                mh = Trim(Request("mhcode"))
            End If

            If Not IsNothing(Request("insno")) Then
                ins = Trim(Request("insno"))
            End If

            PatientList = PatientBarCodeBLL.GetPatientDetlBarcode(PtNo, Vscslno, Doc, mh, Type, ins)
            With Response
                ' The output is plain text with nosniff, so a browser will not treat the
                ' tab-separated rows as HTML.
                .ContentType = "text/plain"
                .AddHeader("X-Content-Type-Options", "nosniff")
                If Not IsNothing(PatientList) Then
                    If (PatientList.Rows.Count > 0) Then
                        ' Only "D" updates the card print flag; any other value, including an
                        ' empty one, updates the barcode flag. The flag is set once per request,
                        ' before any row is written, and only when the lookup returned at least
                        ' one row.
                        If Type = "D" Then
                            PatientBarCodeBLL.UpdateCardPrintFlag(PtNo)
                        Else
                            PatientBarCodeBLL.UpdateBarcodeFlag(PtNo)
                        End If
                        ' The field order is positional: a reader splitting on tabs depends on it,
                        ' so adding or removing a field shifts every later column. Each row ends
                        ' with a newline and no trailing tab.
                        For i As Integer = 0 To PatientList.Rows.Count - 1
                            .Write(PatientList.Rows(i).Item("pt_no"))
                            .Write("" & ControlChars.Tab & "")
                            .Write(PatientList.Rows(i).Item("ptc_ptname"))
                            .Write("" & ControlChars.Tab & "")
                            .Write(_genFun.GetDateString(PatientList.Rows(i).Item("ptd_date"), "dd/MM/yyyy"))
                            .Write("" & ControlChars.Tab & "")
                            .Write(PatientList.Rows(i).Item("PTC_DESC"))
                            .Write("" & ControlChars.Tab & "")
                            .Write(PatientList.Rows(i).Item("ptc_sex"))
                            .Write("" & ControlChars.Tab & "")
                            ' A null birth date writes an empty field, but its tab separator is
                            ' still written, so the later columns keep their positions.
                            If Not IsDBNull(PatientList.Rows(i).Item("PTD_DOB")) Then
                                .Write(_genFun.GetDateString(PatientList.Rows(i).Item("PTD_DOB"), "dd/MM/yyyy"))
                            Else
                                .Write("")
                            End If
                            .Write("" & ControlChars.Tab & "")
                            ' PadLeft only widens short values, so 5 becomes "05D" while 123 stays
                            ' "123D". A DBNull's ToString is empty, which gives "00D".
                            .Write(PatientList.Rows(i).Item("PTN_DAYAGE").ToString.PadLeft(2, "0") & "D") 'Day Age
                            .Write("" & ControlChars.Tab & "")
                            .Write(PatientList.Rows(i).Item("PTN_MONTHAGE").ToString.PadLeft(2, "0") & "M") 'Month Age
                            .Write("" & ControlChars.Tab & "")
                            .Write(PatientList.Rows(i).Item("PTN_YEARAGE").ToString.PadLeft(2, "0") & "Y") 'Year Age
                            .Write("" & ControlChars.Tab & "")
                            .Write(PatientList.Rows(i).Item("PTC_LOADD1"))
                            .Write("" & ControlChars.Tab & "")
                            .Write(PatientList.Rows(i).Item("PTC_LOADD2"))
                            .Write("" & ControlChars.Tab & "")
                            .Write(PatientList.Rows(i).Item("PTC_LOADD3"))
                            .Write("" & ControlChars.Tab & "")
                            .Write(PatientList.Rows(i).Item("PTC_LOADD4"))
                            .Write("" & ControlChars.Tab & "")
                            .Write(PatientList.Rows(i).Item("PTC_LOPIN"))
                            .Write("" & ControlChars.Tab & "")
                            .Write(PatientList.Rows(i).Item("PTC_LOPHONE"))
                            .Write("" & ControlChars.Tab & "")
                            .Write(PatientList.Rows(i).Item("PTC_PRADD1"))
                            .Write("" & ControlChars.Tab & "")
                            .Write(PatientList.Rows(i).Item("PTC_PRADD2"))
                            .Write("" & ControlChars.Tab & "")
                            .Write(PatientList.Rows(i).Item("PTC_PRADD3"))
                            .Write("" & ControlChars.Tab & "")
                            .Write(PatientList.Rows(i).Item("PTC_PRADD4"))
                            .Write("" & ControlChars.Tab & "")
                            .Write(PatientList.Rows(i).Item("PTC_PRPIN"))
                            .Write("" & ControlChars.Tab & "")
                            .Write(PatientList.Rows(i).Item("PTC_PRPHONE"))
                            .Write("" & ControlChars.Tab & "")
                            .Write(PatientList.Rows(i).Item("ptc_nationality"))
                            .Write("" & ControlChars.Tab & "")
                            .Write(PatientList.Rows(i).Item("CFC_PASSPORTNO"))
                            .Write("" & ControlChars.Tab & "")
                            .Write(PatientList.Rows(i).Item("doc_name"))
                            .Write("" & ControlChars.Tab & "")
                            .Write(PatientList.Rows(i).Item("REC_DESC"))
                            .Write("" & ControlChars.Tab & "")
                            ' REC_DESC appears twice in each row: first alone, then here joined to
                            ' PTC_RELATION with a space. PTC_PRADD4 and PTC_PRPIN likewise repeat
                            ' in the next two columns.
                            .Write(PatientList.Rows(i).Item("REC_DESC") & " " & PatientList.Rows(i).Item("PTC_RELATION"))
                            .Write("" & ControlChars.Tab & "")
                            .Write(PatientList.Rows(i).Item("PTC_PRADD4"))
                            .Write("" & ControlChars.Tab & "")
                            .Write(PatientList.Rows(i).Item("PTC_PRPIN"))
                            .Write("" & ControlChars.Tab & "")
                            ' A literal [] fills this column in every row.
                            .Write("[]")
                            .Write("" & ControlChars.Tab & "")
                            .Write(PatientList.Rows(i).Item("INC_DESC"))
                            .Write("" & ControlChars.Tab & "")
                            .Write(PatientList.Rows(i).Item("ins_policyno"))
                            .Write("" & ControlChars.Tab & "")
                            ' Concatenating with "" makes Visual Basic convert the value to a
                            ' string, and it treats DBNull as empty there, so null columns from
                            ' this point on print as blanks.
                            .Write(PatientList.Rows(i).Item("PTC_MRDSERNO") & "")
                            .Write("" & ControlChars.Tab & "")
                            .Write(PatientList.Rows(i).Item("FIRSTNAME") & "")
                            .Write("" & ControlChars.Tab & "")
                            .Write(PatientList.Rows(i).Item("MIDDLENAME") & "")
                            .Write("" & ControlChars.Tab & "")
                            .Write(PatientList.Rows(i).Item("LASTNAME") & "")
                            .Write("" & ControlChars.Tab & "")
                            .Write(PatientList.Rows(i).Item("sac_alias") & "")
                            .Write("" & ControlChars.Tab & "")
                            .Write(PatientList.Rows(i).Item("ptc_civilcardno") & "")
                            .Write("" & ControlChars.Tab & "")
                            .Write(PatientList.Rows(i).Item("ptc_mobile") & "")
                            .Write("" & ControlChars.Tab & "")
                            .Write(PatientList.Rows(i).Item("SCC_DESC") & "")
                            .Write("" & ControlChars.Tab & "")
                            ' Pvalidto is reset for each row. It stays empty when the row has no
                            ' sc_code, when the scheme lookup returns nothing or no rows, or when
                            ' its valid-to date is null.
                            Dim Pvalidto As String = ""
                            If Not IsDBNull(PatientList.Rows(i).Item("sc_code")) Then
                                ' This runs one extra query per row that has a scheme code. It
                                ' combines the request's PtNo and mhcode with the row's sc_code,
                                ' and only the first returned row is read.
                                Dim dtPatPayScheme As DataTable = _patientbll.GetPatientPayScheme(PtNo, PatientList.Rows(i).Item("sc_code").ToString, mh)
                                If (Not dtPatPayScheme Is Nothing) Then
                                    If (dtPatPayScheme.Rows.Count > 0) Then
                                        If Not IsDBNull(dtPatPayScheme.Rows(0).Item("Ptd_Validto")) Then
                                            Pvalidto = _genFun.GetDateString(dtPatPayScheme.Rows(0).Item("Ptd_Validto"), "dd/MM/yyyy")
                                        End If
                                    End If
                                End If
                            End If
                            .Write(Pvalidto)

                            ' vbNewLine ends the row, so each patient record occupies exactly one
                            ' line of the response.
                            .Write(vbNewLine)
                        Next
                    End If
                End If
            End With
        End If

    End Sub
End Class
