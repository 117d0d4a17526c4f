' Stand-in for SQL Server: one client session. It speaks TDS 7.4 as Mono's SqlClient does
' (PRELOGIN without encryption, LOGIN7, SQL batches, sp_executesql, attention and the reset of a
' pooled connection) and runs the statements on its own PostgreSQL session.
Imports System.IO
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text
Imports Npgsql

''' <summary>
''' Reads each client request, answers PRELOGIN and LOGIN7 itself, and passes batch text or
''' sp_executesql parameters to TSql.Translate. It runs the resulting statements on one PostgreSQL
''' connection and writes the results back as TDS tokens through TdsColumn and TdsWriter. Unlike SQL
''' Server, it checks no credentials and ignores the database named at login. An attention is only
''' acknowledged, because each request runs to completion before the next one is read.
''' </summary>
Public Class TdsSession

    ''' <summary>SQL_Latin1_General_CP1_CI_AS, which the client copies into its character parameters.</summary>
    Private Shared ReadOnly Collation() As Byte = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly Cp1252 As Encoding = Encoding.GetEncoding(1252)
    Private Shared ReadOnly BaseDate As New Date(1900, 1, 1)

    Private ReadOnly Client As TcpClient
    Private ReadOnly Net As NetworkStream
    Private ReadOnly PgConnString As String
    Private Pg As NpgsqlConnection
    Private PacketSize As Integer = 4096
    ''' <summary>The session that last created each ##table; it goes when that session ends or is reset.</summary>
    Private Shared ReadOnly Globals As New Concurrent.ConcurrentDictionary(Of String, TdsSession)

    Public Sub New(ByVal Client As TcpClient, ByVal PgConnString As String)
        Me.Client = Client
        Me.Net = Client.GetStream
        Me.PgConnString = PgConnString
    End Sub

    Public Sub Run()
        Try
            Pg = New NpgsqlConnection(PgConnString)
            Pg.Open()
            While True
                Dim Status As Byte
                Dim Type As Byte
                Dim Data() As Byte = ReadMessage(Type, Status)
                If Data Is Nothing Then Exit While
                Dim Out As New TdsWriter
                If (Status And &H8) <> 0 Then
                    Reset()
                    Out.EnvChange(18, New Byte() {}, New Byte() {})
                End If
                Dim NewPacketSize As Integer = PacketSize
                Select Case Type
                    Case &H12 : Prelogin(Out)
                    Case &H10 : NewPacketSize = Login(Data, Out)
                    Case &H1 : Execute(Encoding.Unicode.GetString(Data, SkipHeaders(Data), Data.Length - SkipHeaders(Data)), Nothing, Out)
                    Case &H3 : Rpc(Data, Out)
                    Case &H6 : Out.Done(&H20, 0, 0)
                    Case Else : Throw New InvalidDataException("TDS packet type " & Type)
                End Select
                Send(Out)
                PacketSize = NewPacketSize
            End While
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is InvalidDataException
            Console.Error.WriteLine("session ended: " & ex.Message)
        Finally
            Try
                Reset()
            Catch ex As Exception
                Console.Error.WriteLine("cleanup: " & ex.Message)
            End Try
            Pg?.Dispose()
            Client.Close()
        End Try
    End Sub

    ''' <summary>Ends what the session left: its ##tables.</summary>
    Private Sub Reset()
        For Each Name In Globals.Where(Function(g) g.Value Is Me).Select(Function(g) g.Key).ToList
            Using Cmd As New NpgsqlCommand("DROP TABLE IF EXISTS " & Name, Pg) : Cmd.ExecuteNonQuery() : End Using
            Globals.TryRemove(Name, Nothing)
        Next
    End Sub

    ''' <summary>One request, put together from its packets; Nothing when the client has gone.</summary>
    Private Function ReadMessage(ByRef Type As Byte, ByRef Status As Byte) As Byte()
        Dim Message As New MemoryStream
        Dim Header(7) As Byte
        Dim First As Boolean = True
        Do
            If Not ReadFully(Header) Then Return Nothing
            If First Then Type = Header(0) : Status = Header(1)
            First = False
            Dim Body(Header(2) * 256 + Header(3) - 9) As Byte
            If Not ReadFully(Body) Then Return Nothing
            Message.Write(Body, 0, Body.Length)
        Loop Until (Header(1) And &H1) <> 0
        Return Message.ToArray
    End Function

    Private Function ReadFully(ByVal Buffer() As Byte) As Boolean
        Dim Done As Integer = 0
        While Done < Buffer.Length
            Dim n As Integer = Net.Read(Buffer, Done, Buffer.Length - Done)
            If n = 0 Then Return False
            Done += n
        End While
        Return True
    End Function

    ''' <summary>Sends the reply in packets of the negotiated size.</summary>
    Private Sub Send(ByVal Out As TdsWriter)
        Dim Data() As Byte = Out.ToArray
        Dim Offset As Integer = 0, PacketId As Integer = 1
        Do
            Dim Size As Integer = Math.Min(PacketSize - 8, Data.Length - Offset)
            Dim Last As Boolean = Offset + Size >= Data.Length
            Dim Header() As Byte = {&H4, If(Last, CByte(1), CByte(0)), CByte((Size + 8) >> 8), CByte((Size + 8) And &HFF), 0, 0, CByte(PacketId And &HFF), 0}
            Net.Write(Header, 0, 8)
            Net.Write(Data, Offset, Size)
            Offset += Size
            PacketId += 1
        Loop Until Offset >= Data.Length
    End Sub

    Private Shared Function SkipHeaders(ByVal Data() As Byte) As Integer
        Return BitConverter.ToInt32(Data, 0)
    End Function

    Private Sub Prelogin(ByVal Out As TdsWriter)
        ' VERSION 15.0.2000, ENCRYPTION not supported, INSTOPT 0, THREADID empty, MARS off.
        Dim Options = {(0, New Byte() {15, 0, 7, &HD0, 0, 0}), (1, New Byte() {2}), (2, New Byte() {0}), (3, New Byte() {}), (4, New Byte() {0})}
        Dim Offset As Integer = Options.Length * 5 + 1
        For Each o In Options
            Out.Byte_(CByte(o.Item1))
            Out.UShortBE(Offset)
            Out.UShortBE(o.Item2.Length)
            Offset += o.Item2.Length
        Next
        Out.Byte_(&HFF)
        For Each o In Options : Out.Bytes(o.Item2) : Next
    End Sub

    Private Function Login(ByVal Data() As Byte, ByVal Out As TdsWriter) As Integer
        Dim Requested As Integer = BitConverter.ToInt32(Data, 8)
        Out.EnvChange(7, Collation, New Byte() {})
        Out.EnvChangeText(4, Requested.ToString, PacketSize.ToString)
        Dim Ack As New TdsWriter
        Ack.Byte_(1)
        Ack.Bytes(New Byte() {&H74, 0, 0, &H4})
        Ack.BVarChar("Microsoft SQL Server")
        Ack.Bytes(New Byte() {15, 0, 7, &HD0})
        Out.Token(&HAD, Ack)
        Out.Done(0, 0, 0)
        Return Requested
    End Function

    ''' <summary>sp_executesql: the statement, its declarations, then the named parameters.</summary>
    Private Sub Rpc(ByVal Data() As Byte, ByVal Out As TdsWriter)
        Dim r As New BinaryReader(New MemoryStream(Data))
        r.BaseStream.Position = SkipHeaders(Data)
        Dim NameLen As Integer = r.ReadUInt16
        Dim ProcName As String = If(NameLen = &HFFFF, "#" & r.ReadUInt16, Encoding.Unicode.GetString(r.ReadBytes(NameLen * 2)))
        r.ReadUInt16()
        Dim Values As New List(Of Object)
        Dim Params As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        While r.BaseStream.Position < r.BaseStream.Length
            Dim Name As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte * 2))
            r.ReadByte()
            Dim Value As Object = ReadValue(r)
            Values.Add(Value)
            If Name <> "" Then Params(Name) = Value
        End While
        ' Only sp_executesql runs here, called by name or by procedure id 10, where SQL Server
        ' would execute any existing procedure. The declaration string and the parameter status
        ' flags are not used, so no output parameters come back.
        If ProcName <> "#10" AndAlso Not ProcName.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            Out.Error_(2812, "Could not find stored procedure '" & ProcName & "'.")
            Out.Done(&H2, 0, 0)
            Return
        End If
        Execute(CStr(Values(0)), Params, Out)
    End Sub

    ''' <summary>One parameter value: its TYPE_INFO, then the value (DBNull for NULL).</summary>
    Private Shared Function ReadValue(ByVal r As BinaryReader) As Object
        Dim Type As Byte = r.ReadByte
        Select Case Type
            Case &H26, &H68, &H6D, &H6E, &H6F
                r.ReadByte()
                Dim Len As Integer = r.ReadByte
                If Len = 0 Then Return DBNull.Value
                Select Case Type
                    Case &H26 : Return If(Len = 1, CShort(r.ReadByte), If(Len = 2, r.ReadInt16, If(Len = 4, CObj(r.ReadInt32), r.ReadInt64)))
                    Case &H68 : Return r.ReadByte <> 0
                    Case &H6D : Return If(Len = 4, CDbl(r.ReadSingle), r.ReadDouble)
                    Case &H6E : Return If(Len = 4, r.ReadInt32 / 10000D, ((CLng(r.ReadInt32) << 32) Or r.ReadUInt32) / 10000D)
                    Case Else : Return ReadDateTime(r, Len)
                End Select
            Case &H6A, &H6C
                r.ReadByte() : r.ReadByte()
                Dim Scale As Integer = r.ReadByte
                Dim Len As Integer = r.ReadByte
                If Len = 0 Then Return DBNull.Value
                Dim Positive As Boolean = r.ReadByte = 1
                Dim Magnitude As New BigInteger(r.ReadBytes(Len - 1), isUnsigned:=True)
                Dim Value As Decimal = CDec(Magnitude) / CDec(Math.Pow(10, Scale))
                Return If(Positive, Value, -Value)
            Case &HE7, &HA7
                Dim MaxLen As Integer = r.ReadUInt16
                r.ReadBytes(5)
                Dim Bytes() As Byte
                If MaxLen = &HFFFF Then
                    Bytes = ReadPlp(r)
                Else
                    Dim Len As Integer = r.ReadUInt16
                    Bytes = If(Len = &HFFFF, Nothing, r.ReadBytes(Len))
                End If
                If Bytes Is Nothing Then Return DBNull.Value
                Return If(Type = &HE7, Encoding.Unicode, Cp1252).GetString(Bytes)
            Case &H63
                r.ReadInt32()
                r.ReadBytes(5)
                Dim Len As Integer = r.ReadInt32
                If Len = -1 Then Return DBNull.Value
                Return Encoding.Unicode.GetString(r.ReadBytes(Len))
            ' Other parameter types, such as varbinary or uniqueidentifier, end the whole session
            ' here, where SQL Server accepts them.
            Case Else
                Throw New InvalidDataException("parameter type " & Type)
        End Select
    End Function

    Private Shared Function ReadDateTime(ByVal r As BinaryReader, ByVal Len As Integer) As Date
        If Len = 4 Then Return BaseDate.AddDays(r.ReadUInt16).AddMinutes(r.ReadUInt16)
        Return BaseDate.AddDays(r.ReadInt32).AddMilliseconds(Math.Round(r.ReadUInt32 * 10 / 3.0))
    End Function

    Private Shared Function ReadPlp(ByVal r As BinaryReader) As Byte()
        If r.ReadUInt64 = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
        Dim Bytes As New MemoryStream
        Do
            Dim Chunk As Integer = r.ReadInt32
            If Chunk = 0 Then Exit Do
            Bytes.Write(r.ReadBytes(Chunk), 0, Chunk)
        Loop
        Return Bytes.ToArray
    End Function

    ''' <summary>Runs a batch statement by statement; the first error ends it.</summary>
    Private Sub Execute(ByVal Sql As String, ByVal Params As IDictionary(Of String, Object), ByVal Out As TdsWriter)
        Dim Statements As List(Of PgStatement) = TSql.Translate(Sql, Params)
        If Statements.Count = 0 Then Out.Done(0, 0, 0)
        For i As Integer = 0 To Statements.Count - 1
            Dim More As Integer = If(i < Statements.Count - 1, &H1, 0)
            Try
                RunStatement(Statements(i), Out, More)
            Catch ex As PostgresException
                Dim Number As Integer = If(ex.SqlState = "42P01", 208, If(ex.SqlState = "42703", 207, 50000))
                Console.Error.WriteLine(ex.MessageText & " in: " & Statements(i).Text)
                Out.Error_(Number, ex.MessageText)
                Out.Done(&H2, 0, 0)
                Return
            End Try
        Next
    End Sub

    Private Sub RunStatement(ByVal Stmt As PgStatement, ByVal Out As TdsWriter, ByVal More As Integer)
        Using Cmd As New NpgsqlCommand(Stmt.Text, Pg)
            For Each Value In Stmt.Params
                Dim Param As New NpgsqlParameter With {.Value = Value}
                ' Text goes as an untyped literal, so that PostgreSQL reads it as the type it meets.
                If TypeOf Value Is String OrElse IsDBNull(Value) Then Param.NpgsqlDbType = NpgsqlTypes.NpgsqlDbType.Unknown
                Cmd.Parameters.Add(Param)
            Next
            Using Reader = Cmd.ExecuteReader()
                If Reader.FieldCount = 0 Then
                    For Each Name In Stmt.CreatedGlobals : Globals(Name) = Me : Next
                    If Reader.RecordsAffected < 0 Then Out.Done(More, &HC6, 0) Else Out.Done(More Or &H10, &HC3, Reader.RecordsAffected)
                    Return
                End If
                Dim Rows As New List(Of Object())
                While Reader.Read()
                    Dim Row(Reader.FieldCount - 1) As Object
                    Reader.GetValues(Row)
                    Rows.Add(Row)
                End While
                Dim Columns As New List(Of TdsColumn)
                For c As Integer = 0 To Reader.FieldCount - 1
                    Dim Name As String = Reader.GetName(c)
                    If Name = "?column?" Then Name = ""
                    Dim Spelled As String = Nothing
                    If Stmt.Spellings.TryGetValue(Name, Spelled) Then Name = Spelled
                    Columns.Add(New TdsColumn(Name, Reader.GetFieldType(c), Rows.Select(Function(Row) Row(c))))
                Next
                Out.ColMetadata(Columns)
                For Each Row In Rows
                    Out.Byte_(&HD1)
                    For c As Integer = 0 To Columns.Count - 1 : Columns(c).WriteValue(Out, Row(c)) : Next
                Next
                Out.Done(More Or &H10, &HC1, Rows.Count)
            End Using
        End Using
    End Sub

End Class

''' <summary>A result column: its TDS type, chosen from the .NET type and the values.</summary>
Public Class TdsColumn
    Public ReadOnly Name As String
    Private ReadOnly Kind As Byte
    Private ReadOnly Size As Integer
    Private ReadOnly Scale As Integer

    Public Sub New(ByVal Name As String, ByVal Type As Type, ByVal Values As IEnumerable(Of Object))
        Me.Name = Name
        Select Case Type.GetTypeCode(Type)
            Case TypeCode.Int16, TypeCode.Byte, TypeCode.SByte : Kind = &H26 : Size = 2
            Case TypeCode.Int32, TypeCode.UInt16 : Kind = &H26 : Size = 4
            Case TypeCode.Int64, TypeCode.UInt32 : Kind = &H26 : Size = 8
            Case TypeCode.Single, TypeCode.Double : Kind = &H6D : Size = 8
            Case TypeCode.Boolean : Kind = &H68 : Size = 1
            Case TypeCode.DateTime : Kind = &H6F : Size = 8
            Case TypeCode.Decimal
                Kind = &H6A : Size = 17
                ' The scale is the largest that the values carry.
                Scale = Values.Where(Function(v) Not IsDBNull(v)).Select(Function(v) (Decimal.GetBits(CDec(v))(3) >> 16) And &HFF).DefaultIfEmpty(0).Max
            ' Types not listed, Guid and byte arrays among them, go out as nvarchar holding their
            ' ToString text, where SQL Server would send uniqueidentifier or varbinary.
            Case Else
                Kind = &HE7
                Size = If(Values.Any(Function(v) (v.ToString).Length > 4000), &HFFFF, 8000)
        End Select
    End Sub

    Public Sub WriteInfo(ByVal Out As TdsWriter)
        Out.Byte_(Kind)
        If Kind = &HE7 Then
            Out.UShort_(Size)
            Out.Bytes(New Byte() {&H9, &H4, &HD0, &H0, &H34})
        Else
            Out.Byte_(CByte(Size))
            ' Precision is always sent as 38, not the column's declared precision as SQL Server
            ' reports it.
            If Kind = &H6A Then Out.Byte_(38) : Out.Byte_(CByte(Scale))
        End If
    End Sub

    Public Sub WriteValue(ByVal Out As TdsWriter, ByVal Value As Object)
        If Kind = &HE7 Then
            Dim Bytes() As Byte = If(IsDBNull(Value), Nothing, Encoding.Unicode.GetBytes(Value.ToString))
            If Size <> &HFFFF Then
                If Bytes Is Nothing Then Out.UShort_(&HFFFF) Else Out.UShort_(Bytes.Length) : Out.Bytes(Bytes)
            ElseIf Bytes Is Nothing Then
                Out.Long_(-1)
            Else
                Out.Long_(Bytes.Length)
                If Bytes.Length > 0 Then Out.Int_(Bytes.Length) : Out.Bytes(Bytes)
                Out.Int_(0)
            End If
            Return
        End If
        If IsDBNull(Value) Then Out.Byte_(0) : Return
        Out.Byte_(CByte(Size))
        Select Case Kind
            Case &H26
                If Size = 2 Then Out.Bytes(BitConverter.GetBytes(CShort(Value))) Else If Size = 4 Then Out.Int_(CInt(Value)) Else Out.Long_(CLng(Value))
            Case &H6D : Out.Bytes(BitConverter.GetBytes(CDbl(Value)))
            Case &H68 : Out.Byte_(If(CBool(Value), CByte(1), CByte(0)))
            Case &H6F
                Dim d As Date = CDate(Value)
                Out.Int_((d.Date - New Date(1900, 1, 1)).Days)
                ' Times past 23:59:59.997 are held at that last tick of the day, whereas SQL
                ' Server rounds such datetime values up to midnight of the next day.
                Out.Int_(CInt(Math.Min(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3), 25919999)))
            Case &H6A
                Dim v As Decimal = Decimal.Round(CDec(Value), Scale)
                Out.Byte_(If(v < 0, CByte(0), CByte(1)))
                Dim Magnitude As BigInteger = BigInteger.Parse(Math.Abs(v).ToString("F" & Scale, Globalization.CultureInfo.InvariantCulture).Replace(".", ""))
                Dim Bytes(15) As Byte
                Dim Raw() As Byte = Magnitude.ToByteArray(isUnsigned:=True)
                Array.Copy(Raw, Bytes, Raw.Length)
                Out.Bytes(Bytes)
        End Select
    End Sub
End Class

''' <summary>The reply being built: tokens in TDS byte order.</summary>
Public Class TdsWriter
    Private ReadOnly Buffer As New MemoryStream

    Public Function ToArray() As Byte()
        Return Buffer.ToArray
    End Function

    Public Sub Byte_(ByVal b As Byte)
        Buffer.WriteByte(b)
    End Sub

    Public Sub Bytes(ByVal b() As Byte)
        Buffer.Write(b, 0, b.Length)
    End Sub

    Public Sub UShort_(ByVal v As Integer)
        Bytes(BitConverter.GetBytes(CUShort(v)))
    End Sub

    Public Sub UShortBE(ByVal v As Integer)
        Byte_(CByte(v >> 8)) : Byte_(CByte(v And &HFF))
    End Sub

    Public Sub Int_(ByVal v As Integer)
        Bytes(BitConverter.GetBytes(v))
    End Sub

    Public Sub Long_(ByVal v As Long)
        Bytes(BitConverter.GetBytes(v))
    End Sub

    Public Sub BVarChar(ByVal s As String)
        Byte_(CByte(s.Length)) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub Token(ByVal Type As Byte, ByVal Body As TdsWriter)
        Dim Data() As Byte = Body.ToArray
        Byte_(Type) : UShort_(Data.Length) : Bytes(Data)
    End Sub

    Public Sub EnvChange(ByVal Type As Byte, ByVal NewValue() As Byte, ByVal OldValue() As Byte)
        Dim Body As New TdsWriter
        Body.Byte_(Type)
        Body.Byte_(CByte(NewValue.Length)) : Body.Bytes(NewValue)
        Body.Byte_(CByte(OldValue.Length)) : Body.Bytes(OldValue)
        Token(&HE3, Body)
    End Sub

    Public Sub EnvChangeText(ByVal Type As Byte, ByVal NewValue As String, ByVal OldValue As String)
        Dim Body As New TdsWriter
        Body.Byte_(Type) : Body.BVarChar(NewValue) : Body.BVarChar(OldValue)
        Token(&HE3, Body)
    End Sub

    Public Sub Error_(ByVal Number As Integer, ByVal Message As String)
        Dim Body As New TdsWriter
        Body.Int_(Number) : Body.Byte_(1) : Body.Byte_(16)
        Body.UShort_(Message.Length) : Body.Bytes(Encoding.Unicode.GetBytes(Message))
        Body.BVarChar("SqlServer") : Body.BVarChar("") : Body.Int_(1)
        Token(&HAA, Body)
    End Sub

    Public Sub ColMetadata(ByVal Columns As List(Of TdsColumn))
        Byte_(&H81) : UShort_(Columns.Count)
        For Each Column In Columns
            Int_(0) : UShort_(1)
            Column.WriteInfo(Me)
            BVarChar(Column.Name)
        Next
    End Sub

    Public Sub Done(ByVal Status As Integer, ByVal CurCmd As Integer, ByVal Count As Long)
        Byte_(&HFD) : UShort_(Status) : UShort_(CurCmd) : Long_(Count)
    End Sub
End Class
