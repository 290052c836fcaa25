'
' Stand-in for SQL Server, which can't be had here: a small TDS 7.4 server on 127.0.0.1 that hands
' the SQL on to SQLite. It serves what System.Data.SqlClient sends for this program and nothing more:
' PRELOGIN (no encryption), LOGIN7, SQL batches, and sp_executesql calls with int, bigint, nvarchar
' and datetime parameters. Each client connection has a SQLite connection of its own.
'
' Usage: SqlServerStandIn <port> <data file> <schema script, run when the data file is new>
'
Module SqlServerStandIn

    Private DataFile As String

    Sub Main(ByVal Args As String())
        DataFile = Args(1)
        Dim IsNew As Boolean = Not File.Exists(DataFile)
        Using Db As SqliteConnection = Open(), Cmd As SqliteCommand = Db.CreateCommand()
            Cmd.CommandText = "PRAGMA journal_mode=WAL;"
            If IsNew Then Cmd.CommandText &= Translate(File.ReadAllText(Args(2)))
            Cmd.ExecuteNonQuery()
        End Using
        Dim Listener As New TcpListener(IPAddress.Loopback, CInt(Args(0)))
        Listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & Args(0))
        Do
            Dim Worker As New Thread(AddressOf Serve)
            Worker.IsBackground = True
            Worker.Start(Listener.AcceptTcpClient())
        Loop
    End Sub

    Private Function Open() As SqliteConnection
        Dim Db As New SqliteConnection("Data Source=" & DataFile & ";Foreign Keys=True")
        Db.Open()
        Return Db
    End Function

    '
    ' SQL Server's names as SQLite's: [dbo].[Table], @@IDENTITY, IDENTITY columns
    '
    Private Function Translate(ByVal Sql As String) As String
        Sql = Regex.Replace(Sql, "\[dbo\]\.", "", RegexOptions.IgnoreCase)
        Sql = Regex.Replace(Sql, "@@IDENTITY", "last_insert_rowid()", RegexOptions.IgnoreCase)
        Return Regex.Replace(Sql, "\bINT\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)", "INTEGER", RegexOptions.IgnoreCase)
    End Function

    '
    ' One client connection, until the client goes
    '
    Private Sub Serve(ByVal State As Object)
        Using Client As TcpClient = State, Db As SqliteConnection = Open()
            Dim S As NetworkStream = Client.GetStream()
            Try
                Do
                    Dim Type As Byte
                    Dim Msg As Byte() = ReadMessage(S, Type)
                    Select Case Type
                        Case &H12 ' PRELOGIN
                            Send(S, PreLoginResponse())
                        Case &H10 ' LOGIN7
                            Send(S, LoginResponse(Msg))
                        Case &H1 ' SQL batch, after ALL_HEADERS
                            Dim Skip As Integer = BitConverter.ToInt32(Msg, 0)
                            Send(S, Execute(Db, Encoding.Unicode.GetString(Msg, Skip, Msg.Length - Skip), New List(Of SqliteParameter)))
                        Case &H3 ' RPC
                            Send(S, ExecuteRpc(Db, Msg))
                    End Select
                Loop
            Catch ex As IOException
            Catch ex As Exception
                Console.Error.WriteLine(ex) ' ends this connection only
            End Try
        End Using
    End Sub

    '
    ' One message: the payloads of its packets, up to the one marked end of message
    '
    Private Function ReadMessage(ByVal S As Stream, ByRef Type As Byte) As Byte()
        Dim Msg As New MemoryStream
        Dim Header(7) As Byte
        Do
            S.ReadExactly(Header)
            Type = Header(0)
            Dim Payload(Header(2) * 256 + Header(3) - 9) As Byte
            S.ReadExactly(Payload)
            Msg.Write(Payload)
        Loop Until (Header(1) And 1) = 1
        Return Msg.ToArray()
    End Function

    '
    ' A response message, in packets of at most 4096 bytes
    '
    Private Sub Send(ByVal S As Stream, ByVal Data As Byte())
        Dim Pos As Integer = 0
        Do
            Dim N As Integer = Math.Min(4088, Data.Length - Pos)
            Dim Last As Byte = If(Pos + N = Data.Length, 1, 0)
            S.Write(New Byte() {4, Last, CByte((N + 8) >> 8), CByte((N + 8) And 255), 0, 0, 1, 0})
            S.Write(Data, Pos, N)
            Pos += N
        Loop While Pos < Data.Length
    End Sub

    '
    ' PRELOGIN: version 11.0, encryption not supported, instance OK, no MARS
    '
    Private Function PreLoginResponse() As Byte()
        Return New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 11, 0, 0, 0, 0, 0, 2, 0, 0}
    End Function

    '
    ' LOGIN7 accepted: ENVCHANGE database and collation, LOGINACK, DONE
    '
    Private Function LoginResponse(ByVal Login As Byte()) As Byte()
        Dim W As BinaryWriter = NewWriter()
        Dim B As BinaryWriter = NewWriter()
        B.Write(CByte(1))
        BVarChar(B, Encoding.Unicode.GetString(Login, BitConverter.ToUInt16(Login, 68), 2 * BitConverter.ToUInt16(Login, 70)))
        BVarChar(B, "")
        Token(W, &HE3, Bytes(B))
        ' Collation (Latin1, case-insensitive), which the client sends back with nvarchar parameters
        Token(W, &HE3, New Byte() {7, 5, 9, 4, &HD0, 0, &H34, 0})
        B = NewWriter()
        B.Write(New Byte() {1, &H74, 0, 0, 4}) ' T-SQL, TDS 7.4
        BVarChar(B, "SQL Server stand-in")
        B.Write(New Byte() {11, 0, 0, 0})
        Token(W, &HAD, Bytes(B))
        Done(W, 0, 0)
        Return Bytes(W)
    End Function

    '
    ' sp_executesql: the statement, the parameter declarations, then the parameters
    '
    Private Function ExecuteRpc(ByVal Db As SqliteConnection, ByVal Msg As Byte()) As Byte()
        Dim R As New BinaryReader(New MemoryStream(Msg))
        R.BaseStream.Position = R.ReadInt32() ' past ALL_HEADERS
        Dim NameLength As Integer = R.ReadUInt16()
        R.ReadBytes(If(NameLength = &HFFFF, 2, 2 * NameLength) + 2) ' procedure ID or name, option flags
        Dim Params As New List(Of SqliteParameter)
        While R.BaseStream.Position < Msg.Length
            Dim Name As String = Encoding.Unicode.GetString(R.ReadBytes(2 * R.ReadByte()))
            R.ReadByte() ' status flags
            Params.Add(New SqliteParameter(Name, ReadValue(R)))
        End While
        Return Execute(Db, Params(0).Value, Params.Skip(2).ToList())
    End Function

    '
    ' A parameter value: int or bigint, datetime, nvarchar; NULL as DBNull
    '
    Private Function ReadValue(ByVal R As BinaryReader) As Object
        Select Case R.ReadByte()
            Case &H26 ' INTN
                R.ReadByte()
                Select Case R.ReadByte()
                    Case 0 : Return DBNull.Value
                    Case 4 : Return R.ReadInt32()
                    Case Else : Return R.ReadInt64()
                End Select
            Case &H6F ' DATETIMN: days since 1900, 1/300 seconds
                R.ReadByte()
                If R.ReadByte() = 0 Then Return DBNull.Value
                Return New DateTime(1900, 1, 1).AddDays(R.ReadInt32()).AddTicks(R.ReadUInt32() * 100000L \ 3)
            Case &HE7 ' NVARCHAR
                R.ReadBytes(7) ' maximum length, collation
                Dim Length As Integer = R.ReadUInt16()
                If Length = &HFFFF Then Return DBNull.Value
                Return Encoding.Unicode.GetString(R.ReadBytes(Length))
        End Select
        Throw New NotSupportedException("Parameter type not served by the stand-in")
    End Function

    '
    ' Run a statement: its rows, or DONE with its count; a failure as ERROR with its message (SQLite's)
    '
    Private Function Execute(ByVal Db As SqliteConnection, ByVal Sql As String, ByVal Params As List(Of SqliteParameter)) As Byte()
        Dim W As BinaryWriter = NewWriter()
        Try
            Using Cmd As SqliteCommand = Db.CreateCommand()
                Cmd.CommandText = Translate(Sql)
                Cmd.Parameters.AddRange(Params)
                Using R As SqliteDataReader = Cmd.ExecuteReader()
                    If R.FieldCount = 0 Then
                        Done(W, &H10, R.RecordsAffected)
                    Else
                        WriteRows(W, R)
                    End If
                End Using
            End Using
        Catch ex As Exception
            W = NewWriter()
            Dim B As BinaryWriter = NewWriter()
            B.Write(50000) ' number, state, class
            B.Write(New Byte() {1, 16})
            B.Write(CUShort(ex.Message.Length))
            B.Write(Encoding.Unicode.GetBytes(ex.Message))
            BVarChar(B, "") ' server, procedure, line
            BVarChar(B, "")
            B.Write(1)
            Token(W, &HAA, Bytes(B))
            Done(W, 2, 0)
        End Try
        Return Bytes(W)
    End Function

    '
    ' COLMETADATA, ROW tokens and DONE with the count; integers as bigint, dates as datetime, the rest as nvarchar(4000)
    '
    Private Sub WriteRows(ByVal W As BinaryWriter, ByVal R As SqliteDataReader)
        Dim More As Boolean = R.Read()
        Dim Types(R.FieldCount - 1) As Byte
        W.Write(CByte(&H81))
        W.Write(CUShort(R.FieldCount))
        For i As Integer = 0 To R.FieldCount - 1
            Dim Decl As String = R.GetDataTypeName(i).ToUpperInvariant()
            W.Write(0) ' user type
            W.Write(CUShort(1)) ' nullable
            If Decl.Contains("INT") Then
                Types(i) = &H26
                W.Write(New Byte() {&H26, 8})
            ElseIf Decl.Contains("DATE") Then
                Types(i) = &H6F
                W.Write(New Byte() {&H6F, 8})
            Else
                Types(i) = &HE7
                W.Write(New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})
            End If
            BVarChar(W, R.GetName(i))
        Next
        Dim Count As Long = 0
        While More
            W.Write(CByte(&HD1))
            For i As Integer = 0 To R.FieldCount - 1
                If R.IsDBNull(i) Then
                    If Types(i) = &HE7 Then W.Write(CUShort(&HFFFF)) Else W.Write(CByte(0))
                ElseIf Types(i) = &H26 Then
                    W.Write(CByte(8))
                    W.Write(R.GetInt64(i))
                ElseIf Types(i) = &H6F Then
                    Dim Value As DateTime = R.GetDateTime(i)
                    W.Write(CByte(8))
                    W.Write((Value.Date - New DateTime(1900, 1, 1)).Days)
                    W.Write(CUInt(Value.TimeOfDay.Ticks * 3 \ 100000))
                Else
                    Dim Text As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(R.GetValue(i), CultureInfo.InvariantCulture))
                    W.Write(CUShort(Text.Length))
                    W.Write(Text)
                End If
            Next
            Count += 1
            More = R.Read()
        End While
        Done(W, &H10, Count)
    End Sub

    Private Sub Done(ByVal W As BinaryWriter, ByVal Status As UShort, ByVal Count As Long)
        W.Write(CByte(&HFD))
        W.Write(Status)
        W.Write(CUShort(0))
        W.Write(Count)
    End Sub

    Private Sub Token(ByVal W As BinaryWriter, ByVal Type As Byte, ByVal Body As Byte())
        W.Write(Type)
        W.Write(CUShort(Body.Length))
        W.Write(Body)
    End Sub

    Private Sub BVarChar(ByVal W As BinaryWriter, ByVal Text As String)
        W.Write(CByte(Text.Length))
        W.Write(Encoding.Unicode.GetBytes(Text))
    End Sub

    Private Function NewWriter() As BinaryWriter
        Return New BinaryWriter(New MemoryStream)
    End Function

    Private Function Bytes(ByVal W As BinaryWriter) As Byte()
        Return CType(W.BaseStream, MemoryStream).ToArray()
    End Function
End Module
