' One client connection of the SQL Server stand-in: reads TDS messages, runs them on PostgreSQL, answers in TDS.
Public Class TdsSession
    Private Const PACKET_SIZE As Integer = 4096
    Private Const DONE_MORE As Integer = &H1, DONE_ERROR As Integer = &H2, DONE_COUNT As Integer = &H10
    Private Shared ReadOnly COLLATION As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private ReadOnly myClient As Net.Sockets.TcpClient
    Private ReadOnly myStream As Stream
    Private myPg As NpgsqlConnection
    Private myTrn As NpgsqlTransaction
    Private myTrnId As Long

    Public Sub New(ByVal parClient As Net.Sockets.TcpClient)
        myClient = parClient
        myStream = parClient.GetStream()
    End Sub

    Public Sub Run()
        Try
            Do
                Dim myType, myStatus As Integer
                Dim myData As Byte() = ReadMessage(myType, myStatus)
                If myData Is Nothing Then Exit Do
                ' Status bit 0x08 is RESETCONNECTION. This stub only rolls back a transaction left
                ' open, while SQL Server resets the whole session state before running the
                ' request.
                If (myStatus And &H8) <> 0 AndAlso myTrn IsNot Nothing Then EndTransaction(False)
                Dim myOut As New BinaryWriter(New MemoryStream(), Encoding.Unicode)
                Select Case myType
                    Case &H12 : WritePreLogin(myOut)
                    Case &H10 : Login(myOut)
                    Case &H1 : RunBatch(myOut, myData)
                    Case &H3 : RunRpc(myOut, myData)
                    Case &HE : RunTransaction(myOut, myData)
                    ' An attention only gets a DONE with DONE_ATTN (0x20). Each request here runs
                    ' to its end before the next read, so nothing is stopped, while SQL Server
                    ' cancels the request that is running.
                    Case &H6 : WriteDone(myOut, &HFD, &H20, 0, 0)
                End Select
                SendMessage(CType(myOut.BaseStream, MemoryStream).ToArray())
            Loop
        Catch ex As Exception
            If Not TypeOf ex Is IOException Then Console.Error.WriteLine(ex)
        Finally
            If myPg IsNot Nothing Then myPg.Dispose()
            myClient.Close()
        End Try
    End Sub

    ' a whole message: its packets' data joined, with the first packet's type and status
    Private Function ReadMessage(ByRef parType As Integer, ByRef parStatus As Integer) As Byte()
        Dim myData As New MemoryStream()
        Dim myHeader(7) As Byte
        Dim myFirst As Boolean = True
        Do
            If Not ReadExact(myHeader) Then Return Nothing
            If myFirst Then parType = myHeader(0) : parStatus = myHeader(1) : myFirst = False
            Dim myBody((myHeader(2) * 256 + myHeader(3)) - 9) As Byte
            If Not ReadExact(myBody) Then Return Nothing
            myData.Write(myBody, 0, myBody.Length)
            If (myHeader(1) And 1) <> 0 Then Return myData.ToArray()
        Loop
    End Function

    Private Function ReadExact(ByVal parBuffer As Byte()) As Boolean
        Dim myRead As Integer = 0
        While myRead < parBuffer.Length
            Dim myCount As Integer = myStream.Read(parBuffer, myRead, parBuffer.Length - myRead)
            If myCount = 0 Then Return False
            myRead += myCount
        End While
        Return True
    End Function

    Private Sub SendMessage(ByVal parData As Byte())
        Dim myOffset As Integer = 0
        Dim myPacketId As Integer = 1
        Do
            Dim myCount As Integer = Math.Min(PACKET_SIZE - 8, parData.Length - myOffset)
            Dim myLast As Boolean = myOffset + myCount >= parData.Length
            Dim myLength As Integer = myCount + 8
            myStream.Write({&H4, CByte(If(myLast, 1, 0)), CByte(myLength >> 8), CByte(myLength And &HFF), 0, 0, CByte(myPacketId And &HFF), 0}, 0, 8)
            myStream.Write(parData, myOffset, myCount)
            myOffset += myCount
            myPacketId += 1
            If myLast Then Exit Do
        Loop
        myStream.Flush()
    End Sub

    ' where a request's data starts after its ALL_HEADERS
    Private Shared Function SkipHeaders(ByVal parData As Byte()) As Integer
        ' Only the total length of ALL_HEADERS is read. The transaction descriptor inside it is
        ' ignored, so statements run in this session's myTrn, while SQL Server uses the
        ' descriptor.
        Return BitConverter.ToInt32(parData, 0)
    End Function

    Private Sub WritePreLogin(ByVal parOut As BinaryWriter)
        ' VERSION at 21 (6 bytes), ENCRYPTION at 27 (2: not supported), INSTOPT at 28, MARS at 29 (off)
        parOut.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 15, 0, 0, 0, 0, 0, 2, 0, 0})
    End Sub

    ''' <summary>
    ''' Any LOGIN7 is taken: its user, password and database are never read, while SQL Server checks
    ''' the login. The packet size is fixed at PACKET_SIZE, not negotiated.
    ''' </summary>
    Private Sub Login(ByVal parOut As BinaryWriter)
        myPg = New NpgsqlConnection(Program.PgConnString)
        myPg.Open()
        WriteEnvChange(parOut, 1, StringBytes(myPg.Database), StringBytes("master"))
        WriteEnvChange(parOut, 7, COLLATION, {})
        WriteEnvChange(parOut, 4, StringBytes(CStr(PACKET_SIZE)), StringBytes(CStr(PACKET_SIZE)))
        Dim myName As Byte() = StringBytes("Microsoft SQL Server")
        parOut.Write(CByte(&HAD))
        parOut.Write(CUShort(1 + 4 + myName.Length + 4))
        parOut.Write(CByte(1))
        parOut.Write(New Byte() {&H74, 0, 0, &H4})
        parOut.Write(myName)
        parOut.Write(New Byte() {15, 0, 0, 0})
        WriteDone(parOut, &HFD, 0, 0, 0)
    End Sub

    ' B_VARCHAR: a length byte, then UCS-2
    Private Shared Function StringBytes(ByVal parText As String) As Byte()
        Dim myBytes As Byte() = Encoding.Unicode.GetBytes(parText)
        Dim myResult(myBytes.Length) As Byte
        myResult(0) = CByte(parText.Length)
        myBytes.CopyTo(myResult, 1)
        Return myResult
    End Function

    Private Shared Sub WriteEnvChange(ByVal parOut As BinaryWriter, ByVal parType As Integer, ByVal parNew As Byte(), ByVal parOld As Byte())
        ' parNew and parOld are B_VARCHAR / B_VARBYTE values; a bare byte array is given its length byte here
        If parType >= 7 Then parNew = WithLength(parNew) : parOld = WithLength(parOld)
        parOut.Write(CByte(&HE3))
        parOut.Write(CUShort(1 + parNew.Length + parOld.Length))
        parOut.Write(CByte(parType))
        parOut.Write(parNew)
        parOut.Write(parOld)
    End Sub

    Private Shared Function WithLength(ByVal parBytes As Byte()) As Byte()
        Dim myResult(parBytes.Length) As Byte
        myResult(0) = CByte(parBytes.Length)
        parBytes.CopyTo(myResult, 1)
        Return myResult
    End Function

    Private Shared Sub WriteDone(ByVal parOut As BinaryWriter, ByVal parToken As Integer, ByVal parStatus As Integer, ByVal parCurCmd As Integer, ByVal parCount As Long)
        parOut.Write(CByte(parToken))
        parOut.Write(CUShort(parStatus))
        parOut.Write(CUShort(parCurCmd))
        parOut.Write(parCount)
    End Sub

    Private Sub RunTransaction(ByVal parOut As BinaryWriter, ByVal parData As Byte())
        ' Only begin, commit and rollback are handled. Any other request, such as a save point,
        ' gets just a DONE, and the isolation level sent with begin is not applied, unlike in SQL
        ' Server.
        Dim myRequest As Integer = BitConverter.ToUInt16(parData, SkipHeaders(parData))
        Select Case myRequest
            Case 5 ' begin
                myTrn = myPg.BeginTransaction()
                myTrnId += 1
                WriteEnvChange(parOut, 8, BitConverter.GetBytes(myTrnId), {})
            Case 7, 8 ' commit, rollback
                EndTransaction(myRequest = 7)
                WriteEnvChange(parOut, If(myRequest = 7, 9, 10), {}, BitConverter.GetBytes(myTrnId))
        End Select
        WriteDone(parOut, &HFD, 0, 0, 0)
    End Sub

    Private Sub EndTransaction(ByVal parCommit As Boolean)
        If myTrn Is Nothing Then Return
        If parCommit Then myTrn.Commit() Else myTrn.Rollback()
        myTrn.Dispose()
        myTrn = Nothing
    End Sub

    ' SQL batch: the statement text in UCS-2 after the headers
    Private Sub RunBatch(ByVal parOut As BinaryWriter, ByVal parData As Byte())
        Dim myStart As Integer = SkipHeaders(parData)
        Using myCm As New NpgsqlCommand(Encoding.Unicode.GetString(parData, myStart, parData.Length - myStart), myPg, myTrn)
            RunCommand(parOut, myCm, &HFD)
        End Using
    End Sub

    ' RPC sp_executesql: @stmt, @params, then the values, each a name, a status byte, a TYPE_INFO and the value
    Private Sub RunRpc(ByVal parOut As BinaryWriter, ByVal parData As Byte())
        Dim myIn As New BinaryReader(New MemoryStream(parData), Encoding.Unicode)
        myIn.BaseStream.Position = SkipHeaders(parData)
        Dim myNameLength As Integer = myIn.ReadUInt16()
        ' The procedure name or ID is skipped, so every RPC is run as sp_executesql, whichever
        ' procedure the client names.
        If myNameLength = &HFFFF Then myIn.ReadUInt16() Else myIn.ReadBytes(myNameLength * 2)
        myIn.ReadUInt16()
        Dim mySql As String = Nothing
        Dim myParams As New List(Of NpgsqlParameter)
        Dim myIndex As Integer = 0
        While myIn.BaseStream.Position < myIn.BaseStream.Length
            Dim myName As String = Encoding.Unicode.GetString(myIn.ReadBytes(myIn.ReadByte() * 2)).TrimStart("@"c).ToLowerInvariant()
            myIn.ReadByte()
            Dim myParam As NpgsqlParameter = ReadValue(myIn)
            If myIndex = 0 Then
                mySql = CStr(myParam.Value)
            ElseIf myIndex > 1 Then
                myParam.ParameterName = myName
                myParams.Add(myParam)
            End If
            myIndex += 1
        End While
        ' parameter names are matched without regard to case, as SQL Server does
        mySql = Regex.Replace(mySql, "@(\w+)", Function(m) If(myParams.Exists(Function(p) p.ParameterName = m.Groups(1).Value.ToLowerInvariant()), m.Value.ToLowerInvariant(), m.Value))
        Using myCm As New NpgsqlCommand(mySql, myPg, myTrn)
            myCm.Parameters.AddRange(myParams.ToArray())
            If RunCommand(parOut, myCm, &HFF) Then
                parOut.Write(CByte(&H79))
                parOut.Write(0)
                WriteDone(parOut, &HFE, 0, 0, 0)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Only integer, float, bit and character values are read. Any other type, such as datetime or
    ''' decimal, throws; Run then logs the error and closes the connection, where SQL Server would
    ''' take the value.
    ''' </summary>
    Private Shared Function ReadValue(ByVal parIn As BinaryReader) As NpgsqlParameter
        Dim myType As Integer = parIn.ReadByte()
        Select Case myType
            Case &H26, &H6D, &H68 ' INTN, FLTN, BITN
                parIn.ReadByte()
                Dim myLength As Integer = parIn.ReadByte()
                Dim myParam As New NpgsqlParameter() With {.Value = DBNull.Value, .NpgsqlDbType = If(myType = &H68, NpgsqlTypes.NpgsqlDbType.Boolean, If(myType = &H6D, NpgsqlTypes.NpgsqlDbType.Double, NpgsqlTypes.NpgsqlDbType.Integer))}
                Select Case If(myType = &H6D, -myLength, myLength)
                    Case 1 : myParam.Value = If(myType = &H68, CObj(parIn.ReadByte() <> 0), CObj(CInt(parIn.ReadByte())))
                    Case 2 : myParam.Value = CInt(parIn.ReadInt16())
                    Case 4 : myParam.Value = parIn.ReadInt32()
                    Case 8 : myParam.Value = parIn.ReadInt64() : myParam.NpgsqlDbType = NpgsqlTypes.NpgsqlDbType.Bigint
                    Case -4 : myParam.Value = CDbl(parIn.ReadSingle())
                    Case -8 : myParam.Value = parIn.ReadDouble()
                End Select
                Return myParam
            Case &HE7, &HEF, &HA7, &HAF, &H63 ' NVARCHAR, NCHAR, VARCHAR, CHAR, NTEXT
                Dim myMax As Long = If(myType = &H63, parIn.ReadInt32(), parIn.ReadUInt16())
                parIn.ReadBytes(5)
                Dim myBytes As Byte()
                If myMax = &HFFFF Then
                    myBytes = ReadPlp(parIn)
                Else
                    Dim myLength As Long = If(myType = &H63, parIn.ReadInt32(), parIn.ReadUInt16())
                    myBytes = If(myLength = &HFFFF OrElse myLength < 0, Nothing, parIn.ReadBytes(CInt(myLength)))
                End If
                ' VARCHAR and CHAR bytes are decoded as Latin-1 whatever the collation, while SQL
                ' Server uses the collation's code page.
                Dim myEncoding As Encoding = If(myType = &HA7 OrElse myType = &HAF, Encoding.Latin1, Encoding.Unicode)
                Return New NpgsqlParameter() With {.NpgsqlDbType = NpgsqlTypes.NpgsqlDbType.Text, .Value = If(myBytes Is Nothing, DBNull.Value, CObj(myEncoding.GetString(myBytes)))}
        End Select
        Throw New NotSupportedException("The SQL Server stand-in does not take parameters of TDS type 0x" & myType.ToString("X2"))
    End Function

    ' a PLP value: a total length (all ones for NULL), then chunks, each with its length, up to a chunk of length 0
    Private Shared Function ReadPlp(ByVal parIn As BinaryReader) As Byte()
        If parIn.ReadUInt64() = UInt64.MaxValue Then Return Nothing
        Dim myBytes As New MemoryStream()
        Do
            Dim myLength As Integer = parIn.ReadInt32()
            If myLength = 0 Then Return myBytes.ToArray()
            myBytes.Write(parIn.ReadBytes(myLength), 0, myLength)
        Loop
    End Function

    ' runs the command and writes its results, each ended by parDoneToken; False when it failed and the error was written
    Private Function RunCommand(ByVal parOut As BinaryWriter, ByVal parCm As NpgsqlCommand, ByVal parDoneToken As Integer) As Boolean
        Dim myResults As New MemoryStream()
        Dim myOut As New BinaryWriter(myResults, Encoding.Unicode)
        Try
            Using myReader As NpgsqlDataReader = parCm.ExecuteReader()
                Dim myMore As Boolean
                Do
                    Dim myCurCmd As Integer = If(myReader.FieldCount > 0, &HC1, &HC5)
                    Dim myCount As Long = If(myReader.FieldCount > 0, WriteRows(myOut, myReader, parCm.CommandText), myReader.RecordsAffected)
                    myMore = myReader.NextResult()
                    WriteDone(myOut, parDoneToken, DONE_COUNT Or If(myMore OrElse parDoneToken <> &HFD, DONE_MORE, 0), myCurCmd, Math.Max(myCount, 0))
                Loop While myMore
            End Using
            myOut.Flush()
            parOut.Write(myResults.ToArray())
            Return True
        Catch ex As Exception When TypeOf ex Is NpgsqlException OrElse TypeOf ex Is InvalidOperationException
            ' The error goes out as number 50000, state 1, severity 16, carrying the PostgreSQL
            ' message text, not SQL Server's own error number and message.
            WriteError(parOut, If(TypeOf ex Is PostgresException, CType(ex, PostgresException).MessageText, ex.Message))
            WriteDone(parOut, If(parDoneToken = &HFF, &HFE, &HFD), DONE_ERROR, 0, 0)
            Return False
        End Try
    End Function

    Private Shared Sub WriteError(ByVal parOut As BinaryWriter, ByVal parMessage As String)
        Dim myServer As Byte() = StringBytes("stand-in")
        Dim myMessage As Byte() = Encoding.Unicode.GetBytes(parMessage)
        parOut.Write(CByte(&HAA))
        parOut.Write(CUShort(4 + 1 + 1 + 2 + myMessage.Length + myServer.Length + 1 + 4))
        parOut.Write(50000)
        parOut.Write(CByte(1))
        parOut.Write(CByte(16))
        parOut.Write(CUShort(parMessage.Length))
        parOut.Write(myMessage)
        parOut.Write(myServer)
        parOut.Write(CByte(0))
        parOut.Write(1)
    End Sub

    ' COLMETADATA and a ROW a row: integers as int or bigint, other numbers as float, all else as nvarchar
    Private Shared Function WriteRows(ByVal parOut As BinaryWriter, ByVal parReader As NpgsqlDataReader, ByVal parSql As String) As Long
        Dim mySpellings As New Dictionary(Of String, String)
        For Each myWord As Match In Regex.Matches(parSql, "[A-Za-z_][A-Za-z0-9_]*")
            mySpellings.TryAdd(myWord.Value.ToLowerInvariant(), myWord.Value)
        Next
        Dim myKinds(parReader.FieldCount - 1) As Char
        parOut.Write(CByte(&H81))
        parOut.Write(CUShort(parReader.FieldCount))
        For i As Integer = 0 To parReader.FieldCount - 1
            Dim myType As Type = parReader.GetFieldType(i)
            parOut.Write(0)
            parOut.Write(CUShort(1))
            ' Every column is sent as int, bigint, float or nvarchar(4000). Decimals become float
            ' and dates become text, while SQL Server sends each column in its own type.
            If myType Is GetType(Short) OrElse myType Is GetType(Integer) OrElse myType Is GetType(Long) Then
                myKinds(i) = If(myType Is GetType(Long), "L"c, "I"c)
                parOut.Write(New Byte() {&H26, CByte(If(myType Is GetType(Long), 8, 4))})
            ElseIf myType Is GetType(Decimal) OrElse myType Is GetType(Double) OrElse myType Is GetType(Single) Then
                myKinds(i) = "F"c
                parOut.Write(New Byte() {&H6D, 8})
            Else
                myKinds(i) = "S"c
                parOut.Write(CByte(&HE7))
                parOut.Write(CUShort(8000))
                parOut.Write(COLLATION)
            End If
            Dim myName As String = parReader.GetName(i)
            If mySpellings.ContainsKey(myName) Then myName = mySpellings(myName)
            parOut.Write(StringBytes(myName))
        Next
        Dim myCount As Long = 0
        While parReader.Read()
            parOut.Write(CByte(&HD1))
            For i As Integer = 0 To parReader.FieldCount - 1
                Dim myNull As Boolean = parReader.IsDBNull(i)
                Select Case myKinds(i)
                    Case "I"c
                        parOut.Write(CByte(If(myNull, 0, 4)))
                        If Not myNull Then parOut.Write(Convert.ToInt32(parReader.GetValue(i)))
                    Case "L"c
                        parOut.Write(CByte(If(myNull, 0, 8)))
                        If Not myNull Then parOut.Write(parReader.GetInt64(i))
                    Case "F"c
                        parOut.Write(CByte(If(myNull, 0, 8)))
                        If Not myNull Then parOut.Write(Convert.ToDouble(parReader.GetValue(i)))
                    Case Else
                        If myNull Then
                            parOut.Write(CUShort(&HFFFF))
                        Else
                            Dim myText As String = Convert.ToString(parReader.GetValue(i), Globalization.CultureInfo.InvariantCulture)
                            Dim myBytes As Byte() = Encoding.Unicode.GetBytes(If(myText.Length > 4000, myText.Substring(0, 4000), myText))
                            parOut.Write(CUShort(myBytes.Length))
                            parOut.Write(myBytes)
                        End If
                End Select
            Next
            myCount += 1
        End While
        Return myCount
    End Function
End Class
