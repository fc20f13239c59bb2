' Stand-in for Microsoft SQL Server, which can't be had here: a small TDS listener on
' 127.0.0.1 that answers System.Data.SqlClient (pre-login, any login, SQL batches) and
' runs each batch on an in-memory SQLite database, seeded from a SQL file at start.
' Usage: mono SqlServerStub.exe seed.sql [port]   (port 14330 when left out)
Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Mono.Data.Sqlite

''' <summary>
''' Answers SqlClient over TDS on loopback by running each batch on one in-memory SQLite database
''' that all connections share, so queries follow SQLite's dialect and typing rather than SQL
''' Server's T-SQL.
''' </summary>
Public Class TdsServer

    Private ReadOnly db As SqliteConnection
    Private ReadOnly listener As TcpListener

    Public Shared Sub Main(ByVal args() As String)
        Dim port As Integer = If(args.Length > 1, CInt(args(1)), 14330)
        Dim server As New TdsServer(args(0), port)
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & port)
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Sub New(ByVal seedFile As String, ByVal port As Integer)
        db = New SqliteConnection("Data Source=:memory:")
        db.Open()
        Using seed As New SqliteCommand(File.ReadAllText(seedFile), db)
            seed.ExecuteNonQuery()
        End Using
        listener = New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim acceptor As New Thread(AddressOf Accept)
        acceptor.IsBackground = True
        acceptor.Start()
    End Sub

    Private Sub Accept()
        Do
            Dim worker As New Thread(AddressOf Serve)
            worker.IsBackground = True
            worker.Start(listener.AcceptTcpClient())
        Loop
    End Sub

    Private Sub Serve(ByVal client As Object)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Dim type As Integer
            Dim message() As Byte = ReadMessage(stream, type)
            Do While message IsNot Nothing
                Select Case type
                    Case &H12 ' PRELOGIN: VERSION 10.0, ENCRYPTION not supported
                        Send(stream, New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 10, 0, 0, 0, 0, 0, 2})
                    Case &H10 ' LOGIN7: any login is accepted
                        Send(stream, LoginAck())
                    Case 1 ' SQL batch: ALL_HEADERS, whose first DWORD is its length, then the text
                        Dim skip As Integer = BitConverter.ToInt32(message, 0)
                        Send(stream, Execute(Encoding.Unicode.GetString(message, skip, message.Length - skip)))
                End Select
                message = ReadMessage(stream, type)
            Loop
        End Using
    End Sub

    Private Shared Function LoginAck() As Byte()
        Dim w As New BinaryWriter(New MemoryStream())
        Dim name As String = "SQLite stand-in"
        w.Write(CByte(&HAD))
        w.Write(CShort(10 + 2 * name.Length))
        w.Write(New Byte() {1, &H74, 0, 0, 4}) ' interface, TDS 7.4
        WriteBVarChar(w, name)
        w.Write(New Byte() {10, 0, 0, 0})
        ' Always reports master as the current database, whatever Initial Catalog the login names,
        ' where SQL Server switches to and reports the requested database.
        WriteEnvChange(w, 1, "master")
        ' The packet size is fixed at 4096 whatever the client asked for, where SQL Server reports
        ' the size it agreed with the client.
        WriteEnvChange(w, 4, "4096")
        WriteDone(w, 0, 0, 0)
        Return CType(w.BaseStream, MemoryStream).ToArray()
    End Function

    ''' <summary>Runs a batch on SQLite: its result sets, row count, or its error as a TDS error.</summary>
    Private Function Execute(ByVal sql As String) As Byte()
        Dim w As New BinaryWriter(New MemoryStream())
        SyncLock db
            Try
                Using command As New SqliteCommand(sql, db), reader As SqliteDataReader = command.ExecuteReader()
                    Do
                        If reader.FieldCount > 0 Then WriteResult(w, reader)
                    Loop While reader.NextResult()
                    WriteDone(w, If(reader.RecordsAffected < 0, 0, &H10), 0, Math.Max(reader.RecordsAffected, 0))
                End Using
            Catch ex As Exception
                Dim text() As Byte = Encoding.Unicode.GetBytes(ex.Message)
                w = New BinaryWriter(New MemoryStream())
                w.Write(CByte(&HAA))
                w.Write(CShort(14 + text.Length))
                w.Write(50000)
                w.Write(New Byte() {1, 16}) ' state, class
                w.Write(CShort(ex.Message.Length))
                w.Write(text)
                w.Write(New Byte() {0, 0}) ' server and procedure names
                w.Write(1) ' line
                WriteDone(w, 2, 0, 0)
            End Try
        End SyncLock
        Return CType(w.BaseStream, MemoryStream).ToArray()
    End Function

    ''' <summary>One result set: integer columns as INTN(8), all others as NVARCHAR.</summary>
    Private Shared Sub WriteResult(ByVal w As BinaryWriter, ByVal reader As SqliteDataReader)
        Dim rows As New List(Of Object())
        Dim isText(reader.FieldCount - 1) As Boolean
        Do While reader.Read()
            Dim values(reader.FieldCount - 1) As Object
            reader.GetValues(values)
            rows.Add(values)
            For i As Integer = 0 To values.Length - 1
                If Not (values(i) Is DBNull.Value OrElse TypeOf values(i) Is Long OrElse TypeOf values(i) Is Integer) Then isText(i) = True
            Next
        Loop
        w.Write(CByte(&H81))
        w.Write(CShort(isText.Length))
        For i As Integer = 0 To isText.Length - 1
            w.Write(0) ' user type
            w.Write(CShort(1)) ' nullable
            If isText(i) Then
                w.Write(New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34}) ' NVARCHAR(4000), Latin1_General_CI_AS
            Else
                w.Write(New Byte() {&H26, 8})
            End If
            WriteBVarChar(w, reader.GetName(i))
        Next
        For Each values As Object() In rows
            w.Write(CByte(&HD1))
            For i As Integer = 0 To values.Length - 1
                If values(i) Is DBNull.Value Then
                    If isText(i) Then w.Write(CShort(-1)) Else w.Write(CByte(0))
                ElseIf isText(i) Then
                    Dim text() As Byte = Encoding.Unicode.GetBytes(CStr(values(i)))
                    w.Write(CShort(text.Length))
                    w.Write(text)
                Else
                    w.Write(CByte(8))
                    w.Write(CLng(values(i)))
                End If
            Next
        Next
        WriteDone(w, &H11, &HC1, rows.Count) ' more results follow; the count of a SELECT
    End Sub

    Private Shared Sub WriteDone(ByVal w As BinaryWriter, ByVal status As Integer, ByVal command As Integer, ByVal count As Long)
        w.Write(CByte(&HFD))
        w.Write(CShort(status))
        w.Write(CShort(command))
        w.Write(count)
    End Sub

    Private Shared Sub WriteEnvChange(ByVal w As BinaryWriter, ByVal type As Byte, ByVal value As String)
        w.Write(CByte(&HE3))
        w.Write(CShort(3 + 2 * value.Length))
        w.Write(type)
        WriteBVarChar(w, value)
        w.Write(CByte(0)) ' no old value
    End Sub

    Private Shared Sub WriteBVarChar(ByVal w As BinaryWriter, ByVal value As String)
        w.Write(CByte(value.Length))
        w.Write(Encoding.Unicode.GetBytes(value))
    End Sub

    ''' <summary>Reads one message, joining its packets; Nothing when the client has gone.</summary>
    Private Shared Function ReadMessage(ByVal stream As Stream, ByRef type As Integer) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadFully(stream, header) Then Return Nothing
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadFully(stream, body) Then Return Nothing
            message.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Shared Function ReadFully(ByVal stream As Stream, ByVal buffer() As Byte) As Boolean
        Dim count As Integer = 0
        Do While count < buffer.Length
            Dim read As Integer = stream.Read(buffer, count, buffer.Length - count)
            If read = 0 Then Return False
            count += read
        Loop
        Return True
    End Function

    ''' <summary>Sends a reply as type-4 packets of at most 4096 bytes, the last marked end of message.</summary>
    Private Shared Sub Send(ByVal stream As Stream, ByVal data() As Byte)
        Dim offset As Integer = 0
        Do
            Dim size As Integer = Math.Min(4088, data.Length - offset)
            Dim last As Integer = If(offset + size = data.Length, 1, 0)
            stream.Write(New Byte() {4, CByte(last), CByte((size + 8) >> 8), CByte((size + 8) And 255), 0, 0, 1, 0}, 0, 8)
            stream.Write(data, offset, size)
            offset += size
        Loop Until offset = data.Length
    End Sub

End Class
