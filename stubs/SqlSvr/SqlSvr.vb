' Stand-in for Microsoft SQL Server, which these machines can't have: a TDS 7.4 server on 127.0.0.1 that
' hands each SQL batch to SQLite (Mono.Data.Sqlite) and answers with its result sets, row counts or errors.
' It accepts any login. Usage: mono SqlSvr.exe [port (1433)] [SQLite file (BDPdv.db)] [SQL file to run first ...]
Module SqlSvr
    ''' <summary>
    ''' One SQLite connection serves every client, and Ejecutar locks it for each batch. All clients
    ''' therefore share one session and its open transactions in this stub, unlike SQL Server, which
    ''' gives each login its own session.
    ''' </summary>
    Dim cnnDb As SqliteConnection

    Sub Main(ByVal args As String())
        Dim intPort As Integer = If(args.Length > 0, CInt(args(0)), 1433)
        cnnDb = New SqliteConnection("Data Source=" & If(args.Length > 1, args(1), "BDPdv.db"))
        cnnDb.Open()
        ' SQL Server scripts: batches split by GO lines
        For intI As Integer = 2 To args.Length - 1
            For Each strLote As String In Regex.Split(File.ReadAllText(args(intI)), "^GO\s*$", RegexOptions.Multiline)
                Using cmd As New SqliteCommand(strLote, cnnDb)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        Next

        Dim lisSvr As New TcpListener(IPAddress.Loopback, intPort)
        lisSvr.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1," & intPort)
        Do
            Dim cliSql As TcpClient = lisSvr.AcceptTcpClient()
            Dim thr As New Thread(Sub() Atender(cliSql))
            thr.IsBackground = True
            thr.Start()
        Loop
    End Sub

    ' One connection: reads each message (one or more packets) and answers it
    Private Sub Atender(ByVal cliSql As TcpClient)
        Using stm As NetworkStream = cliSql.GetStream()
            Try
                Do
                    Dim msg As New MemoryStream
                    Dim bytTipo As Byte
                    Dim bytHdr(7) As Byte
                    Do
                        If Not Leer(stm, bytHdr) Then Exit Sub
                        bytTipo = bytHdr(0)
                        Dim bytDat((bytHdr(2) * 256 + bytHdr(3)) - 9) As Byte
                        If Not Leer(stm, bytDat) Then Exit Sub
                        msg.Write(bytDat, 0, bytDat.Length)
                    Loop Until (bytHdr(1) And 1) = 1

                    Dim bytMsg As Byte() = msg.ToArray()
                    ' Only prelogin, login and SQL batch messages get an answer in this stub. Any
                    ' other type, such as the RPC call SqlClient uses for commands with
                    ' parameters, is read and gets no reply, whereas SQL Server answers it.
                    Select Case bytTipo
                        Case &H12
                            Enviar(stm, Prelogin())
                        Case &H10
                            Enviar(stm, Login(bytMsg))
                        Case &H1
                            Dim intHdr As Integer = BitConverter.ToInt32(bytMsg, 0)
                            Enviar(stm, Ejecutar(Encoding.Unicode.GetString(bytMsg, intHdr, bytMsg.Length - intHdr)))
                    End Select
                Loop
            Catch ex As IOException
            Finally
                cliSql.Close()
            End Try
        End Using
    End Sub

    Private Function Leer(ByVal stm As Stream, ByVal buf As Byte()) As Boolean
        Dim intPos As Integer = 0
        Do While intPos < buf.Length
            Dim intN As Integer = stm.Read(buf, intPos, buf.Length - intPos)
            If intN <= 0 Then Return False
            intPos += intN
        Loop
        Return True
    End Function

    ' Sends a reply (type 4) in packets of at most 4096 bytes
    Private Sub Enviar(ByVal stm As Stream, ByVal bytDat As Byte())
        Dim intPos As Integer = 0
        Dim bytId As Byte = 1
        Do
            Dim intLen As Integer = Math.Min(4088, bytDat.Length - intPos)
            Dim bytUlt As Byte = If(intPos + intLen >= bytDat.Length, CByte(1), CByte(0))
            Dim bytHdr As Byte() = {4, bytUlt, CByte((intLen + 8) \ 256), CByte((intLen + 8) Mod 256), 0, 0, bytId, 0}
            stm.Write(bytHdr, 0, 8)
            stm.Write(bytDat, intPos, intLen)
            intPos += intLen
            bytId = CByte((bytId + 1) Mod 256)
        Loop While intPos < bytDat.Length
        stm.Flush()
    End Sub

    Private Function Prelogin() As Byte()
        ' options: VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS; then their data
        Return {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, &HFF,
                16, 0, 0, 0, 0, 0, 2, 0, 0}
    End Function

    Private Function Login(ByVal bytMsg As Byte()) As Byte()
        ' Only the database name is read from the login. Any name is accepted and echoed back, and
        ' every name reaches the same SQLite file. SQL Server instead fails the login when the
        ' database does not exist.
        Dim strBD As String = Encoding.Unicode.GetString(bytMsg, BitConverter.ToUInt16(bytMsg, 68), 2 * BitConverter.ToUInt16(bytMsg, 70))
        Dim w As New BinaryWriter(New MemoryStream)
        EnvChange(w, 1, Texto(strBD), Texto(""))
        EnvChange(w, 7, {5, 9, 4, &HD0, 0, &H34}, {0})
        EnvChange(w, 4, Texto("4096"), Texto("4096"))
        Dim bytAck As Byte() = Texto("SqlSvr")
        w.Write(CByte(&HAD))
        w.Write(CUShort(10 + bytAck.Length))
        w.Write({CByte(1), CByte(&H74), CByte(0), CByte(0), CByte(4)})
        w.Write(bytAck)
        w.Write({CByte(16), CByte(0), CByte(0), CByte(0)})
        Done(w, 0, 0)
        Return CType(w.BaseStream, MemoryStream).ToArray()
    End Function

    Private Sub EnvChange(ByVal w As BinaryWriter, ByVal bytTipo As Byte, ByVal bytNuevo As Byte(), ByVal bytViejo As Byte())
        w.Write(CByte(&HE3))
        w.Write(CUShort(1 + bytNuevo.Length + bytViejo.Length))
        w.Write(bytTipo)
        w.Write(bytNuevo)
        w.Write(bytViejo)
    End Sub

    ' B_VARCHAR: count of UTF-16 characters, then UTF-16LE
    Private Function Texto(ByVal str As String) As Byte()
        Dim bytStr As Byte() = Encoding.Unicode.GetBytes(str)
        Dim bytRes(bytStr.Length) As Byte
        bytRes(0) = CByte(str.Length)
        bytStr.CopyTo(bytRes, 1)
        Return bytRes
    End Function

    Private Sub Done(ByVal w As BinaryWriter, ByVal intStatus As Integer, ByVal lngFilas As Long)
        w.Write(CByte(&HFD))
        w.Write(CUShort(intStatus))
        w.Write(CUShort(0))
        w.Write(lngFilas)
    End Sub

    ' Runs one batch on SQLite: a result set with its rows, the rows changed, or the error
    Private Function Ejecutar(ByVal strSql As String) As Byte()
        Dim w As New BinaryWriter(New MemoryStream)
        Try
            Dim strTipos As String()
            Dim strNombres As String()
            Dim lstFilas As New List(Of Object())
            Dim intCambios As Integer
            SyncLock cnnDb
                ' Only the reader's first result set is encoded, whereas SQL Server sends one for
                ' each statement of the batch that returns rows.
                Using cmd As New SqliteCommand(strSql, cnnDb), dar As SqliteDataReader = cmd.ExecuteReader()
                    ReDim strTipos(dar.FieldCount - 1), strNombres(dar.FieldCount - 1)
                    For intI As Integer = 0 To dar.FieldCount - 1
                        strNombres(intI) = dar.GetName(intI)
                        strTipos(intI) = dar.GetDataTypeName(intI).ToUpper()
                    Next
                    Do While dar.Read()
                        Dim objFila(dar.FieldCount - 1) As Object
                        dar.GetValues(objFila)
                        lstFilas.Add(objFila)
                    Loop
                    dar.Close()
                    intCambios = dar.RecordsAffected
                End Using
            End SyncLock

            If strNombres.Length = 0 Then
                Done(w, &H10, Math.Max(intCambios, 0))
                Return CType(w.BaseStream, MemoryStream).ToArray()
            End If

            ' a column with no declared type (an expression) takes the type of its first value
            For intI As Integer = 0 To strTipos.Length - 1
                If strTipos(intI) = "" Then
                    For Each objFila As Object() In lstFilas
                        If Not IsDBNull(objFila(intI)) Then
                            strTipos(intI) = If(TypeOf objFila(intI) Is Long, "BIGINT", objFila(intI).GetType().Name.ToUpper())
                            Exit For
                        End If
                    Next
                End If
            Next

            w.Write(CByte(&H81))
            w.Write(CUShort(strNombres.Length))
            For intI As Integer = 0 To strNombres.Length - 1
                w.Write(0)
                w.Write(CUShort(1))
                Dim t As String = strTipos(intI)
                If t.Contains("BIGINT") Then
                    strTipos(intI) = "I8"
                    w.Write({CByte(&H26), CByte(8)})
                ElseIf t.Contains("INT") Then
                    strTipos(intI) = "I4"
                    w.Write({CByte(&H26), CByte(4)})
                ElseIf t.Contains("DEC") OrElse t.Contains("NUM") Then
                    ' precision and scale as declared: decimal(18,2)
                    Dim strPS As String() = (t & "(18,2)").Split("("c)(1).TrimEnd(")"c).Split(","c)
                    strTipos(intI) = strPS(1)
                    w.Write({CByte(&H6A), CByte(17), CByte(strPS(0)), CByte(strPS(1))})
                ElseIf t.Contains("DATE") OrElse t.Contains("TIME") Then
                    strTipos(intI) = "DT"
                    w.Write({CByte(&H6F), CByte(8)})
                ElseIf t.Contains("REAL") OrElse t.Contains("FLOA") OrElse t.Contains("DOUB") Then
                    strTipos(intI) = "FLT"
                    w.Write({CByte(&H6D), CByte(8)})
                Else
                    strTipos(intI) = "TXT"
                    w.Write({CByte(&HE7), CByte(&H40), CByte(&H1F), CByte(9), CByte(4), CByte(&HD0), CByte(0), CByte(&H34)})
                End If
                w.Write(Texto(strNombres(intI)))
            Next

            For Each objFila As Object() In lstFilas
                w.Write(CByte(&HD1))
                For intI As Integer = 0 To objFila.Length - 1
                    Valor(w, objFila(intI), strTipos(intI))
                Next
            Next
            Done(w, &H10, lstFilas.Count)
        Catch ex As Exception
            w = New BinaryWriter(New MemoryStream)
            Dim bytMsg As Byte() = Encoding.Unicode.GetBytes(ex.Message)
            Dim bytSvr As Byte() = Texto("SqlSvr")
            w.Write(CByte(&HAA))
            w.Write(CUShort(4 + 1 + 1 + 2 + bytMsg.Length + bytSvr.Length + 1 + 4))
            w.Write(50000)
            w.Write({CByte(1), CByte(16)})
            w.Write(CUShort(ex.Message.Length))
            w.Write(bytMsg)
            w.Write(bytSvr)
            w.Write(CByte(0))
            w.Write(1)
            Done(w, 2, 0)
        End Try
        Return CType(w.BaseStream, MemoryStream).ToArray()
    End Function

    ' One value of a row, in the type its column was announced with
    Private Sub Valor(ByVal w As BinaryWriter, ByVal obj As Object, ByVal strTipo As String)
        If IsDBNull(obj) Then
            If strTipo = "TXT" Then w.Write(CUShort(&HFFFF)) Else w.Write(CByte(0))
            Return
        End If
        Select Case strTipo
            Case "I8"
                w.Write(CByte(8))
                w.Write(Convert.ToInt64(obj))
            Case "I4"
                w.Write(CByte(4))
                w.Write(Convert.ToInt32(obj))
            Case "DT"
                Dim dat As Date = Convert.ToDateTime(obj)
                w.Write(CByte(8))
                w.Write(CInt((dat.Date - New Date(1900, 1, 1)).TotalDays))
                w.Write(CUInt(dat.TimeOfDay.Ticks * 300 \ TimeSpan.TicksPerSecond))
            Case "FLT"
                w.Write(CByte(8))
                w.Write(Convert.ToDouble(obj))
            Case "TXT"
                Dim bytStr As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(obj))
                w.Write(CUShort(bytStr.Length))
                w.Write(bytStr)
            Case Else
                ' decimal: sign, then the value times 10^scale as a 16-byte unsigned integer
                Dim dec As Decimal = Decimal.Round(Convert.ToDecimal(obj) * CDec(10 ^ CInt(strTipo)))
                Dim intBits As Integer() = Decimal.GetBits(dec)
                w.Write(CByte(17))
                w.Write(If(dec < 0, CByte(0), CByte(1)))
                w.Write(intBits(0))
                w.Write(intBits(1))
                w.Write(intBits(2))
                w.Write(0)
        End Select
    End Sub
End Module
