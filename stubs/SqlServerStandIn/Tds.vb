' The TDS tokens that the SQL Server stand-in writes and the sp_executesql call it reads.

''' <summary>
''' Collects the tokens of one reply and sends them as packets of type 4.
''' </summary>
Class TdsWriter
    Private ReadOnly msData As New MemoryStream
    Private ReadOnly bw As New BinaryWriter(msData)

    Sub Bytes(ParamArray aryByte As Integer())
        For Each intByte As Integer In aryByte
            bw.Write(CByte(intByte))
        Next
    End Sub

    Sub BVarchar(strText As String)
        bw.Write(CByte(strText.Length))
        bw.Write(Encoding.Unicode.GetBytes(strText))
    End Sub

    ''' <summary>
    ''' DONE (&amp;HFD), DONEPROC (&amp;HFE) or DONEINPROC (&amp;HFF); status 1 more, 2 error,
    ''' &amp;H10 the count is valid, &amp;H20 attention.
    ''' </summary>
    Sub Done(intToken As Integer, intStatus As Integer, lngCount As Long)
        Bytes(intToken, intStatus, 0, 0, 0)
        bw.Write(lngCount)
    End Sub

    Sub SqlError(intNumber As Integer, strMessage As String)
        Bytes(&HAA)
        bw.Write(CUShort(4 + 1 + 1 + 2 + strMessage.Length * 2 + 15 + 1 + 4))
        bw.Write(intNumber)
        ' State is always 1, severity 16 and line number 1, whereas SQL Server sends the error's
        ' own state, severity and line.
        Bytes(1, 16)
        bw.Write(CUShort(strMessage.Length))
        bw.Write(Encoding.Unicode.GetBytes(strMessage))
        BVarchar("StandIn")
        BVarchar("")
        bw.Write(1)
    End Sub

    ''' <summary>
    ''' Writes COLMETADATA and one ROW a row. A column whose values are all integers goes as
    ''' bigint, all numbers as float, anything else (or nothing but NULLs) as nvarchar(4000).
    ''' </summary>
    Sub Rows(aryName As String(), lstRow As List(Of Object()))
        ' SQL Server sends each column's declared type. Here the type comes from the values, so a
        ' date column, which SQLite holds as text, arrives as nvarchar text rather than as a date.
        Dim aryKind(aryName.Length - 1) As Integer
        Bytes(&H81)
        bw.Write(CUShort(aryName.Length))
        For C As Integer = 0 To aryName.Length - 1
            Dim lstValue As List(Of Object) = lstRow.Select(Function(r) r(C)).Where(Function(v) Not TypeOf v Is DBNull).ToList()
            aryKind(C) = If(lstValue.Count = 0, 2, If(lstValue.All(Function(v) TypeOf v Is Long), 0, If(lstValue.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double), 1, 2)))
            bw.Write(0)
            Bytes(1, 0)
            Select Case aryKind(C)
                Case 0 : Bytes(&H26, 8)
                Case 1 : Bytes(&H6D, 8)
                Case 2 : Bytes(&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34)
            End Select
            BVarchar(aryName(C))
        Next
        For Each aryValue As Object() In lstRow
            Bytes(&HD1)
            For C As Integer = 0 To aryName.Length - 1
                If TypeOf aryValue(C) Is DBNull Then
                    If aryKind(C) = 2 Then Bytes(&HFF, &HFF) Else Bytes(0)
                ElseIf aryKind(C) = 0 Then
                    Bytes(8)
                    bw.Write(CLng(aryValue(C)))
                ElseIf aryKind(C) = 1 Then
                    Bytes(8)
                    bw.Write(Convert.ToDouble(aryValue(C)))
                Else
                    ' Text is cut at 4000 characters, whereas SQL Server sends an nvarchar(max)
                    ' value whole.
                    Dim strValue As String = Left(Convert.ToString(aryValue(C), CultureInfo.InvariantCulture), 4000)
                    bw.Write(CUShort(strValue.Length * 2))
                    bw.Write(Encoding.Unicode.GetBytes(strValue))
                End If
            Next
        Next
    End Sub

    Sub Send(stream As Stream)
        Dim aryData As Byte() = msData.ToArray()
        Dim intPos As Integer = 0
        Dim intPacket As Integer = 1
        Do
            Dim intLength As Integer = Math.Min(4088, aryData.Length - intPos)
            Dim intStatus As Integer = If(intPos + intLength >= aryData.Length, 1, 0)
            stream.Write(New Byte() {4, CByte(intStatus), CByte((intLength + 8) >> 8), CByte((intLength + 8) And 255), 0, 0, CByte(intPacket And 255), 0})
            stream.Write(aryData, intPos, intLength)
            intPos += intLength
            intPacket += 1
        Loop Until intPos >= aryData.Length
    End Sub
End Class

''' <summary>
''' Reads the parameters of an RPC request: name and value, for the types INTN, BITN, FLTN,
''' DATETIMN (as text, the form SQLite compares: a date at midnight as "yyyy-MM-dd", so that it
''' equals a date stored so), NVARCHAR and NCHAR, PLP included, and NTEXT.
''' </summary>
Class TdsReader
    Private ReadOnly aryData As Byte()
    Private intPos As Integer

    Sub New(aryRequest As Byte())
        aryData = aryRequest
        intPos = BitConverter.ToInt32(aryData, 0)
        Dim intNameLength As Integer = BitConverter.ToUInt16(aryData, intPos)
        intPos += If(intNameLength = &HFFFF, 4, 2 + intNameLength * 2) + 2
    End Sub

    ReadOnly Property HasMore As Boolean
        Get
            Return intPos < aryData.Length
        End Get
    End Property

    Function Param() As KeyValuePair(Of String, Object)
        Dim strName As String = Encoding.Unicode.GetString(aryData, intPos + 1, aryData(intPos) * 2)
        intPos += 1 + aryData(intPos) * 2 + 1
        Dim intType As Integer = aryData(intPos)
        Dim objValue As Object = Nothing
        Select Case intType
            Case &H26, &H68, &H6D, &H6F
                Dim intLength As Integer = aryData(intPos + 2)
                intPos += 3
                If intLength > 0 Then objValue = Fixed(intType, intLength)
                intPos += intLength
            Case &HE7, &HEF
                Dim intMax As Integer = BitConverter.ToUInt16(aryData, intPos + 1)
                intPos += 8
                If intMax = &HFFFF Then
                    If BitConverter.ToUInt64(aryData, intPos) = UInt64.MaxValue Then
                        intPos += 8
                    Else
                        intPos += 8
                        Dim msText As New MemoryStream
                        Do
                            Dim intChunk As Integer = BitConverter.ToInt32(aryData, intPos)
                            msText.Write(aryData, intPos + 4, intChunk)
                            intPos += 4 + intChunk
                            If intChunk = 0 Then Exit Do
                        Loop
                        objValue = Encoding.Unicode.GetString(msText.ToArray())
                    End If
                Else
                    Dim intLength As Integer = BitConverter.ToUInt16(aryData, intPos)
                    intPos += 2
                    If intLength <> &HFFFF Then objValue = Encoding.Unicode.GetString(aryData, intPos, intLength) : intPos += intLength
                End If
            Case &H63
                ' NTEXT, which the client sends for a long statement: LONGLEN length, then the text.
                Dim intLength As Integer = BitConverter.ToInt32(aryData, intPos + 10)
                intPos += 14
                If intLength <> -1 Then objValue = Encoding.Unicode.GetString(aryData, intPos, intLength) : intPos += intLength
            Case Else
                ' Any other parameter type, such as decimal, datetime2 or varbinary, throws here,
                ' whereas SQL Server accepts them.
                Throw New NotSupportedException("TDS type " & intType)
        End Select
        Return New KeyValuePair(Of String, Object)(strName, objValue)
    End Function

    Private Function Fixed(intType As Integer, intLength As Integer) As Object
        Select Case intType
            Case &H6D
                Return If(intLength = 4, CDbl(BitConverter.ToSingle(aryData, intPos)), BitConverter.ToDouble(aryData, intPos))
            Case &H6F
                Dim dtmValue As Date = If(intLength = 4,
                    New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(aryData, intPos)).AddMinutes(BitConverter.ToUInt16(aryData, intPos + 2)),
                    New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(aryData, intPos)).AddMilliseconds(BitConverter.ToUInt32(aryData, intPos + 4) * 10 / 3))
                ' A datetime parameter reaches SQLite as text with fractions of a second dropped,
                ' whereas SQL Server compares it as a date with its milliseconds.
                Return dtmValue.ToString(If(dtmValue.TimeOfDay = TimeSpan.Zero, "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"), CultureInfo.InvariantCulture)
            Case Else
                Select Case intLength
                    Case 1 : Return CLng(aryData(intPos))
                    Case 2 : Return CLng(BitConverter.ToInt16(aryData, intPos))
                    Case 4 : Return CLng(BitConverter.ToInt32(aryData, intPos))
                    Case Else : Return BitConverter.ToInt64(aryData, intPos)
                End Select
        End Select
    End Function
End Class
