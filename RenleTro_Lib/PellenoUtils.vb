Imports System.Data.SqlClient

''' <summary>
''' Each public function serves one web call. It stores the caller's ip and GUID in shared fields
''' and calls GetUrlTxtData, then queries SQL Server. It returns a UTF-8 MemoryStream holding
''' indented JSON built from one of the classes in JSONClasses.vb. Caught failures are reported as a
''' status code inside that JSON instead of being thrown.
''' </summary>
Public Class PellenoUtils

    ''' <summary>
    ''' Looks for clients whose RFC, fiscal name or trade name contains strQry. It searches the
    ''' current year's operations database, or the previous year's when that one is missing. It
    ''' keeps only clients of the offices in strOficina plus office 000, then adds the office
    ''' catalogue. Status 200 means the search ran, even if the office filter left no rows. 201
    ''' means the text matched nothing. 403, 404, 415, 405 and 204 mark the step that failed. The
    ''' function has no As clause, so callers receive the stream as Object.
    ''' </summary>
    Public Function SeekClient(strQry As String, strOficina As String, stIp As String, stGUID As String)

        Dim output As New IO.MemoryStream

        Dim dtClientes As New DataTable
        Dim dtOficinas As New DataTable
        Dim dtResult As New DataTable
        Dim strSql As String

        Try

            Dim mStrStatus As String = String.Empty

            ' mIp and mStrGUID are fields outside this method; each web method assigns them at the
            ' start of its own request, before GetUrlTxtData.
            mIp = stIp
            mStrGUID = stGUID

            ' On failure every query is skipped and the answer is 403 with empty client and office
            ' tables.
            If GetUrlTxtData() = False Then
                mStrStatus = "403"
                WriteErrLog(Reflection.MethodBase.GetCurrentMethod().Name & ": 403 - URL.txt Error!!")
                GoTo ErrOut
            End If

            ' The database name joins the license and the year, so license 001 gives BDOpe_001_
            ' followed by the current four-digit year.
            strDBName = "BDOpe_" & mStrSqlLic & "_" & DateTime.Now.Year.ToString

            ' When this year's database is missing, the previous year's is tried. Only this
            ' fallback rebuilds mStrBDOpeConn, so for the current year the search runs on whatever
            ' connection string the field already holds.
            If DatabaseExists(strDBName) = False Then
                strDBName = "BDOpe_" & mStrSqlLic & "_" & (DateTime.Now.Year - 1).ToString
                mStrBDOpeConn = "Server=" & mStrSvrPellenoSQL & ";uid=" & mStrSqlUsr & ";pwd=" & mStrSqlPas & ";database=" & strDBName & ";Connection Timeout=30"
                If DatabaseExists(strDBName) = False Then
                    ' Neither database exists. mStrStatus is still empty here, so the answer
                    ' carries an empty status, zero clients and no offices.
                    GoTo ErrOut
                End If
            End If

            Dim qOfi As String = String.Empty

            ' Each comma-separated office is padded to three digits, so '2,4' becomes '002' and
            ' '004'. PadLeft never shortens, so '1234' stays four characters.
            Dim aOfi As String() = strOficina.Split(",")
            For Each s In aOfi
                qOfi = qOfi & "PellenoCli_Ofi LIKE '%" & s.PadLeft(3, "0") & "%' OR "
            Next

            qOfi = qOfi.Remove(qOfi.Length - 4, 4) & " OR PellenoCLi_Ofi LIKE '000'"

            Try

                connectionString = mStrBDOpeConn

                Using sqlConnection As New SqlConnection(connectionString)
                    sqlConnection.Open()

                    ' The search text is bound as @qry and matched anywhere in the RFC, fiscal
                    ' name or trade name, so an empty query matches every client. Names starting
                    ' with an asterisk are excluded. The LEFT JOIN keeps clients without a
                    ' PellenoCli row, and ISNULL turns their office into '000' and their policy
                    ' flags into 0. The year database name is concatenated because it changes with
                    ' the year.
                    strSql = "
                    SELECT
                        LTRIM(RTRIM(OpeCli_Cve)) AS id,
                        LTRIM(RTRIM(OpeCli_Rfc)) AS rfc,
                        LTRIM(RTRIM(OpeCli_Nom)) AS nomFiscal,
                        LTRIM(RTRIM(OpeCli_NomCom)) AS nomCom,
                        LTRIM(RTRIM(OpeCli_Mun)) AS ciudad,
                        LTRIM(RTRIM(OpeCli_Ema)) AS correo,
                        LTRIM(RTRIM(OpeCli_Tel)) AS telefono,
                        LTRIM(RTRIM(ISNULL(PellenoCli_Ofi, '000'))) AS oficina,
                        LTRIM(RTRIM(ISNULL(PellenoCli_PsiSta, 0))) AS polizaSistemas,
                        LTRIM(RTRIM(ISNULL(PellenoCli_PsoSta, 0))) AS polizaSoporte,
                        LTRIM(RTRIM(ISNULL(PellenoCli_PellenoAct, 0))) AS polizaActualizacion
                    FROM
                        " & strDBName & ".dbo.OpeCli AS a LEFT JOIN BDPelleno.dbo.PellenoCli AS b ON a.OpeCli_Cve = b.PellenoCli_Cve
                    WHERE
                        (OpeCli_Rfc LIKE '%' + @qry + '%' OR OpeCli_Nom LIKE '%' + @qry + '%' OR OpeCli_NomCom LIKE '%' + @qry + '%')
                        AND OpeCli_Nom NOT LIKE '*%'
                    ORDER BY
                        id ASC"

                    Using xAdapter As New SqlDataAdapter(strSql, sqlConnection)
                        xAdapter.SelectCommand.Parameters.AddWithValue("@qry", strQry)
                        xAdapter.Fill(dtResult)
                    End Using

                    sqlConnection.Close()

                    ' No client matched the text at all: status 201, and the office catalogue is
                    ' not loaded.
                    If dtResult.Rows.Count = 0 Then
                        mStrStatus = "201"
                        GoTo ErrOut
                    End If

                    Try

                        ' The office filter is applied in memory with DataTable.Select on the
                        ' aliased column oficina, not in SQL.
                        qOfi = String.Empty

                        For Each s In aOfi
                            qOfi = qOfi & "oficina LIKE '%" & s.PadLeft(3, "0") & "%' OR "
                        Next

                        ' For '2,4' the expression is "oficina LIKE '%002%' OR oficina LIKE
                        ' '%004%' OR oficina LIKE '000'". Remove drops the trailing ' OR ' (four
                        ' characters) before office 000 is appended. Clients the query reported as
                        ' '000', including those without a PellenoCli row, therefore pass the
                        ' filter. The % on both sides lets '002' match any office text that
                        ' contains it.
                        qOfi = qOfi.Remove(qOfi.Length - 4, 4) & " OR oficina LIKE '000'"

                        ' Matching rows come back sorted by fiscal name, replacing the id order of
                        ' the SQL query.
                        Dim itemsFound() As DataRow = dtResult.Select(qOfi, "nomFiscal ASC")

                        ' CopyToDataTable throws on an empty sequence, hence the check. With no
                        ' match, dtClientes stays the empty table, count is 0 and the status is
                        ' still 200.
                        If itemsFound.Length > 0 Then
                            dtClientes = itemsFound.CopyToDataTable()
                        End If

                        mStrStatus = "200"
                    Catch ex As Exception
                        ' A malformed filter expression or a copy failure ends here as 415. The
                        ' office catalogue is then skipped because the status is no longer 200.
                        mStrStatus = "415"
                        WriteErrLog(Reflection.MethodBase.GetCurrentMethod().Name & ": 415 " & vbNewLine & ex.Message)
                    End Try

                End Using

            Catch ex As Exception
                ' Connection or query errors of the client search give 404.
                mStrStatus = "404"
                WriteErrLog(Reflection.MethodBase.GetCurrentMethod().Name & ": 404 " & vbNewLine & ex.Message)
            End Try

            ' The office catalogue is read only after a successful search. It comes from BDPelleno
            ' on the server named in mStrSQLSvr, a different field from the mStrSvrPellenoSQL used
            ' in the year fallback.
            If mStrStatus = "200" Then
                Try

                    connectionString = "Server=" & mStrSQLSvr & ";uid=" & mStrSqlUsr & ";pwd=" & mStrSqlPas & ";database=BDPelleno"

                    Using sqlConnection As New SqlConnection(connectionString)
                        sqlConnection.Open()

                        strSql = "
SELECT
    LTRIM(RTRIM(PellenoZon_Cve)) AS id,
    LTRIM(RTRIM(PellenoZon_Des)) AS oficina
FROM
    PellenoZon
ORDER BY
    id ASC
"

                        Using xAdapter As New SqlDataAdapter(strSql, sqlConnection)
                            xAdapter.Fill(dtOficinas)
                        End Using

                        sqlConnection.Close()

                    End Using

                Catch ex As Exception
                    ' A failure here turns the status into 405 but keeps the clients already
                    ' found.
                    mStrStatus = "405"
                    WriteErrLog(Reflection.MethodBase.GetCurrentMethod().Name & ": 405 " & vbNewLine & ex.Message)
                End Try

            End If

' Every GoTo ErrOut lands here, so the answer is built from whatever dtClientes and dtOficinas
' hold at that moment, which is empty tables on the early exits.
ErrOut:
            ' query and oficina echo the raw inputs, without padding.
            Dim info As New ClientDataJSON With {
                .status = mStrStatus,
                .query = strQry,
                .count = dtClientes.Rows.Count,
                .clientes = dtClientes,
                .oficinas = dtOficinas,
                .oficina = strOficina
            }

            WriteLog(Reflection.MethodBase.GetCurrentMethod().Name & ": " & strQry & " // " & strOficina)

            ' Json.NET writes each DataTable as an array of row objects keyed by the query
            ' aliases, such as id, rfc and oficina. A MemoryStream built from a byte array starts
            ' at position 0, ready to be read.
            output = New IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(info, Newtonsoft.Json.Formatting.Indented)))

        Catch ex As Exception
            ' Anything thrown outside the inner handlers, including by the log write, answers 204
            ' with no tables. clientes and oficinas then serialize as null and count as 0.
            WriteErrLog(Reflection.MethodBase.GetCurrentMethod().Name & ": 204 " & vbNewLine & ex.Message)
            output = New IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(New ClientDataJSON With {.status = "204", .query = strQry, .oficina = strOficina}, Newtonsoft.Json.Formatting.Indented)))
        End Try

        Return output

    End Function

    ''' <summary>
    ''' Turns a support ticket into a PellenoHse service sheet after checking the fields, the
    ''' client, the system and the adviser. The first failing check decides the status, in this
    ''' order: 416 type, 403 URL.txt, 409 date, 410 hours, 411 amount, 401 database, 402 or 403
    ''' client, 406 or 405 system, 413 or 412 adviser. Otherwise the result is 200 for an inserted
    ''' sheet, 414 when the sheet already exists, and 407 or 408 for errors.
    ''' </summary>
    Public Function TicketToHS(tipoHojaServicio As String,
                               folioTicket As String,
                               fecha As String,
                               cliente As String,
                               asesor As String,
                               servicio As String,
                               horas As String,
                               trabajo As String,
                               importe As String,
                               nombreSolicitante As String,
                               sistema As String,
                               ip As String,
                               stGUID As String)

        Dim strSql As String
        Dim mStrFolCom As String
        Dim strMsg As String
        Dim mStrTipHojSer As String
        Dim mStrFolio As String
        Dim mStrCliCve As String

        Dim strClieNom As String = String.Empty
        Dim strClieNomCom As String = String.Empty
        Dim strClieZon As String = String.Empty
        Dim strClieZonDes As String = String.Empty
        Dim strClieGpo As String = String.Empty
        Dim strClieGpoDes As String = String.Empty
        Dim strClieCorre As String = String.Empty
        Dim strClieCorre_cc As String = String.Empty

        Dim strClieSisPoliza As String = String.Empty
        Dim strClieSerPoliza As String = String.Empty

        Dim strSerActualizacion As String = String.Empty
        Dim strStatus As String
        Dim strTrab As String

        Dim mStrNomSol As String
        Dim mStrStaFac As String
        Dim mStrStaCan As String
        Dim mStrSistDes As String
        Dim intResult As Integer


        ' Validar TipoHojaServicion ===================================================================================

        If tipoHojaServicio = "" Then
            ' An empty type defaults to sheet type 5.
            mStrTipHojSer = "5"
        Else
            ' A numeric type is used as typed, without padding, as the start of the sheet folio.
            If IsNumeric(tipoHojaServicio) = True Then
                mStrTipHojSer = tipoHojaServicio
            Else
                ' This check runs before the Try and before mIp and mStrGUID are assigned, so the
                ' 416 answer is logged with whatever values those fields already held.
                mStrFolCom = String.Empty
                strStatus = "416"
                strMsg = "Error Tipo Hoja Servicio."
                WriteErrLog(Reflection.MethodBase.GetCurrentMethod().Name & ": 416 - Error Tipo Hoja Servicio!!")
                GoTo ErrOut
            End If
        End If

        ' Generar FolAut ==============================================================================================

        mStrFolio = folioTicket.PadLeft(8, "0")
        ' Client keys are five characters, so '92' looks up OpeCli_Cve '00092'.
        mStrCliCve = cliente.PadLeft(5, "0")
        ' The sheet folio is the type followed by the eight-character ticket folio: type 7 and
        ' ticket 92 give 700000092. Longer folios are not cut. The same value is the key checked
        ' for duplicates before the insert.
        mStrFolCom = mStrTipHojSer & mStrFolio

        ' PellenoHse_Sis, PellenoHse_Ser need 3 chars and PellenoHse_Ase 4 chars as String ======

        Dim mstrSist = sistema.PadLeft(3, "0")
        ' Sistema '92' becomes '092' and asesor '92' becomes '0092', the keys looked up in the
        ' system and adviser indexes below.
        Dim mStrAse = asesor.PadLeft(4, "0")
        Dim mstrSer = servicio.PadLeft(3, "0")

        ' Fix nulls =============================================================

        Dim mstrHor = horas

        ' The work description and requester name are stored in upper case; null or empty values
        ' pass through unchanged.
        If Not String.IsNullOrEmpty(trabajo) Then
            strTrab = trabajo.ToUpper
        Else
            strTrab = trabajo
        End If

        Dim mStrImporte = importe

        If Not String.IsNullOrEmpty(nombreSolicitante) Then
            mStrNomSol = nombreSolicitante.ToUpper
        Else
            mStrNomSol = nombreSolicitante
        End If

        ' Both flags start at '0'; the billing flag changes only after the amount has been
        ' validated.
        mStrStaFac = "0"
        mStrStaCan = "0"

        Try

            ' From here the status starts as 200, and each failed check overwrites it before
            ' jumping to ErrOut.
            strMsg = ""
            strStatus = "200"

            mIp = ip
            mStrGUID = stGUID

            If GetUrlTxtData() = False Then
                mStrFolCom = String.Empty
                strStatus = "403"
                strMsg = "URL.txt Error."
                WriteErrLog(Reflection.MethodBase.GetCurrentMethod().Name & ": 403 - URL.txt Error!!")
                GoTo ErrOut
            End If

            ' valida fecha =========================================================================================

            If IsDate(fecha) = False Then
                ' Date, hours and amount are checked in that order, so when several fields are bad
                ' only the first one is reported.
                strMsg = "Campo fecha invalido."
                strStatus = "409"
                GoTo ErrOut
            End If

            ' valida horas =========================================================================================

            If IsNumeric(horas) = False Then
                strMsg = "Campo horas invalido."
                strStatus = "410"
                GoTo ErrOut
            End If

            ' valida importe =========================================================================================

            If IsNumeric(importe) = False Then
                strMsg = "Campo importe invalido."
                strStatus = "411"
                GoTo ErrOut
            End If

            ' Any positive amount marks the sheet as billable ('1'); zero or a negative amount
            ' leaves it at '0'.
            If CDec(importe) > 0 Then
                mStrStaFac = "1"
            Else
                mStrStaFac = "0"
            End If

            ' Get Cliente data ==============================================================================================================

            strDBName = "BDOpe_" & mStrSqlLic & "_" & Date.Now.Year.ToString

            ' Same year fallback as in SeekClient; here a missing database gives 401 and an empty
            ' sheet folio.
            If DatabaseExists(strDBName) = False Then
                strDBName = "BDOpe_" & mStrSqlLic & "_" & (Date.Now.Year - 1).ToString
                mStrBDOpeConn = "Server=" & mStrSvrPellenoSQL & ";uid=" & mStrSqlUsr & ";pwd=" & mStrSqlPas & ";database=" & strDBName & ";Connection Timeout=30"
                If DatabaseExists(strDBName) = False Then
                    mStrFolCom = String.Empty
                    strMsg = "Base de datos no encontrada. Comuniquese a Soporte Zentrix."
                    strStatus = "401"
                    GoTo ErrOut
                End If
            End If

            ' The reader below takes columns 1 to 11 by position, so this SELECT order must be
            ' kept. clave (0) is not read because the padded key is already known. OpeGpo and
            ' OpeZon are unqualified, so they resolve in the database the connection opens.
            strSql = "
SELECT
    LTRIM( RTRIM( OpeCli_Cve ) ) AS clave,
    LTRIM( RTRIM( OpeCli_Nom ) ) AS nombre,
    LTRIM( RTRIM( OpeCli_NomCom ) ) AS nombreComercial,
    LTRIM( RTRIM( OpeCli_Zon ) ) AS zona,
    LTRIM( RTRIM( OpeZon_Des ) ) AS nombreZona,
    LTRIM( RTRIM( OpeCli_Gpo ) ) AS grupo,
    LTRIM( RTRIM( OpeGpo_Desc ) ) AS nombreGrupo,
    LTRIM( RTRIM( ISNULL( PellenoCli_PsiSta, 0 ) ) ) AS polizaSistemas,
    LTRIM( RTRIM( ISNULL( PellenoCli_PsoSta, 0 ) ) ) AS polizaSoporte,
    LTRIM( RTRIM( ISNULL( PellenoCli_PellenoAct, 0 ) ) ) AS polizaActualizacion,
    LTRIM( RTRIM( OpeCli_Ema ) ) AS correo,
    LTRIM( RTRIM( OpeCli_CC ) ) AS correo_cc
FROM
    " & strDBName & ".dbo.OpeCli AS a
    LEFT JOIN BDPelleno.dbo.polcli AS b ON a.OpeCli_Cve = b.polcli_cve
    LEFT JOIN OpeGpo ON OpeCli_Gpo = OpeGpo_Clave
    LEFT JOIN OpeZon ON OpeCli_Zon = OpeZon_Cve
WHERE
    OpeCli_Cve = @cliCve"

            Try

                Using conn As New SqlConnection(mStrBDOpeConn)

                    conn.Open()
                    Dim xcoms As SqlCommand = New SqlCommand(strSql, conn)
                    ' The padded key is bound as a parameter, so inputs '92' and '00092' find the
                    ' same client.
                    xcoms.Parameters.AddWithValue("@cliCve", mStrCliCve)

                    Dim rdrs As SqlDataReader

                    rdrs = xcoms.ExecuteReader()

                    If rdrs.HasRows Then

                        ' If the joins return several rows for one key, each Read overwrites the
                        ' strings, and the last row's values are the ones stored.
                        While rdrs.Read
                            ' ReadString is called with column positions, so adding or reordering
                            ' SELECT columns shifts every one of these reads.
                            strClieNom = rdrs.ReadString(1)
                            strClieNomCom = rdrs.ReadString(2)
                            strClieZon = rdrs.ReadString(3)
                            strClieZonDes = rdrs.ReadString(4)
                            strClieGpo = rdrs.ReadString(5)
                            strClieGpoDes = rdrs.ReadString(6)
                            strClieSisPoliza = rdrs.ReadString(7)
                            strClieSerPoliza = rdrs.ReadString(8)
                            strSerActualizacion = rdrs.ReadString(9)
                            strClieCorre = rdrs.ReadString(10)
                            strClieCorre_cc = rdrs.ReadString(11)
                        End While

                    Else
                        ' No OpeCli row for the key gives 402. Leaving the Using through GoTo
                        ' still disposes the connection.
                        mStrFolCom = String.Empty
                        strMsg = "No se encontro cliente. Comuniquese a Soporte Zentrix."
                        strStatus = "402"
                        GoTo ErrOut
                    End If

                    conn.Close()

                End Using

            Catch ex As Exception
                ' Read failures share code 403 with the URL.txt failure; only the message tells
                ' them apart.
                WriteErrLog(Reflection.MethodBase.GetCurrentMethod().Name & ": 403 " & vbNewLine & ex.Message)
                mStrFolCom = String.Empty
                strMsg = "Error en lectura de cliente."
                strStatus = "403"
                GoTo ErrOut
            End Try

            ' Get Sistema ===================================================================================================================

            dtPellenoSis = GetSisDT()

            ' The system catalogue is reloaded into the shared dtPellenoSis on each call and given
            ' to BuildIndex with column 0. An empty catalogue gives 406 and an unknown padded key
            ' gives 405. Column 1 of the matched row becomes the system name saved with the sheet.
            If dtPellenoSis.Rows.Count > 0 Then
                idxPellenoSis = BuildIndex(dtPellenoSis, 0)
                If idxPellenoSis.TryGetValue(mstrSist, rwIdx) Then
                    mStrSistDes = rwIdx(1).ToString.Trim
                Else
                    mStrFolCom = String.Empty
                    strMsg = "Sistema no encontrado. Comuniquese a Soporte Zentrix."
                    strStatus = "405"
                    GoTo ErrOut
                End If
            Else
                mStrFolCom = String.Empty
                strMsg = "Error en lectura de sistemas."
                strStatus = "406"
                GoTo ErrOut
            End If

            ' Get Asesor ====================================================================================================================

            dtPellenoAse = GetAseDT()

            ' The adviser catalogue gives 413 when empty and 412 for an unknown padded key. Only
            ' the presence of the key matters: the matched row is not used, and the sheet stores
            ' the padded code itself.
            If dtPellenoAse.Rows.Count > 0 Then

                idxPellenoAse = BuildIndex(dtPellenoAse, 0)

                If idxPellenoAse.TryGetValue(mStrAse, rwIdx) Then

                Else
                    mStrFolCom = String.Empty
                    strMsg = "Asesor no encontrado. Comuniquese a Soporte Zentrix."
                    strStatus = "412"
                    GoTo ErrOut
                End If
            Else
                mStrFolCom = String.Empty
                strMsg = "Error en lectura de asesores."
                strStatus = "413"
                GoTo ErrOut
            End If

            ' Insert Record =================================================================================================================

            Dim mdtPellenoHsFec As DateTime
            Dim mdecPellenoHseImp As Decimal
            Dim mdecPellenoHse_Hor As Decimal
            Dim mdtPellenoHsRgst As DateTime

            ' These strings have already passed IsDate and IsNumeric; TryParse fills the typed
            ' variables and its Boolean result is not used.
            Date.TryParse(fecha, mdtPellenoHsFec)
            Decimal.TryParse(mStrImporte, mdecPellenoHseImp)
            Decimal.TryParse(mstrHor, mdecPellenoHse_Hor)

            ' The registration time is the local clock at insert time, kept apart from the ticket
            ' date.
            mdtPellenoHsRgst = Date.Now

            Try

                ' The sheet is written through mStrBDPellenoConn, a different connection string
                ' from the one used for the client read.
                Using ConnPellenoHse As New SqlConnection(mStrBDPellenoConn)

                    ConnPellenoHse.Open()

                    ' One batch checks for the sheet key. It either returns 1 without inserting,
                    ' or inserts the row and returns 0. A repeated ticket with the same type and
                    ' folio is therefore reported instead of duplicated.
                    Dim strInsertSql = "
IF EXISTS(SELECT PellenoHse_Cve FROM PellenoHse WHERE PellenoHse_Cve LIKE @PellenoHse_Cve )
SELECT 1
ELSE
BEGIN
INSERT INTO PellenoHse (PellenoHse_Cve, PellenoHse_Tip, PellenoHse_Fol, PellenoHse_Fec, PellenoHse_Cli, PellenoHse_Nom,
       PellenoHse_NomCom, PellenoHse_Zon, PellenoHse_NomZon, PellenoHse_Gpo, PellenoHse_NomGpo, PellenoHse_Ase, PellenoHse_Ser, PellenoHse_Hor, PellenoHse_Tra,
       PellenoHse_StaF, PellenoHse_Imp, PellenoHse_StaFac, PellenoHse_NomSol, PellenoHse_NumSis, PellenoHse_NomSis, PellenoHse_StaPellenoSis,
       PellenoHse_StaPellenoSop, PellenoHse_FecReg, PellenoHse_StaCan)
VALUES (@PellenoHse_Cve, @PellenoHse_Tip, @PellenoHse_Fol, @PellenoHse_Fec, @PellenoHse_Cli, @PellenoHse_Nom, @PellenoHse_NomCom, @PellenoHse_Zon,
        @PellenoHse_NomZon, @PellenoHse_Gpo, @PellenoHse_NomGpo, @PellenoHse_Ase, @PellenoHse_Ser, @PellenoHse_Hor, @PellenoHse_Tra, @PellenoHse_StaF,
        @PellenoHse_Imp, @PellenoHse_StaFac, @PellenoHse_NomSol, @PellenoHse_NumSis, @PellenoHse_NomSis, @PellenoHse_StaPellenoSis, @PellenoHse_StaPellenoSop,
        @PellenoHse_FecReg, @PellenoHse_StaCan)
SELECT 0
END"

                    ' Each parameter is added and then given its value on the following line, in
                    ' the order of the column list.
                    Dim xcms As New SqlCommand With {
                        .CommandText = strInsertSql,
                        .Connection = ConnPellenoHse
                    }

                    xcms.Parameters.AddWithValue("@PellenoHse_Cve", DbType.String)
                    xcms.Parameters("@PellenoHse_Cve").Value = mStrFolCom

                    xcms.Parameters.AddWithValue("@PellenoHse_Tip", DbType.String)
                    xcms.Parameters("@PellenoHse_Tip").Value = mStrTipHojSer

                    xcms.Parameters.AddWithValue("@PellenoHse_Fol", DbType.String)
                    xcms.Parameters("@PellenoHse_Fol").Value = mStrFolio

                    xcms.Parameters.AddWithValue("@PellenoHse_Fec", DbType.DateTime)
                    xcms.Parameters("@PellenoHse_Fec").Value = mdtPellenoHsFec

                    xcms.Parameters.AddWithValue("@PellenoHse_Cli", DbType.String)
                    xcms.Parameters("@PellenoHse_Cli").Value = mStrCliCve

                    xcms.Parameters.AddWithValue("@PellenoHse_Nom", DbType.String)
                    xcms.Parameters("@PellenoHse_Nom").Value = strClieNom

                    xcms.Parameters.AddWithValue("@PellenoHse_NomCom", DbType.String)
                    xcms.Parameters("@PellenoHse_NomCom").Value = strClieNomCom

                    xcms.Parameters.AddWithValue("@PellenoHse_Zon", DbType.String)
                    xcms.Parameters("@PellenoHse_Zon").Value = strClieZon

                    xcms.Parameters.AddWithValue("@PellenoHse_NomZon", DbType.String)
                    xcms.Parameters("@PellenoHse_NomZon").Value = strClieZonDes

                    xcms.Parameters.AddWithValue("@PellenoHse_Gpo", DbType.String)
                    xcms.Parameters("@PellenoHse_Gpo").Value = strClieGpo

                    xcms.Parameters.AddWithValue("@PellenoHse_NomGpo", DbType.String)
                    xcms.Parameters("@PellenoHse_NomGpo").Value = strClieGpoDes

                    xcms.Parameters.AddWithValue("@PellenoHse_Ase", DbType.String)
                    xcms.Parameters("@PellenoHse_Ase").Value = mStrAse

                    xcms.Parameters.AddWithValue("@PellenoHse_Ser", DbType.String)
                    xcms.Parameters("@PellenoHse_Ser").Value = mstrSer

                    xcms.Parameters.AddWithValue("@PellenoHse_Hor", DbType.Decimal)
                    xcms.Parameters("@PellenoHse_Hor").Value = mdecPellenoHse_Hor

                    xcms.Parameters.AddWithValue("@PellenoHse_Tra", DbType.String)
                    xcms.Parameters("@PellenoHse_Tra").Value = strTrab

                    xcms.Parameters.AddWithValue("@PellenoHse_StaF", DbType.String)
                    xcms.Parameters("@PellenoHse_StaF").Value = mStrStaFac

                    xcms.Parameters.AddWithValue("@PellenoHse_Imp", DbType.Decimal)
                    xcms.Parameters("@PellenoHse_Imp").Value = mdecPellenoHseImp

                    xcms.Parameters.AddWithValue("@PellenoHse_StaFac", DbType.String)
                    xcms.Parameters("@PellenoHse_StaFac").Value = mStrStaCan

                    xcms.Parameters.AddWithValue("@PellenoHse_NomSol", DbType.String)
                    xcms.Parameters("@PellenoHse_NomSol").Value = mStrNomSol

                    xcms.Parameters.AddWithValue("@PellenoHse_NumSis", DbType.String)
                    xcms.Parameters("@PellenoHse_NumSis").Value = mstrSist

                    xcms.Parameters.AddWithValue("@PellenoHse_NomSis", DbType.String)
                    xcms.Parameters("@PellenoHse_NomSis").Value = mStrSistDes

                    xcms.Parameters.AddWithValue("@PellenoHse_StaPellenoSis", DbType.String)
                    xcms.Parameters("@PellenoHse_StaPellenoSis").Value = strClieSisPoliza

                    xcms.Parameters.AddWithValue("@PellenoHse_StaPellenoSop", DbType.String)
                    xcms.Parameters("@PellenoHse_StaPellenoSop").Value = strClieSerPoliza

                    xcms.Parameters.AddWithValue("@PellenoHse_FecReg", DbType.DateTime)
                    xcms.Parameters("@PellenoHse_FecReg").Value = mdtPellenoHsRgst

                    xcms.Parameters.AddWithValue("@PellenoHse_StaCan", DbType.String)
                    xcms.Parameters("@PellenoHse_StaCan").Value = mStrStaCan

                    ' ExecuteScalar returns the 0 or 1 selected by the batch.
                    intResult = CInt(xcms.ExecuteScalar())

                    ConnPellenoHse.Close()

                End Using
                ' 0 means a new row and gives 200. Anything else means the key already existed and
                ' gives 414. In both cases the sheet folio equals the key that was checked.
                If intResult = 0 Then
                    strStatus = "200"
                    strMsg = "Hoja de servicio generada correctamente."
                    mStrFolCom = mStrTipHojSer & mStrFolio
                Else
                    strStatus = "414"
                    strMsg = "Ya existe hoja de servicio registrada para esta solicitud."
                    mStrFolCom = mStrTipHojSer & mStrFolio
                End If

            Catch ex As Exception
                ' Insert errors give 407 with the exception text in msg and an empty sheet folio.
                mStrFolCom = String.Empty
                strStatus = "407"
                strMsg = "Error al registrar Hoja de Servicio //>> " & ex.Message
            End Try
        Catch ex As Exception
            ' Any other exception inside the outer Try gives 408, with its text in msg.
            mStrFolCom = String.Empty
            strStatus = "408"
            strMsg = "Error //>>" & ex.Message
        End Try

' Every path, including success, reaches the log write and the answer here. The 409, 410 and 411
' paths keep the folio computed above, while the other failures have blanked it.
ErrOut:

        WriteLog(Reflection.MethodBase.GetCurrentMethod().Name & ": " & tipoHojaServicio & " // " & folioTicket & " // " & strStatus & " // " & strMsg)

        Dim hsInfo As New TicketToHsJSON With {
            .status = strStatus,
            .folioTicket = folioTicket,
            .folioHojaServicio = mStrFolCom,
            .msg = strMsg
        }

        Return New IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(hsInfo, Newtonsoft.Json.Formatting.Indented)))

    End Function

    ''' <summary>
    ''' Loads the system, service and adviser catalogues into the shared dtPellenoSis, dtPellenoSer
    ''' and dtPellenoAse. It returns all three with a status that says which of them came back
    ''' empty.
    ''' </summary>
    Public Function GetDataTables(ip As String, stGUID As String)

        Dim mStrIdxTest As String
        Dim strSistema As String = "0"
        Dim strServicio As String = "0"
        Dim strAsesor As String = "0"
        Dim strMsg As String
        Dim mstrStatus As String

        Try

            ' Unlike the other methods, URL.txt is read before mIp and mStrGUID are set. A failure
            ' answers 405, a code also used below for missing services. The three tables are then
            ' not reloaded and go out as the shared fields already held them.
            If GetUrlTxtData() = False Then
                strMsg = "Error al leer URL.txt."
                mstrStatus = "405"
                GoTo ErrOut
            End If

            mIp = ip
            mStrGUID = stGUID
            dtPellenoSis = GetSisDT()
            dtPellenoSer = GetSerDT()
            dtPellenoAse = GetAseDT()


            If dtPellenoSis.Rows.Count > 0 Then
                strSistema = "1"
            End If
            If dtPellenoSer.Rows.Count > 0 Then
                strServicio = "1"
            End If
            If dtPellenoAse.Rows.Count > 0 Then
                strAsesor = "1"
            End If

            ' Each table adds one digit, in the order sistemas, servicios, asesores, with '1'
            ' meaning it has rows. Only advisers found gives '001' and status 401; only advisers
            ' missing gives '110' and status 406.
            mStrIdxTest = strSistema & strServicio & strAsesor

            Select Case mStrIdxTest
                Case "000"
                    ' nulo
                    strMsg = "No se encontraron datos."
                    mstrStatus = "400"
                Case "001"
                    strMsg = "No se encontraron datos de Sistemas y Servicios."
                    mstrStatus = "401"
                Case "010"
                    strMsg = "No se encontraron datos de Sistemas y Asesores."
                    mstrStatus = "402"
                Case "011"
                    strMsg = "No se encontraron datos de Sistemas."
                    mstrStatus = "403"
                Case "100"
                    strMsg = "No se encontraron datos de Servicios y Asesores."
                    mstrStatus = "404"
                Case "101"
                    strMsg = "No se encontraron datos de Servicios."
                    mstrStatus = "405"
                Case "110"
                    strMsg = "No se encontraron datos de Asesores."
                    mstrStatus = "406"
                ' Case Else is reached only by '111', the one combination where every table has
                ' rows.
                Case Else
                    strMsg = "Tablas, Datos adquiridos con Exito."
                    mstrStatus = "200"
            End Select

' The label sits inside the Try, so the GoTo above continues from here to the log write and the
' answer.
ErrOut:

        Catch ex As Exception
            ' An exception also gives 400, the same code as all three tables empty; msg tells them
            ' apart.
            strMsg = "Error >>// " & ex.Message
            mstrStatus = "400"
        End Try

        WriteLog(Reflection.MethodBase.GetCurrentMethod().Name & ": " & strMsg & " // " & mstrStatus)

        ' If a loader threw, the tables not yet reloaded still carry their earlier contents into
        ' this answer.
        Dim info As New siePellenoDataTablesJSON With {
            .status = mstrStatus,
            .msg = strMsg,
            .servicios = dtPellenoSer,
            .sistemas = dtPellenoSis,
            .asesores = dtPellenoAse
        }

        Return New IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(info, Newtonsoft.Json.Formatting.Indented)))

    End Function

    ''' <summary>
    ''' Answers estatus True only when PellenoVta has a row with the given folio and client. A
    ''' missing URL.txt, a bad number or a database error answers False.
    ''' </summary>
    Public Function ValidateFolioCliente(folio As String, cliente As String, ip As String, stGUID As String)

        ' This message is also the answer when URL.txt cannot be read or no row matches.
        Dim mStrMsg As String = "Informacion inválida"
        Dim blnStatus As Boolean = False
        Dim strSql As String
        Dim dtResult As New DataTable

        mIp = ip
        mStrGUID = stGUID

        If GetUrlTxtData() = False Then
            blnStatus = False
            WriteErrLog(Reflection.MethodBase.GetCurrentMethod().Name & ": 403 - URL.txt Error!!")
        Else
            Try

                ' CInt accepts numeric text and rounds fractions, so '98' becomes 98 and then
                ' '00000098'. Text such as 'noventa' throws and is answered through the Catch
                ' below.
                folio = CInt(folio).ToString.PadLeft(8, "0")
                cliente = CInt(cliente).ToString.PadLeft(5, "0")

                connectionString = "Server=" & mStrSQLSvr & ";uid=" & mStrSqlUsr & ";pwd=" & mStrSqlPas & ";database=BDPelleno"

                Using sqlConnection As New SqlConnection(connectionString)

                    sqlConnection.Open()

                    ' The padded values go into the text unquoted, so SQL Server reads them as
                    ' integer literals and 00000098 compares equal to 98.
                    strSql = String.Format("SELECT * FROM PellenoVta WHERE PellenoVta_Fol = {0} AND PellenoVta_Cli = {1}", folio, cliente)

                    Using xAdapter As New SqlDataAdapter(strSql, sqlConnection)
                        xAdapter.Fill(dtResult)
                    End Using

                    sqlConnection.Close()

                    ' Any matching row makes the pair valid; the row's contents are not read.
                    If dtResult.Rows.Count > 0 Then
                        mStrMsg = "Información válida"
                        blnStatus = True
                    End If

                End Using

            Catch ex As Exception
                ' mensaje starts with the prefix 'Error >>// ' followed by the exception text.
                mStrMsg = "Error >>// " & ex.Message
                blnStatus = False
            End Try
        End If
        WriteLog(Reflection.MethodBase.GetCurrentMethod().Name & ": " & folio & " // " & cliente & mStrMsg)

        Dim info As New FolioClienteStatus With {
                    .mensaje = mStrMsg,
                    .estatus = blnStatus
                }

        Return New IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(info, Newtonsoft.Json.Formatting.Indented)))

    End Function


End Class
