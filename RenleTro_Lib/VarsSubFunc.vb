' Shared settings, database access and logging for a service whose files live under a SierraDocs
' folder on the system drive. GetUrlTxtData must run first: it reads the server, licence and SQL
' credentials from Url.txt and builds the connection strings. GetSisDT, GetSerDT and GetAseDT then
' read lookup tables from BDPelleno and pass them through Trim_Datatable. BuildIndex can turn such
' a table into a dictionary keyed by one column. WriteLog and WriteErrLog stamp every line with
' mStrGUID and mIp, so callers should set those two before logging.
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO

Module VarsSubFunc
    ''' <summary>
    ''' With System32 under C:\Windows this gives C:\SierraDocs\WSDL_Pelleno\.
    ''' </summary>
    Public mPathDocs As String = Path.GetPathRoot(Environment.SystemDirectory + Path.DirectorySeparatorChar) + "SierraDocs\WSDL_Pelleno\"
    Public strDBName As String = "BDOpe_104869"
    Public dtPellenoAse As DataTable = New DataTable()
    Public dtPellenoSer As DataTable = New DataTable()
    Public dtPellenoSis As DataTable = New DataTable()
    ''' <summary>
    ''' Field initializers run in declaration order, so mPathDocs is already set when this line
    ''' runs; moving this line above it would leave only "Logs\".
    ''' </summary>
    Public mPathLogs As String = mPathDocs + "Logs\"
    ''' <summary>
    ''' Both connection strings stay Nothing until GetUrlTxtData succeeds.
    ''' </summary>
    Public mStrBDOpeConn As String
    Public mStrBDPellenoConn As String
    Public mIp As String
    Public mStrGUID As String
    Public mStrSvrPellenoSQL As String
    Public strSQLQuery As String
    Public mStrSvrRecSQL As String
    Public mStrSvrCerSQL As String
    Public mDllMsg As String
    Public mStrLic As String
    Public mStrBDOpe As String
    Public mStrYear As String
    Public connectionString As String
    Public mStrSQLSvr As String
    Public mStrSqlPas As String
    Public mStrSqlUsr As String
    Public mStrSqlLic As String
    Public rwIdx As DataRow = Nothing
    Public idxPellenoSis As Dictionary(Of String, DataRow)
    Public idxPellenoAse As Dictionary(Of String, DataRow)
    ''' <summary>
    ''' Any failure while connecting or filling is swallowed, and the caller gets an empty or partly
    ''' filled table rather than an exception.
    ''' </summary>
    Public Function GetSisDT() As DataTable
        Dim dt As New DataTable
        Try
            Using cnCur As New SqlConnection(mStrBDPellenoConn)
                Using daCur As New SqlDataAdapter("SELECT PellenoSis_Cve, PellenoSis_Des FROM PellenoSis ORDER BY PellenoSis_Des",
                                               cnCur)
                    daCur.Fill(dt)
                End Using
            End Using
            Try
                ' Stripping the prefix leaves the columns named Cve and Des.
                For Each dcCur As DataColumn In dt.Columns
                    dcCur.ColumnName = dcCur.ColumnName.Replace("PellenoSis_", "")
                Next
            Catch ex As Exception
            End Try


        Catch ex As Exception
        End Try

        ' Trimming still runs after a failed query; on an empty table it does nothing.
        dt = Trim_Datatable(dt)
        Return dt
    End Function
    Public Function GetSerDT() As DataTable
        Dim dt As New DataTable
        Try
            Using cnCur As New SqlConnection(mStrBDPellenoConn)
                Using daCur As New SqlDataAdapter("SELECT PellenoSer_Cve, PellenoSer_Des FROM PellenoSer ORDER BY PellenoSer_Des",
                                                   cnCur)
                    daCur.Fill(dt)
                End Using
            End Using
            Try
                For Each dcCur As DataColumn In dt.Columns
                    dcCur.ColumnName = dcCur.ColumnName.Replace("PellenoSer_", "")
                Next
            Catch ex As Exception
            End Try

        Catch ex As Exception
        End Try

        dt = Trim_Datatable(dt)
        Return dt
    End Function
    Public Function GetAseDT() As DataTable
        Dim dt As New DataTable
        Try
            Using cnCur As New SqlConnection(mStrBDPellenoConn)
                ' Here the SQL aliases rename the columns, so no rename loop is needed afterwards.
                Using daCur As New SqlDataAdapter("SELECT PellenoAse_Cve as Clave, " +
                                                   "PellenoAse_Nol as NombreLargo, " +
                                                   "PellenoAse_Noc as NombreCorto, " +
                                                   "PellenoAse_Zon as Zona, " +
                                                   "PellenoAse_Ema as Correo, " +
                                                   "PellenoAse_Sta as Status " +
                                                   "FROM PellenoAse ORDER BY PellenoAse_Nol", cnCur)
                    daCur.Fill(dt)
                End Using
            End Using
        Catch ex As Exception
        End Try
        dt = Trim_Datatable(dt)
        Return dt
    End Function
    Public Sub WriteLog(strMsg As String)
        Try
            ' The timestamp has seven fractional digits, so lines written close together still
            ' sort in order.
            Dim strFecha As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss:fffffff")
            Using w As New IO.StreamWriter(mPathLogs + "WSDL_Pelleno.log", True)
                ' PadLeft(16) right-aligns the IP so the message column lines up. If mIp or the
                ' log folder is missing, the exception is caught and the line is silently dropped.
                w.WriteLine(strFecha + " >> /> SessionID: " + mStrGUID + " -- " + mIp.PadLeft(16) + " -- " + strMsg)
            End Using
        Catch ex As Exception

        End Try
    End Sub
    Public Sub WriteErrLog(strMsg As String)
        Try
            Dim strFecha As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss:fffffff")
            Using w As New IO.StreamWriter(mPathLogs + "WSDL_Pelleno_Errors.log", True)
                w.WriteLine(strFecha + " >> /> SessionID: " + mStrGUID + " -- " + mIp.PadLeft(16) + " -- " + strMsg)
            End Using
        Catch ex As Exception

        End Try
    End Sub
    Public Function FileToArray(filePath As String) As String()
        Dim result As New ArrayList()
        Dim fs As StreamReader = Nothing
        Try
            fs = New StreamReader(filePath)

            ' Peek returns -1 at end of file. On a read error the lines read so far are still
            ' returned, and a missing file gives an empty array.
            While fs.Peek() >= 0
                result.Add(fs.ReadLine())
            End While
        Catch ex As Exception
            WriteErrLog("FileToArray" & vbCrLf & ex.Message)
        Finally
            If fs IsNot Nothing Then
                fs.Close()
            End If
        End Try

        Return DirectCast(result.ToArray(GetType(String)), String())
    End Function
    Public Function DatabaseExists(dbName As String) As Boolean
        Try
            Dim sqlStr As String
            Dim sqlCmd As SqlCommand

            ' The connection string names no database, so the lookup runs against the server's
            ' catalogue. As a side effect it overwrites the public connectionString.
            connectionString = "Server=" + mStrSvrPellenoSQL + ";uid=" + mStrSqlUsr + ";pwd=" + mStrSqlPas
            sqlStr = "select name from master.sys.databases where name=@name"
            Dim sqlConn As New SqlConnection(connectionString)
            sqlCmd = New SqlCommand(sqlStr, sqlConn)
            ' A Nothing name is sent as an empty string instead of failing the parameter.
            sqlCmd.Parameters.AddWithValue("@name", If(dbName, ""))
            sqlConn.Open()
            ' True only when a database with exactly that name is listed. Any connection or query
            ' error gives False.
            DatabaseExists = sqlCmd.ExecuteReader().HasRows
            sqlConn.Close()
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function GetUrlTxtData() As Boolean
        Try
            If File.Exists(mPathDocs + "\Url.txt") Then
                Dim strLines() As String
                strLines = File.ReadAllLines(mPathDocs + "\Url.txt")
                ' Url.txt needs four lines: server, licence, SQL user and password. With fewer lines
                ' the fields read so far are already set when the index error is caught and False is
                ' returned.
                mStrSvrPellenoSQL = strLines(0)
                mStrSQLSvr = mStrSvrPellenoSQL
                mStrSqlLic = strLines(1)
                mStrYear = DateTime.Now.Year.ToString
                ' For example, licence line "123" gives BDOpe_123_ followed by the four-digit
                ' current year, so the operational database changes with the calendar year.
                mStrBDOpe = "BDOpe_" + mStrSqlLic + "_" + mStrYear
                mStrSqlUsr = strLines(2)
                mStrSqlPas = strLines(3)
                mStrBDOpeConn = "Server=" + mStrSvrPellenoSQL + ";uid=" + mStrSqlUsr + ";pwd=" + mStrSqlPas + ";database=" + mStrBDOpe + ";Connection Timeout=30"
                mStrBDPellenoConn = "Server=" + mStrSvrPellenoSQL + ";uid=" + mStrSqlUsr + ";pwd=" + mStrSqlPas + ";database=BDPelleno;Connection Timeout=30"
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    Function BuildIndex(
                        table As DataTable,
                        keyColumnIndex As Integer
                    ) As Dictionary(Of String, DataRow)

        ' The capacity is preset to the row count so the dictionary does not resize while filling.
        Dim index As New Dictionary(Of String, DataRow)(table.Rows.Count)
        For Each row As DataRow In table.Rows
            ' The key value is converted implicitly to String. With a duplicate key the later row
            ' replaces the earlier one.
            index(row(keyColumnIndex)) = row
        Next
        Return index
    End Function
    ''' <summary>
    ''' The table is changed in place and the same instance is returned. Only String columns are
    ''' touched.
    ''' </summary>
    Friend Function Trim_Datatable(ByVal dt As DataTable) As DataTable
        For Each dataRow As DataRow In dt.Rows

            For Each dataColumn As DataColumn In dt.Columns
                If dataColumn.DataType = Type.GetType("System.String") Then
                    If IsDBNull(dataRow.Item(dataColumn.ColumnName)) Then
                        ' DBNull becomes "", so callers never need to check for DBNull in text
                        ' columns.
                        dataRow.Item(dataColumn.ColumnName) = ""
                    Else
                        ' .trim is resolved at run time because Item returns Object; the value is
                        ' already known to be a String here.
                        dataRow.Item(dataColumn.ColumnName) = dataRow.Item(dataColumn.ColumnName).trim
                    End If
                End If
            Next
        Next
        Return dt
    End Function
    ''' <summary>
    ''' The column's value as a String, "" where it is DBNull.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function ReadString(rdr As SqlDataReader, index As Integer) As String
        If rdr.IsDBNull(index) Then Return ""
        Return rdr.GetValue(index).ToString
    End Function
End Module
