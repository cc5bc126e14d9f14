' Stand-in for SQL Server: one client connection. Prelogin (no encryption), login, transaction
' begin, commit and rollback, and RPC calls by procedure name. "[Users.Select]" with @UserId runs
' SELECT * FROM "Users.Select"("UserId" => value) in PostgreSQL; parameters left out take the
' function's defaults, and a name too long for PostgreSQL names a function in the schema before
' its last dot. The rows go back as a TDS result set, a void function's call as none, and
' a database error as an ERROR token.
Imports System.Net.Sockets
Imports Npgsql
Imports NpgsqlTypes

''' <summary>
''' Serves one TDS connection. Run reads whole messages, joined from their packets by ReadMessage,
''' and dispatches on the message type; each handler builds a complete token stream, which Send cuts
''' back into packets. The PostgreSQL connection opened at login, and any transaction begun later,
''' are shared by every RPC call that follows until the client disconnects. An RPC message is
''' decoded into numbered Npgsql parameters and a SELECT on the named function, and the reader's
''' rows are written back as COLMETADATA and ROW tokens.
''' </summary>
Public Class TdsSession
    Private Const PacketSize As Integer = 4096
    ''' <summary>SQL_Latin1_General_CP1_CI_AS: LCID 0x0409, flags 0xD0, sort id 52.</summary>
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly SqlEpoch As New DateTime(1900, 1, 1)

    Private ReadOnly Client As TcpClient
    Private ReadOnly Stream As NetworkStream
    Private ReadOnly ConnectionString As String
    Private Database As NpgsqlConnection
    Private Transaction As NpgsqlTransaction
    Private TransactionId As Long

    Public Sub New(ByVal Client As TcpClient, ByVal ConnectionString As String)
        Me.Client = Client
        Me.Stream = Client.GetStream()
        Me.ConnectionString = ConnectionString
    End Sub

    Public Sub Run()
        Try
            Do
                Dim Type As Byte
                Dim Message As Byte() = ReadMessage(Type)
                If Message Is Nothing Then Exit Do
                Select Case Type
                    Case &H12 : Send(PreLoginResponse())
                    ' Login never reads the LOGIN7 message, so any user name and password are
                    ' accepted, unlike SQL Server, which checks them; only the PostgreSQL
                    ' connection string decides whether login succeeds.
                    Case &H10 : Send(Login())
                    Case &HE : Send(TransactionRequest(Message))
                    Case &H3 : Send(Rpc(Message))
                    ' An attention only gets a DONE with DONE_ATTN. SQL Server would also cancel
                    ' the running request, but here each request finishes on this thread before
                    ' the next message is read.
                    Case &H6 : Send(Done(&HFD, &H20, 0))
                    ' SQL batches, which SQL Server runs, also land here and get an error.
                    Case Else : Send(ErrorAndDone("Only stored procedure calls are supported."))
                End Select
            Loop
        Catch ex As IOException
        Finally
            If Database IsNot Nothing Then Database.Dispose()
            Client.Dispose()
        End Try
    End Sub

#Region "Packets"
    Private Function ReadMessage(ByRef Type As Byte) As Byte()
        Dim Message As New MemoryStream
        Dim Header(7) As Byte
        Do
            If Stream.ReadAtLeast(Header, 8, False) < 8 Then Return Nothing
            Type = Header(0)
            Dim Body((Header(2) * 256 + Header(3)) - 9) As Byte
            Stream.ReadExactly(Body)
            Message.Write(Body)
            If (Header(1) And 1) = 1 Then Return Message.ToArray()
        Loop
    End Function

    Private Sub Send(ByVal Payload As Byte())
        Dim Offset As Integer = 0
        Dim PacketId As Byte = 1
        Do
            Dim Length As Integer = Math.Min(PacketSize - 8, Payload.Length - Offset)
            Dim Last As Boolean = Offset + Length = Payload.Length
            Dim Header As Byte() = {4, CByte(If(Last, 1, 0)), CByte((Length + 8) >> 8), CByte((Length + 8) And &HFF), 0, 0, PacketId, 0}
            Stream.Write(Header)
            Stream.Write(Payload, Offset, Length)
            Offset += Length
            PacketId = CByte((PacketId + 1) Mod 256)
            If Last Then Exit Do
        Loop
    End Sub
#End Region

#Region "Prelogin, login and transactions"
    Private Function PreLoginResponse() As Byte()
        ' Options VERSION, ENCRYPTION (not supported), INSTOPT, THREADID and MARS, then their data.
        Dim Lengths As Integer() = {6, 1, 1, 4, 1}
        Dim Data As Byte() = {11, 0, 0, 0, 0, 0, 2, 0, 0, 0, 0, 0, 0}
        Dim Response As New List(Of Byte)
        Dim Offset As Integer = Lengths.Length * 5 + 1
        For Token As Integer = 0 To Lengths.Length - 1
            Response.AddRange({CByte(Token), CByte(Offset >> 8), CByte(Offset And &HFF), 0, CByte(Lengths(Token))})
            Offset += Lengths(Token)
        Next
        Response.Add(&HFF)
        Response.AddRange(Data)
        Return Response.ToArray()
    End Function

    Private Function Login() As Byte()
        Try
            Database = New NpgsqlConnection(ConnectionString)
            Database.Open()
        Catch ex As Exception
            Return ErrorAndDone("Login failed: " & ex.Message)
        End Try
        Dim Response As New MemoryStream
        Dim W As New BinaryWriter(Response)
        WriteEnvChange(W, 1, BVarChar(Database.Database), BVarChar("master"))
        WriteEnvChange(W, 7, {CByte(Collation.Length)}.Concat(Collation).ToArray(), {0})
        Dim Ack As New MemoryStream
        Dim A As New BinaryWriter(Ack)
        A.Write(CByte(1))
        A.Write(New Byte() {&H74, 0, 0, 4})
        A.Write(BVarChar("SQL Server stand-in"))
        A.Write(New Byte() {11, 0, 0, 0})
        W.Write(CByte(&HAD))
        W.Write(CUShort(Ack.Length))
        W.Write(Ack.ToArray())
        ' The packet size is reported as 4096 whatever the client asked for, whereas SQL Server
        ' takes the size the client requests, within its limits.
        WriteEnvChange(W, 4, BVarChar(PacketSize.ToString), BVarChar(PacketSize.ToString))
        W.Write(Done(&HFD, 0, 0))
        Return Response.ToArray()
    End Function

    Private Function TransactionRequest(ByVal Message As Byte()) As Byte()
        Dim Response As New MemoryStream
        Dim W As New BinaryWriter(Response)
        Dim Descriptor As Byte() = {CByte(8)}.Concat(BitConverter.GetBytes(TransactionId)).ToArray()
        Try
            Select Case BitConverter.ToUInt16(Message, AfterAllHeaders(Message))
                Case 5
                    Transaction = Database.BeginTransaction()
                    TransactionId += 1
                    WriteEnvChange(W, 8, {CByte(8)}.Concat(BitConverter.GetBytes(TransactionId)).ToArray(), {0})
                Case 7
                    Transaction.Commit()
                    Transaction = Nothing
                    WriteEnvChange(W, 9, {0}, Descriptor)
                Case 8
                    Transaction.Rollback()
                    Transaction = Nothing
                    WriteEnvChange(W, 10, {0}, Descriptor)
                Case Else
                    Return ErrorAndDone("This transaction request is not supported.")
            End Select
        Catch ex As Exception
            Return ErrorAndDone(ex.Message)
        End Try
        W.Write(Done(&HFD, 0, 0))
        Return Response.ToArray()
    End Function
#End Region

#Region "RPC"
    Private Function Rpc(ByVal Message As Byte()) As Byte()
        Try
            Dim Position As Integer = AfterAllHeaders(Message)
            Dim NameLength As Integer = BitConverter.ToUInt16(Message, Position)
            If NameLength = &HFFFF Then Return ErrorAndDone("Only stored procedure calls by name are supported.")
            Dim Name As String = Encoding.Unicode.GetString(Message, Position + 2, NameLength * 2).Trim("["c, "]"c)
            Position += 4 + NameLength * 2
            Dim Command As New NpgsqlCommand() With {.Connection = Database, .Transaction = Transaction}
            Dim Arguments As New List(Of String)
            While Position < Message.Length AndAlso Message(Position) <> &HFF AndAlso Message(Position) <> &H80
                Dim ParameterName As String = Encoding.Unicode.GetString(Message, Position + 1, Message(Position) * 2).TrimStart("@"c)
                Position += 1 + Message(Position) * 2
                Dim Parameter As NpgsqlParameter = ReadValue(Message, Position)
                Parameter.ParameterName = "p" & Arguments.Count
                Command.Parameters.Add(Parameter)
                Arguments.Add(Quoted(ParameterName) & " => @" & Parameter.ParameterName)
            End While
            ' A name longer than PostgreSQL's 63-byte names is split at its last dot into schema and function.
            Dim Target As String = Quoted(Name)
            If Encoding.UTF8.GetByteCount(Name) > 63 Then Target = Quoted(Name.Substring(0, Name.LastIndexOf("."c))) & "." & Quoted(Name.Substring(Name.LastIndexOf("."c) + 1))
            Command.CommandText = "SELECT * FROM " & Target & "(" & String.Join(", ", Arguments) & ")"
            Dim Response As New MemoryStream
            Using Reader As NpgsqlDataReader = Command.ExecuteReader()
                If Not (Reader.FieldCount = 1 AndAlso Reader.GetDataTypeName(0) = "void") Then WriteResultSet(New BinaryWriter(Response), Reader)
            End Using
            Dim W As New BinaryWriter(Response)
            W.Write(CByte(&H79))
            ' The RETURNSTATUS is always 0, unlike SQL Server, which returns the procedure's
            ' RETURN value.
            W.Write(0)
            W.Write(Done(&HFE, 0, 0))
            Return Response.ToArray()
        Catch ex As PostgresException
            Return ErrorAndDone(ex.MessageText)
        Catch ex As Exception When TypeOf ex Is NpgsqlException OrElse TypeOf ex Is NotSupportedException OrElse TypeOf ex Is InvalidOperationException
            Return ErrorAndDone(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reads one parameter's status flags, TYPE_INFO and value: INTN, BITN, FLTN, DATETIMN and the
    ''' character types, sized or PLP.
    ''' </summary>
    Private Function ReadValue(ByVal M As Byte(), ByRef P As Integer) As NpgsqlParameter
        Dim Type As Byte = M(P + 1)
        P += 2
        Dim Value As Object = DBNull.Value
        Dim DbType As NpgsqlDbType
        Select Case Type
            Case &H26, &H68, &H6D, &H6F
                Dim Length As Integer = M(P + 1)
                P += 2
                Select Case Type
                    Case &H26
                        DbType = If(M(P - 2) = 8, NpgsqlDbType.Bigint, NpgsqlDbType.Integer)
                        If Length = 1 Then Value = CInt(M(P))
                        If Length = 2 Then Value = CInt(BitConverter.ToInt16(M, P))
                        If Length = 4 Then Value = BitConverter.ToInt32(M, P)
                        If Length = 8 Then Value = BitConverter.ToInt64(M, P)
                    Case &H68
                        DbType = NpgsqlDbType.Boolean
                        If Length = 1 Then Value = M(P) <> 0
                    Case &H6D
                        DbType = NpgsqlDbType.Double
                        If Length = 4 Then Value = CDbl(BitConverter.ToSingle(M, P))
                        If Length = 8 Then Value = BitConverter.ToDouble(M, P)
                    Case Else
                        DbType = NpgsqlDbType.Timestamp
                        If Length = 4 Then Value = SqlEpoch.AddDays(BitConverter.ToUInt16(M, P)).AddMinutes(BitConverter.ToUInt16(M, P + 2))
                        If Length = 8 Then Value = SqlEpoch.AddDays(BitConverter.ToInt32(M, P)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(M, P + 4) * 10 / 3.0))
                End Select
                P += Length
            Case &HE7, &HEF, &HA7, &HAF
                DbType = NpgsqlDbType.Text
                Dim Unicode As Boolean = Type = &HE7 OrElse Type = &HEF
                Dim MaxLength As Integer = BitConverter.ToUInt16(M, P)
                P += 7
                Dim Bytes As New MemoryStream
                Dim IsNull As Boolean
                If MaxLength = &HFFFF Then
                    IsNull = BitConverter.ToUInt64(M, P) = ULong.MaxValue
                    P += 8
                    Do Until IsNull
                        Dim Chunk As Integer = BitConverter.ToInt32(M, P)
                        Bytes.Write(M, P + 4, Chunk)
                        P += 4 + Chunk
                        If Chunk = 0 Then Exit Do
                    Loop
                Else
                    Dim Length As Integer = BitConverter.ToUInt16(M, P)
                    IsNull = Length = &HFFFF
                    If Not IsNull Then Bytes.Write(M, P + 2, Length) Else Length = 0
                    P += 2 + Length
                End If
                If Not IsNull Then Value = If(Unicode, Encoding.Unicode, Encoding.Latin1).GetString(Bytes.ToArray())
            Case Else
                Throw New NotSupportedException("TDS parameter type 0x" & Type.ToString("X2") & " is not supported.")
        End Select
        Return New NpgsqlParameter() With {.NpgsqlDbType = DbType, .Value = Value}
    End Function

    Private Enum ColumnKind
        Int
        BigInt
        Bit
        Float
        DateTime
        Text
    End Enum

    Private Shared Function KindOf(ByVal Type As System.Type) As ColumnKind
        If Type Is GetType(Integer) OrElse Type Is GetType(Short) OrElse Type Is GetType(Byte) Then Return ColumnKind.Int
        If Type Is GetType(Long) Then Return ColumnKind.BigInt
        If Type Is GetType(Boolean) Then Return ColumnKind.Bit
        If Type Is GetType(Double) OrElse Type Is GetType(Single) OrElse Type Is GetType(Decimal) Then Return ColumnKind.Float
        If Type Is GetType(DateTime) Then Return ColumnKind.DateTime
        Return ColumnKind.Text
    End Function

    ''' <summary>COLMETADATA, one ROW a row, then DONEINPROC with the count.</summary>
    Private Sub WriteResultSet(ByVal W As BinaryWriter, ByVal Reader As NpgsqlDataReader)
        Dim Kinds(Reader.FieldCount - 1) As ColumnKind
        W.Write(CByte(&H81))
        W.Write(CUShort(Reader.FieldCount))
        For Column As Integer = 0 To Reader.FieldCount - 1
            Kinds(Column) = KindOf(Reader.GetFieldType(Column))
            W.Write(0)
            W.Write(CUShort(1))
            Select Case Kinds(Column)
                Case ColumnKind.Int : W.Write(New Byte() {&H26, 4})
                Case ColumnKind.BigInt : W.Write(New Byte() {&H26, 8})
                Case ColumnKind.Bit : W.Write(New Byte() {&H68, 1})
                Case ColumnKind.Float : W.Write(New Byte() {&H6D, 8})
                Case ColumnKind.DateTime : W.Write(New Byte() {&H6F, 8})
                Case Else
                    W.Write(New Byte() {&HE7, &HFF, &HFF})
                    W.Write(Collation)
            End Select
            W.Write(BVarChar(Reader.GetName(Column)))
        Next
        Dim Count As Long = 0
        While Reader.Read()
            Count += 1
            W.Write(CByte(&HD1))
            For Column As Integer = 0 To Reader.FieldCount - 1
                Dim Value As Object = Reader.GetValue(Column)
                Dim IsNull As Boolean = IsDBNull(Value)
                Select Case Kinds(Column)
                    Case ColumnKind.Int
                        W.Write(CByte(If(IsNull, 0, 4)))
                        If Not IsNull Then W.Write(Convert.ToInt32(Value))
                    Case ColumnKind.BigInt
                        W.Write(CByte(If(IsNull, 0, 8)))
                        If Not IsNull Then W.Write(Convert.ToInt64(Value))
                    Case ColumnKind.Bit
                        W.Write(CByte(If(IsNull, 0, 1)))
                        If Not IsNull Then W.Write(CByte(If(CBool(Value), 1, 0)))
                    Case ColumnKind.Float
                        W.Write(CByte(If(IsNull, 0, 8)))
                        If Not IsNull Then W.Write(Convert.ToDouble(Value))
                    Case ColumnKind.DateTime
                        W.Write(CByte(If(IsNull, 0, 8)))
                        If Not IsNull Then
                            Dim Moment As DateTime = CType(Value, DateTime)
                            W.Write((Moment.Date - SqlEpoch).Days)
                            W.Write(CUInt(Math.Round(Moment.TimeOfDay.TotalMilliseconds * 0.3)))
                        End If
                    Case Else
                        If IsNull Then
                            W.Write(ULong.MaxValue)
                        Else
                            Dim Bytes As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture))
                            W.Write(CULng(Bytes.Length))
                            If Bytes.Length > 0 Then
                                W.Write(Bytes.Length)
                                W.Write(Bytes)
                            End If
                            W.Write(0)
                        End If
                End Select
            Next
        End While
        W.Write(Done(&HFF, &H10, Count))
    End Sub
#End Region

#Region "Tokens"
    Private Shared Function AfterAllHeaders(ByVal Message As Byte()) As Integer
        Return BitConverter.ToInt32(Message, 0)
    End Function

    Private Shared Function Quoted(ByVal Identifier As String) As String
        Return """" & Identifier.Replace("""", """""") & """"
    End Function

    Private Shared Function BVarChar(ByVal Text As String) As Byte()
        Return {CByte(Text.Length)}.Concat(Encoding.Unicode.GetBytes(Text)).ToArray()
    End Function

    Private Shared Sub WriteEnvChange(ByVal W As BinaryWriter, ByVal Type As Byte, ByVal NewValue As Byte(), ByVal OldValue As Byte())
        W.Write(CByte(&HE3))
        W.Write(CUShort(1 + NewValue.Length + OldValue.Length))
        W.Write(Type)
        W.Write(NewValue)
        W.Write(OldValue)
    End Sub

    Private Shared Function Done(ByVal Token As Byte, ByVal Status As UShort, ByVal Count As Long) As Byte()
        Return {Token}.Concat(BitConverter.GetBytes(Status)).Concat(BitConverter.GetBytes(CUShort(&HC1))).Concat(BitConverter.GetBytes(Count)).ToArray()
    End Function

    ''' <summary>An ERROR token of class 16, so SqlClient throws SqlException, then DONE with DONE_ERROR.</summary>
    Private Shared Function ErrorAndDone(ByVal Text As String) As Byte()
        Dim Body As New MemoryStream
        Dim B As New BinaryWriter(Body)
        B.Write(50000)
        B.Write(New Byte() {1, 16})
        B.Write(CUShort(Text.Length))
        B.Write(Encoding.Unicode.GetBytes(Text))
        B.Write(BVarChar("SQL Server stand-in"))
        B.Write(CByte(0))
        B.Write(1)
        Return {CByte(&HAA)}.Concat(BitConverter.GetBytes(CUShort(Body.Length))).Concat(Body.ToArray()).Concat(Done(&HFD, 2, 0)).ToArray()
    End Function
#End Region
End Class
