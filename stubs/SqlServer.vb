' Stands in for SQL Server, which can't run here: speaks enough TDS on 127.0.0.1 for Mono's
' SqlClient (pre-login without encryption, SQL login with any user and password, SQL batches and
' transaction requests) and hands each statement to SQLite, after rewriting the T-SQL that
' FrmSync sends and SQLite lacks.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Public Class SqlServer
    Private ReadOnly mStream As Stream
    Private ReadOnly mDb As SqliteConnection
    Private mTrn As SqliteTransaction
    Private mTrnId As Long
    Private ReadOnly mBuffer As New MemoryStream
    Private ReadOnly mOut As New BinaryWriter(mBuffer)

    Public Shared Sub Run(ByVal port As Integer, ByVal file As String, ByVal sqlFiles As List(Of String))
        Dim isNew = Not IO.File.Exists(file)
        Using db As New SqliteConnection("Data Source=" & file)
            db.Open()
            If isNew Then
                For Each sqlFile In sqlFiles
                    Using cmd As New SqliteCommand(IO.File.ReadAllText(sqlFile), db)
                        cmd.ExecuteNonQuery()
                    End Using
                Next
            End If
        End Using
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & port & " over " & file)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim worker As New Threading.Thread(
                Sub()
                    Using client
                        Using db As New SqliteConnection("Data Source=" & file)
                            db.Open()
                            Dim session As New SqlServer(client.GetStream(), db)
                            Try
                                Do
                                    session.Answer()
                                Loop
                            Catch ex As IOException
                            End Try
                        End Using
                    End Using
                End Sub)
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    Private Sub New(ByVal stream As Stream, ByVal db As SqliteConnection)
        mStream = stream
        mDb = db
    End Sub

    ''' <summary>Reads one request, its packets joined, and sends the answer.</summary>
    Private Sub Answer()
        Dim payload As New MemoryStream
        Dim header(7) As Byte
        Do
            ReadFull(header)
            ' The reset flag comes on the first request after a pooled re-Open.
            If (header(1) And 8) <> 0 AndAlso mTrn IsNot Nothing Then
                mTrn.Rollback()
                mTrn = Nothing
            End If
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            ReadFull(body)
            payload.Write(body)
        Loop While (header(1) And 1) = 0
        Dim request = payload.ToArray()
        Select Case header(0)
            Case &H12
                mOut.Write(Convert.FromHexString("00001A00060100200001020021000103002200000400220001FF0F0007D00000020000"))
            Case &H10
                mOut.Write(CByte(&HAD))
                mOut.Write(CShort(&H32))
                mOut.Write(Convert.FromHexString("0174000004"))
                WriteBVarChar("Microsoft SQL Server")
                mOut.Write(Convert.FromHexString("0F0007D0"))
                WriteDone(0, 0, 0)
            Case &H1
                Dim headers = BitConverter.ToInt32(request, 0)
                Batch(Encoding.Unicode.GetString(request, headers, request.Length - headers))
            Case &HE
                Transaction(BitConverter.ToInt16(request, BitConverter.ToInt32(request, 0)))
        End Select
        Send()
    End Sub

    Private Sub ReadFull(ByVal buffer As Byte())
        Dim done = 0
        While done < buffer.Length
            Dim count = mStream.Read(buffer, done, buffer.Length - done)
            If count = 0 Then Throw New EndOfStreamException()
            done += count
        End While
    End Sub

    ''' <summary>Sends what was written as packets of at most 4096 bytes.</summary>
    Private Sub Send()
        Dim data = mBuffer.ToArray()
        mBuffer.SetLength(0)
        Dim position = 0
        Dim packetId = 1
        Do
            Dim size = Math.Min(4088, data.Length - position)
            Dim last = position + size = data.Length
            mStream.Write(New Byte() {4, If(last, 1, 0), CByte((size + 8) >> 8), CByte((size + 8) And 255), 0, 0, CByte(packetId And 255), 0})
            mStream.Write(data, position, size)
            position += size
            packetId += 1
        Loop Until position = data.Length
    End Sub

    Private Sub Transaction(ByVal requestType As Short)
        Dim descriptor = BitConverter.GetBytes(mTrnId)
        mOut.Write(Convert.FromHexString("E30B00"))
        ' The isolation level that the begin request carries is ignored, and any request other
        ' than begin or commit rolls back; SQL Server also handles save points and other request
        ' types.
        If requestType = 5 Then
            mTrnId += 1
            mTrn = mDb.BeginTransaction()
            mOut.Write(Convert.FromHexString("0808"))
            mOut.Write(BitConverter.GetBytes(mTrnId))
            mOut.Write(CByte(0))
        Else
            If requestType = 7 Then mTrn.Commit() Else mTrn.Rollback()
            mTrn = Nothing
            mOut.Write(New Byte() {If(requestType = 7, 9, 10), 0, 8})
            mOut.Write(descriptor)
        End If
        WriteDone(0, 0, 0)
    End Sub

    Private Sub Batch(ByVal sql As String)
        sql = Regex.Replace(sql, "with\s*\(\s*nolock\s*\)", "", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bisnull\s*\(", "ifnull(", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "DATEADD\s*\(\s*day\s*,([^,]+),([^()]+)\)", "datetime($2, ($1) || ' days')", RegexOptions.IgnoreCase)
        Try
            Using cmd As New SqliteCommand(sql, mDb, mTrn), reader = cmd.ExecuteReader()
                If reader.FieldCount = 0 Then
                    WriteDone(&H10, If(sql.TrimStart().StartsWith("insert", StringComparison.OrdinalIgnoreCase), &HC3, &HC5), reader.RecordsAffected)
                Else
                    WriteResults(reader)
                End If
            End Using
        Catch ex As Exception
            ' Every failure goes out with the same error number, state and severity, whatever went
            ' wrong; SQL Server sends each error's own number and severity.
            mBuffer.SetLength(0)
            mOut.Write(CByte(&HAA))
            mOut.Write(CShort(14 + 2 * ex.Message.Length))
            mOut.Write(50000)
            mOut.Write({CByte(1), CByte(16)})
            mOut.Write(CShort(ex.Message.Length))
            mOut.Write(Encoding.Unicode.GetBytes(ex.Message))
            mOut.Write({CByte(0), CByte(0)})
            mOut.Write(1)
            WriteDone(2, 0, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Whole numbers go as int or bigint, reals as float, datetime columns and DATEADD results as
    ''' datetime, the rest as nvarchar.
    ''' </summary>
    Private Sub WriteResults(ByVal reader As SqliteDataReader)
        Dim count = reader.FieldCount
        Dim rows As New List(Of Object())
        Dim kinds(count - 1) As String
        While reader.Read()
            Dim values(count - 1) As Object
            reader.GetValues(values)
            rows.Add(values)
            If rows.Count = 1 Then
                For i = 0 To count - 1
                    If reader.GetDataTypeName(i).ToLower().Contains("date") Then kinds(i) = "datetime"
                Next
            End If
        End While
        ' Column types come from the returned values, and for date columns from the first row, not
        ' from declared types as in SQL Server: a column of whole numbers goes as int even if
        ' declared otherwise, and a column with no rows or only nulls goes as nvarchar.
        For i = 0 To count - 1
            Dim column = i
            Dim values = rows.Select(Function(row) row(column)).Where(Function(value) Not IsDBNull(value)).ToList()
            If kinds(i) IsNot Nothing OrElse values.Count = 0 Then
            ElseIf values.All(Function(value) TypeOf value Is String AndAlso Regex.IsMatch(value, "^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d$")) Then
                kinds(i) = "datetime"
            ElseIf values.All(Function(value) TypeOf value Is Long) Then
                kinds(i) = If(values.All(Function(value) value >= Integer.MinValue AndAlso value <= Integer.MaxValue), "int", "bigint")
            ElseIf values.All(Function(value) TypeOf value Is Long OrElse TypeOf value Is Double) Then
                kinds(i) = "float"
            End If
        Next

        mOut.Write(CByte(&H81))
        mOut.Write(CShort(count))
        For i = 0 To count - 1
            mOut.Write(Convert.FromHexString("000000000900"))
            Select Case kinds(i)
                Case "int" : mOut.Write(Convert.FromHexString("2604"))
                Case "bigint" : mOut.Write(Convert.FromHexString("2608"))
                Case "float" : mOut.Write(Convert.FromHexString("6D08"))
                Case "datetime" : mOut.Write(Convert.FromHexString("6F08"))
                Case Else : mOut.Write(Convert.FromHexString("E7401F0904D00034"))
            End Select
            WriteBVarChar(reader.GetName(i))
        Next
        For Each row In rows
            mOut.Write(CByte(&HD1))
            For i = 0 To count - 1
                Dim value = row(i)
                Dim stamp As Date
                If kinds(i) IsNot Nothing AndAlso IsDBNull(value) Then
                    mOut.Write(CByte(0))
                    Continue For
                End If
                Select Case kinds(i)
                    Case "int"
                        mOut.Write(CByte(4))
                        mOut.Write(CInt(value))
                    Case "bigint"
                        mOut.Write(CByte(8))
                        mOut.Write(CLng(value))
                    Case "float"
                        mOut.Write(CByte(8))
                        mOut.Write(CDbl(value))
                    Case "datetime"
                        If Date.TryParse(value.ToString(), CultureInfo.InvariantCulture, DateTimeStyles.None, stamp) Then
                            mOut.Write(CByte(8))
                            mOut.Write((stamp.Date - #1/1/1900#).Days)
                            mOut.Write(CInt(stamp.TimeOfDay.TotalMilliseconds * 0.3))
                        Else
                            mOut.Write(CByte(0))
                        End If
                    Case Else
                        If IsDBNull(value) Then
                            mOut.Write(&HFFFFUS)
                        Else
                            Dim text = Encoding.Unicode.GetBytes(Convert.ToString(value, CultureInfo.InvariantCulture))
                            mOut.Write(CShort(text.Length))
                            mOut.Write(text)
                        End If
                End Select
            Next
        Next
        WriteDone(&H10, &HC1, rows.Count)
    End Sub

    Private Sub WriteBVarChar(ByVal text As String)
        mOut.Write(CByte(text.Length))
        mOut.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Private Sub WriteDone(ByVal status As Short, ByVal command As Short, ByVal rowCount As Long)
        mOut.Write(CByte(&HFD))
        mOut.Write(status)
        mOut.Write(command)
        mOut.Write(rowCount)
    End Sub
End Class
