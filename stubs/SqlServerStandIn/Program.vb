' Stand-in for SQL Server, which can't be had here. It listens on 127.0.0.1 at the port given,
' speaks as much TDS 7.4 as System.Data.SqlClient uses (PRELOGIN without encryption, LOGIN7,
' SQL batches and sp_executesql calls), turns the T-SQL that this program sends into SQLite's
' dialect and runs it on one SQLite database file, one SQLite connection a client connection.
' Usage: SqlServerStandIn <port> <database file> [script.sql ...]; the scripts run first.

Module Program
    Private strDbFile As String

    Sub Main(args As String())
        strDbFile = args(1)
        Using cn As SqliteConnection = OpenDb()
            For Each strFile As String In args.Skip(2)
                For Each strStmt As String In Translate(File.ReadAllText(strFile))
                    Using cm As New SqliteCommand(strStmt, cn)
                        cm.ExecuteNonQuery()
                    End Using
                Next
            Next
        End Using
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim thread As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            thread.Start()
        Loop
    End Sub

    Private Function OpenDb() As SqliteConnection
        Dim cn As New SqliteConnection("Data Source=" & strDbFile & ";Pooling=False")
        cn.Open()
        cn.CreateFunction("Len", Function(x As Object) If(IsNull(x), Nothing, CObj(CStr(x).TrimEnd(" "c).Length)))
        cn.CreateFunction("STR", Function(x As Object) If(IsNull(x), Nothing, CObj(Math.Round(CDbl(x), MidpointRounding.AwayFromZero).ToString("0").PadLeft(10))))
        cn.CreateFunction("tsql_left", Function(x As Object, n As Long) If(IsNull(x), Nothing, CObj(Left(CStr(x), CInt(n)))))
        cn.CreateFunction("tsql_convert", Function(n As Long, x As Object) If(IsNull(x), Nothing, CObj(Left(CStr(x), CInt(n)))))
        Return cn
    End Function

    Private Function IsNull(x As Object) As Boolean
        Return x Is Nothing OrElse TypeOf x Is DBNull
    End Function

    ' Each pair is a T-SQL form and the SQLite form that replaces it, applied to a statement whose
    ' string literals have been set aside.
    Private ReadOnly aryRules As String()() = {
        New String() {"\[(\w+)\]", "$1"},
        New String() {"\bdbo\.", ""},
        New String() {"\bCOLLATE\s+\w+", "COLLATE NOCASE"},
        New String() {"\bON\s+PRIMARY\b", ""},
        New String() {"^\s*ALTER\s+TABLE\s+(\w+)\s+WITH\s+NOCHECK\s+ADD\s+CONSTRAINT\s+(\w+)\s+PRIMARY\s+KEY\s+CLUSTERED\s*(\([^)]*\))", "CREATE UNIQUE INDEX $2 ON $1 $3"},
        New String() {"##?(\w+)", "temp.t_$1"},
        New String() {"\bIsNull\s*\(", "ifnull("},
        New String() {"\bLeft\s*\(", "tsql_left("},
        New String() {"\bCONVERT\s*\(\s*NVARCHAR\s*\(\s*(\d+)\s*\)\s*,", "tsql_convert($1,"},
        New String() {"\+", "||"},
        New String() {"^\s*Insert\s+(?!Into\b)", "Insert Into "},
        New String() {"^\s*Select\s+(.*?)\s+Into\s+(temp\.\w+)\s+From\b", "Create Table $2 As Select $1 From"}}

    ''' <summary>
    ''' Splits a batch into its statements and gives each in SQLite's dialect.
    ''' </summary>
    Function Translate(strSql As String) As List(Of String)
        Dim lstLiteral As New List(Of String)
        ' String literals are set aside and comments dropped in one pass, so that neither is read
        ' as the other.
        strSql = Regex.Replace(strSql, "N?('(?:[^']|'')*')|--[^\n]*", Function(m As Match)
                                                                    If Not m.Groups(1).Success Then Return ""
                                                                    lstLiteral.Add(m.Groups(1).Value)
                                                                    Return ChrW(1) & (lstLiteral.Count - 1) & ChrW(1)
                                                                End Function)
        Dim lstStmt As New List(Of String)
        For Each strStmt As String In strSql.Split(";"c)
            For Each aryRule As String() In aryRules
                strStmt = Regex.Replace(strStmt, aryRule(0), aryRule(1), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Next
            strStmt = Regex.Replace(strStmt, ChrW(1) & "(\d+)" & ChrW(1), Function(m As Match) lstLiteral(CInt(m.Groups(1).Value)))
            If strStmt.Trim() <> "" Then lstStmt.Add(strStmt)
        Next
        Return lstStmt
    End Function

    Private Sub Serve(client As TcpClient)
        Using cn As SqliteConnection = OpenDb(), stream As NetworkStream = client.GetStream()
            Try
                Do
                    Dim intType As Integer
                    Dim aryData As Byte() = ReadMessage(stream, intType)
                    Dim reply As New TdsWriter
                    Select Case intType
                        Case &H12 ' PRELOGIN: VERSION and ENCRYPTION = not supported
                            reply.Bytes(0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 12, 0, 7, &HD0, 0, 0, 2)
                        Case &H10 ' LOGIN7: whoever signs in is let in
                            reply.Bytes(&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0)
                            reply.Bytes(&HAD, 24, 0, 1, &H74, 0, 0, 4) : reply.BVarchar("StandIn") : reply.Bytes(12, 0, 7, &HD0)
                            reply.Done(&HFD, 0, 0)
                        Case 1 ' SQL batch
                            Run(cn, reply, Encoding.Unicode.GetString(aryData, BitConverter.ToInt32(aryData, 0), aryData.Length - BitConverter.ToInt32(aryData, 0)), Nothing)
                        Case 3 ' RPC: sp_executesql
                            Dim reader As New TdsReader(aryData)
                            Dim strStmt As String = reader.Param().Value
                            reader.Param()
                            Dim lstParam As New List(Of KeyValuePair(Of String, Object))
                            Do While reader.HasMore
                                lstParam.Add(reader.Param())
                            Loop
                            Run(cn, reply, strStmt, lstParam)
                        Case 6 ' attention
                            reply.Done(&HFD, &H20, 0)
                    End Select
                    reply.Send(stream)
                Loop
            Catch ex As EndOfStreamException
            Catch ex As IOException
            Catch ex As Exception
                Console.WriteLine(ex)
            End Try
        End Using
        client.Close()
    End Sub

    Private Function ReadMessage(stream As Stream, ByRef intType As Integer) As Byte()
        Dim msData As New MemoryStream
        Dim aryHeader(7) As Byte
        Do
            stream.ReadExactly(aryHeader, 0, 8)
            intType = aryHeader(0)
            Dim aryBody((aryHeader(2) * 256 + aryHeader(3)) - 9) As Byte
            stream.ReadExactly(aryBody, 0, aryBody.Length)
            msData.Write(aryBody, 0, aryBody.Length)
        Loop Until (aryHeader(1) And 1) = 1
        Return msData.ToArray()
    End Function

    ''' <summary>
    ''' Runs each statement and writes its rows or row count; the first error ends the batch.
    ''' lstParam is Nothing for a batch and the parameters of an sp_executesql call.
    ''' </summary>
    Private Sub Run(cn As SqliteConnection, reply As TdsWriter, strSql As String, lstParam As List(Of KeyValuePair(Of String, Object)))
        Dim intDone As Integer = If(lstParam Is Nothing, &HFD, &HFF)
        Dim lstStmt As List(Of String) = Translate(strSql)
        For I As Integer = 0 To lstStmt.Count - 1
            Dim intMore As Integer = If(I < lstStmt.Count - 1 OrElse lstParam IsNot Nothing, 1, 0)
            Try
                Using cm As New SqliteCommand(lstStmt(I), cn)
                    For Each par As KeyValuePair(Of String, Object) In If(lstParam, New List(Of KeyValuePair(Of String, Object)))
                        cm.Parameters.AddWithValue(par.Key, If(par.Value, DBNull.Value))
                    Next
                    Using dr As SqliteDataReader = cm.ExecuteReader()
                        If dr.FieldCount = 0 Then
                            reply.Done(intDone, intMore Or If(dr.RecordsAffected >= 0, &H10, 0), Math.Max(dr.RecordsAffected, 0))
                            Continue For
                        End If
                        Dim lstRow As New List(Of Object())
                        Do While dr.Read()
                            Dim aryValue(dr.FieldCount - 1) As Object
                            dr.GetValues(aryValue)
                            lstRow.Add(aryValue)
                        Loop
                        ' SQLite names a column of a parenthesized join "name:1" when the join holds two
                        ' columns of that name; SQL Server gives the plain name.
                        reply.Rows(Enumerable.Range(0, dr.FieldCount).Select(Function(c) Regex.Replace(dr.GetName(c), ":\d+$", "")).ToArray(), lstRow)
                        reply.Done(intDone, intMore Or &H10, lstRow.Count)
                    End Using
                End Using
            Catch ex As Exception
                reply.SqlError(If(ex.Message.Contains("no such table"), 208, 50000), ex.Message)
                reply.Done(If(lstParam Is Nothing, &HFD, &HFE), 2, 0)
                Exit Sub
            End Try
        Next
        If lstParam IsNot Nothing Then reply.Done(&HFE, 0, 0)
    End Sub

End Module
