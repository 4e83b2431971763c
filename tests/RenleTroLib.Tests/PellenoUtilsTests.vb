<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The library's rules through PellenoUtils, on the SQL Server stand-in and the Url.txt in
' /SierraDocs/WSDL_Pelleno/ that tests/run.sh sets up.
Public Class PellenoUtilsTests
    Const UrlTxt As String = "/SierraDocs/WSDL_Pelleno/Url.txt"
    Shared ReadOnly Settings As String() = File.ReadAllLines(UrlTxt)

    Shared Sub Sql(text As String, ParamArray values As Object())
        Using connection As New SqlConnection("Server=" & Settings(0) & ";uid=" & Settings(2) & ";pwd=" & Settings(3) & ";database=BDPelleno"),
              command As New SqlCommand(text, connection)
            For i = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, values(i))
            Next
            connection.Open()
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Deletes before inserting so tests can rerun on the same keys. The name fills both the fiscal
    ''' and trade name, and the office goes into PellenoCli.
    ''' </summary>
    Shared Sub Client(database As String, key As String, name As String, office As String)
        Sql("DELETE FROM " & database & ".dbo.OpeCli WHERE OpeCli_Cve = @p0; DELETE FROM PellenoCli WHERE PellenoCli_Cve = @p0", key)
        Sql("INSERT INTO " & database & ".dbo.OpeCli (OpeCli_Cve, OpeCli_Rfc, OpeCli_Nom, OpeCli_NomCom, OpeCli_Zon, OpeCli_Gpo) " &
            "VALUES (@p0, @p1, @p2, @p2, '001', '001')", key, "RFC" & key, name)
        Sql("INSERT INTO PellenoCli VALUES (@p0, @p1, 1, 1, 0)", key, office)
    End Sub

    ''' <summary>
    ''' The current-year database name that SeekClient and TicketToHS try first.
    ''' </summary>
    Shared ReadOnly ThisYear As String = "BDOpe_" & Settings(1) & "_" & Now.Year

    ''' <summary>
    ''' The library functions declare no return type, so the stream arrives as Object and is cast
    ''' here.
    ''' </summary>
    Shared Function Answer(stream As Object) As JObject
        Return JObject.Parse(New StreamReader(CType(stream, Stream)).ReadToEnd())
    End Function

    ''' <summary>
    ''' Fixes the service, work text, requester, ip and GUID, and leaves the fields under test as
    ''' arguments.
    ''' </summary>
    Shared Function Ticket(tipo As String, folio As String, fecha As String, cliente As String, asesor As String,
                           horas As String, importe As String, sistema As String) As JObject
        Return Answer(New PellenoUtils().TicketToHS(tipo, folio, fecha, cliente, asesor, "1", horas, "soporte", importe, "eva", sistema, "127.0.0.1", "test"))
    End Function

    ''' <summary>
    ''' Stores client 00092, system '092' and adviser '0092', the padded forms of '92' that
    ''' TicketToHS looks up.
    ''' </summary>
    Shared Sub TicketRows()
        Client(ThisYear, "00092", "Optica Merida", "001")
        Sql("DELETE FROM PellenoSis WHERE PellenoSis_Cve = '092'; INSERT INTO PellenoSis VALUES ('092', 'Nomina')")
        Sql("DELETE FROM PellenoAse WHERE PellenoAse_Cve = '0092'; INSERT INTO PellenoAse VALUES ('0092', 'Eva', 'Eva', '001', 'e@x.mx', 'A')")
    End Sub

    ''' <summary>
    ''' Each row breaks one check, in the order TicketToHS runs them. The last row passes every
    ''' field check, but client 93 becomes '00093', which no test inserts, so it stops at 402.
    ''' </summary>
    <Theory>
    <InlineData("x", "2026-01-02", "1", "1", "416")>
    <InlineData("5", "no es fecha", "1", "1", "409")>
    <InlineData("5", "2026-01-02", "dos", "1", "410")>
    <InlineData("5", "2026-01-02", "1", "mucho", "411")>
    <InlineData("5", "2026-01-02", "1", "1", "402")>
    Public Sub TicketToHSChecksItsFieldsAndTheClient(tipo As String, fecha As String, horas As String, importe As String, status As String)
        TicketRows()
        Assert.Equal(status, CStr(Ticket(tipo, "1", fecha, "93", "92", horas, importe, "92")("status")))
    End Sub

    ''' <summary>
    ''' Client 92 exists. '93' pads to system '093' or adviser '0093', neither of which is stored,
    ''' giving 405 or 412.
    ''' </summary>
    <Theory>
    <InlineData("93", "92", "405")>
    <InlineData("92", "93", "412")>
    Public Sub TicketToHSNeedsAKnownSystemAndAdviser(sistema As String, asesor As String, status As String)
        TicketRows()
        Assert.Equal(status, CStr(Ticket("5", "2", "2026-01-02", "92", asesor, "1", "1", sistema)("status")))
    End Sub

    <Fact>
    Public Sub TicketToHSAnswers414ForATicketItAlreadyHas()
        TicketRows()
        ' Type 7 and ticket 92 form key 700000092. The second call finds that key and answers 414
        ' while still naming the folio.
        Assert.Equal("200", CStr(Ticket("7", "92", "2026-01-02", "92", "92", "1", "0", "92")("status")))
        Dim again = Ticket("7", "92", "2026-01-02", "92", "92", "1", "0", "92")
        Assert.Equal("414", CStr(again("status")))
        Assert.Equal("700000092", CStr(again("folioHojaServicio")))
    End Sub

    <Theory>
    <InlineData(False, False, False, "400")>
    <InlineData(False, False, True, "401")>
    <InlineData(True, True, False, "406")>
    Public Sub GetDataTablesStatusTellsWhichTablesAreEmpty(sistemas As Boolean, servicios As Boolean, asesores As Boolean, status As String)
        ' Empties all three catalogues, which other tests also use. The flags map to
        ' GetDataTables' digits, so False, False, True gives '001' and status 401.
        Sql("DELETE FROM PellenoSis; DELETE FROM PellenoSer; DELETE FROM PellenoAse")
        If sistemas Then Sql("INSERT INTO PellenoSis VALUES ('094', 'Nomina')")
        If servicios Then Sql("INSERT INTO PellenoSer VALUES ('094', 'Soporte')")
        If asesores Then Sql("INSERT INTO PellenoAse VALUES ('0094', 'Eva', 'Eva', '001', 'e@x.mx', 'A')")
        Assert.Equal(status, CStr(Answer(New PellenoUtils().GetDataTables("127.0.0.1", "test"))("status")))
    End Sub

    <Fact>
    Public Sub SeekClientKeepsTheClientsOfTheOfficesAskedAndOffice000()
        ' With offices '2,4', 00095 (002) and 00096 (000, which always passes) are kept, and 00097
        ' (003) is dropped.
        Client(ThisYear, "00095", "Abarrotes Oaxaca Uno", "002")
        Client(ThisYear, "00096", "Abarrotes Oaxaca Dos", "000")
        Client(ThisYear, "00097", "Abarrotes Oaxaca Tres", "003")
        Dim result = Answer(New PellenoUtils().SeekClient("Abarrotes Oaxaca", "2,4", "127.0.0.1", "test"))
        Assert.Equal("200", CStr(result("status")))
        Assert.Equal({"00095", "00096"}, result("clientes").Select(Function(c) CStr(c("id"))).OrderBy(Function(id) id).ToArray())
        Assert.Equal(2, CInt(result("count")))
        ' Text that matches no client answers 201.
        Assert.Equal("201", CStr(Answer(New PellenoUtils().SeekClient("Nadie Asi", "2", "127.0.0.1", "test"))("status")))
    End Sub

    <Fact>
    Public Sub SeekClientFallsBackToLastYearsDatabase()
        Dim lastYear = "BDOpe_999_" & (Now.Year - 1)
        Try
            ' Builds last year's database for license 999 from the schema script. SQL Server error
            ' 1801 means it already exists and is ignored.
            Sql("CREATE DATABASE " & lastYear & vbLf & "GO" & vbLf & "USE " & lastYear & vbLf & "GO" & vbLf &
                File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../RenleTro_Lib/sql/BDOpe.sql")))
        Catch ex As SqlException When ex.Number = 1801
        End Try
        Client(lastYear, "00098", "Mercado Zacatecas", "001")
        Try
            ' With license 999, SeekClient tries a current-year BDOpe_999 database first and then
            ' falls back to last year's. Finally puts Url.txt back for the other tests.
            File.WriteAllLines(UrlTxt, {Settings(0), "999", Settings(2), Settings(3)})
            Dim result = Answer(New PellenoUtils().SeekClient("Zacatecas", "1", "127.0.0.1", "test"))
            Assert.Equal("200", CStr(result("status")))
            Assert.Equal("00098", CStr(result("clientes")(0)("id")))
        Finally
            File.WriteAllLines(UrlTxt, Settings)
        End Try
    End Sub

    <Fact>
    Public Sub SeekClientLogsInWithTheUserAndPasswordOfUrlTxt()
        Client(ThisYear, "00099", "Ferreteria Colima", "001")
        Try
            File.WriteAllLines(UrlTxt, {Settings(0), Settings(1), Settings(2), "otra clave"})
            Assert.NotEqual("200", CStr(Answer(New PellenoUtils().SeekClient("Colima", "1", "127.0.0.1", "test"))("status")))
        Finally
            File.WriteAllLines(UrlTxt, Settings)
        End Try
    End Sub

    <Theory>
    <InlineData("98", "2", "Informacion inválida")>
    <InlineData("noventa", "1", "Error >>// ")>
    Public Sub ValidateFolioClienteIsFalseForAnotherClientsOrABadFolio(folio As String, cliente As String, message As String)
        ' Only folio 98 with client 1 exists. Client 2 finds no row and keeps the default message,
        ' while 'noventa' fails CInt and yields the error prefix.
        Sql("DELETE FROM PellenoVta WHERE PellenoVta_Fol = 98; INSERT INTO PellenoVta VALUES (98, 1)")
        Dim result = Answer(New PellenoUtils().ValidateFolioCliente(folio, cliente, "127.0.0.1", "test"))
        Assert.False(CBool(result("estatus")))
        Assert.StartsWith(message, CStr(result("mensaje")))
    End Sub
End Class
