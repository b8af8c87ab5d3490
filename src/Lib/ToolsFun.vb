Namespace Global.ToolsFun

    ''' <summary>
    ''' Database access on the connection string "ConnectionString" of Web.config.
    ''' </summary>
    Public Module MsDbFun
        Private ReadOnly Property ConnString As String
            Get
                Return ConfigurationManager.ConnectionStrings("ConnectionString").ConnectionString
            End Get
        End Property

        Public Function NewConn() As SqlConnection
            Dim cn As New SqlConnection(ConnString)
            cn.Open()
            Return cn
        End Function

        Public Sub CloseConn(ByVal cn As SqlConnection)
            If cn IsNot Nothing Then cn.Close()
        End Sub

        Public Function GetDbTable(ByVal strSql As String) As DataTable
            Return GetDbTable(New SqlCommand(strSql))
        End Function

        ''' <summary>
        ''' Fills a table from the command. A command without a connection gets one that Fill
        ''' opens and closes again; a given connection is left as it is. An error reaches the
        ''' caller as the SqlException.
        ''' </summary>
        Public Function GetDbTable(ByVal cm As SqlCommand) As DataTable
            If cm.Connection Is Nothing Then cm.Connection = New SqlConnection(ConnString)
            Dim dt As New DataTable
            Using da As New SqlDataAdapter(cm)
                da.Fill(dt)
            End Using
            Return dt
        End Function

        ''' <summary>
        ''' Runs the statement on cn when one is given, otherwise on a connection of its own,
        ''' and gives the number of rows it changed.
        ''' </summary>
        Public Function GetDbExec(ByVal strSql As String, Optional ByVal parOption As Object = Nothing, Optional ByVal cn As SqlConnection = Nothing) As Integer
            If cn IsNot Nothing Then Return New SqlCommand(strSql, cn).ExecuteNonQuery()
            Using cnOwn As SqlConnection = NewConn()
                Return New SqlCommand(strSql, cnOwn).ExecuteNonQuery()
            End Using
        End Function
    End Module

    Public Module WebMsgFun
        ''' <summary>
        ''' Writes the message as a browser alert straight into the response, so that it is sent
        ''' even when Response.End() follows.
        ''' </summary>
        Public Sub Show(ByVal strMsg As String)
            HttpContext.Current.Response.Write("<script type=""text/javascript"">alert('" & HttpUtility.JavaScriptStringEncode(strMsg) & "');</script>")
        End Sub
    End Module

    Public Module WebDDListFun
        ''' <summary>
        ''' Fills the list with a first item strFirstText of value "", then one item a row from the
        ''' table's Name and Code columns.
        ''' </summary>
        Public Sub SetItems(ByVal ddl As ListControl, ByVal dt As DataTable, ByVal strFirstText As String, Optional ByVal parSelected As Object = Nothing, Optional ByVal parOption1 As Boolean = False, Optional ByVal parOption2 As Boolean = False)
            ddl.Items.Clear()
            ddl.Items.Add(New ListItem(strFirstText, ""))
            For Each dr As DataRow In dt.Rows
                ddl.Items.Add(New ListItem(dr("Name") & "", dr("Code") & ""))
            Next
        End Sub

        ''' <summary>
        ''' Gives the index of the item with that value, or -1.
        ''' </summary>
        Public Function FindIdx(ByVal items As ListItemCollection, ByVal strValue As String) As Integer
            Return items.IndexOf(items.FindByValue(strValue))
        End Function
    End Module

    Public Module WebDateFun
        ''' <summary>
        ''' Reads a date in the pages' form, ROC year/month/day: "115/01/01" is 1 January 2026.
        ''' </summary>
        Public Function StrToDate(ByVal strDate As String) As Date
            Dim aryPart As String() = Split(strDate, "/")
            Return New Date(CInt(aryPart(0)) + 1911, CInt(aryPart(1)), CInt(aryPart(2)))
        End Function
    End Module

End Namespace
