Imports System.IO
Imports System.Net.Http
Imports Npgsql
Imports Xunit

'Asks the page as start.sh serves it; the rows it writes, keyed "UT...", go again at the end of each test.
Public Class BarcodePrintTests
    Implements IDisposable

    Private Const Page As String = "http://127.0.0.1:8080/MRD/MRDBarcodePrint.aspx"
    ''' <summary>
    ''' Reads the site's own MRD connection string from src/Web.config, four directories above the
    ''' build output, so the tests and the page use one database.
    ''' </summary>
    Private Shared ReadOnly ConnectionString As String = XDocument.Load(Path.Combine(AppContext.BaseDirectory, "../../../../src/Web.config")).
        Descendants("add").First(Function(x) x.@name = "MRD").@connectionString
    ''' <summary>
    ''' One client is shared by every test; the page must already be served at Page.
    ''' </summary>
    Private Shared ReadOnly Http As New HttpClient

    Public Sub New()
        ' Removes rows left by an interrupted run before inserting fresh ones.
        Dispose()
        Insert("doctor", "UTD", "Dr Test")
        Insert("relation", "UTR", "S/O")
        Insert("scheme", "UTS", "Test scheme", "TSA")
        ' The values follow the table's column order. The literal #1/2/2026# is month/day, so it
        ' comes back as "02/01/2026". The values 5, 1 and 36 come back as "05D", "01M" and "36Y".
        Insert("patient", "UTP1", "Test Patient", "Test", "M.", "Patient", #1/2/2026#, "Mr", "M", #3/4/1990#, 5, 1, 36,
               "lo1", "lo2", "lo3", "lo4", "lopin", "lophone", "pr1", "pr2", "pr3", "pr4", "prpin", "prphone",
               "Indian", "passport", "civil", "mobile", "mrdser", "UTR", "relation text", "UTS")
        Insert("patient_insurance", "UTI", "UTP1", "Test insurer", "policy")
        ' For mhcode UTMH, this valid-to date appears at the end of the label line as
        ' "30/06/2027".
        Insert("patient_payscheme", "UTP1", "UTS", "UTMH", #6/30/2027#)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Deletes payscheme and insurance rows before patients, and patients before the doctor,
        ' relation and scheme rows. All of them are matched by the one pattern UT%.
        Sql("DELETE FROM patient_payscheme WHERE pt_no LIKE @p0; DELETE FROM patient_insurance WHERE pt_no LIKE @p0;" &
            " DELETE FROM patient WHERE pt_no LIKE @p0; DELETE FROM doctor WHERE doc_code LIKE @p0;" &
            " DELETE FROM relation WHERE rec_code LIKE @p0; DELETE FROM scheme WHERE sc_code LIKE @p0", "UT%")
    End Sub

    ''' <summary>
    ''' Returns the first column of the first row, or Nothing when the statement yields no rows.
    ''' </summary>
    Private Shared Function Sql(ByVal text As String, ByVal ParamArray values() As Object) As Object
        Using con As New NpgsqlConnection(ConnectionString), cmd As New NpgsqlCommand(text, con)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("p" & i, values(i))
            Next
            con.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    'table may name its columns, as "patient (pt_no, ptc_ptname)"; else the values fill them in order.
    Private Shared Sub Insert(ByVal table As String, ByVal ParamArray values() As Object)
        ' Only the values are parameters; the table text is pasted in as given. For example,
        ' Insert("scheme", "UTS", "Test scheme", "TSA") runs INSERT INTO scheme VALUES (@p0, @p1,
        ' @p2).
        Sql("INSERT INTO " & table & " VALUES (" & String.Join(", ", values.Select(Function(v, i) "@p" & i)) & ")", values)
    End Sub

    'The patient's barcode and card flags.
    Private Shared Function Flags(ByVal ptNo As String) As Boolean()
        ' The barcode flag comes first and the card flag second, matching the pairs asserted
        ' below.
        Return Sql("SELECT ARRAY[ptc_barcodeprinted, ptc_cardprinted] FROM patient WHERE pt_no = @p0", ptNo)
    End Function

    <Fact>
    Public Async Function BarcodeLabelAnswersThePatientsLineAndSetsTheBarcodeFlag() As Task
        Dim body As String = Await Http.GetStringAsync(Page & "?PtNo=UTP1&docode=UTD&insno=UTI&mhcode=UTMH")
        ' One tab-separated line ending in CrLf. "S/O relation text" joins the relation
        ' description with the patient's relation text.
        Assert.Equal(String.Join(vbTab, "UTP1", "Test Patient", "02/01/2026", "Mr", "M", "04/03/1990", "05D", "01M", "36Y",
            "lo1", "lo2", "lo3", "lo4", "lopin", "lophone", "pr1", "pr2", "pr3", "pr4", "prpin", "prphone", "Indian", "passport",
            "Dr Test", "S/O", "S/O relation text", "pr4", "prpin", "[]", "Test insurer", "policy", "mrdser", "Test", "M.", "Patient",
            "TSA", "civil", "mobile", "Test scheme", "30/06/2027") & vbCrLf, body)
        ' The label request sets the barcode flag and leaves the card flag alone.
        Assert.Equal({True, False}, Flags("UTP1"))
    End Function

    <Fact>
    Public Async Function RegistrationCardSetsTheCardFlag() As Task
        ' type=D asks for the registration card, which sets the card flag instead.
        Dim body As String = Await Http.GetStringAsync(Page & "?PtNo=UTP1&type=D")
        Assert.StartsWith("UTP1" & vbTab, body)
        Assert.Equal({False, True}, Flags("UTP1"))
    End Function

    <Fact>
    Public Async Function NoOrUnknownPatientAnswersNothingAndMissingDataLeavesFieldsEmpty() As Task
        ' With no PtNo, or an unknown one, the body is empty and neither flag changes.
        Assert.Equal("", Await Http.GetStringAsync(Page & "?docode=UTD"))
        Assert.Equal("", Await Http.GetStringAsync(Page & "?PtNo=UTP0&mhcode=UTMH"))
        Assert.Equal({False, False}, Flags("UTP1"))

        ' The named-column form leaves every other patient column NULL.
        Insert("patient (pt_no, ptc_ptname, sc_code)", "UTP2", "Bare Patient", "UTS")
        ' UTX matches no doctor and UTP2 has no insurance, yet the line keeps all 40 fields.
        Dim fields() As String = (Await Http.GetStringAsync(Page & "?PtNo=UTP2&docode=UTX&mhcode=UTMH")).Split(vbTab)
        Assert.Equal(40, fields.Length)
        ' Split leaves the trailing CrLf in the last field. The date-of-birth and doctor fields
        ' come back empty, while the scheme still resolves through sc_code.
        Assert.Equal({"", "", "Test scheme", vbCrLf}, {fields(5), fields(23), fields(38), fields(39)})
    End Function
End Class
