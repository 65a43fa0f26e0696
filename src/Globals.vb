Imports System.Data.SqlClient
Imports System.IO

Module Globals
    Public db As New SqlConnection
    Public gDA As New DataAccess
    Public gAppName As String
    Public gBranchCode As String
    Public gInterval As Integer

    ''' <summary>
    ''' Opens db from ServerDetail.txt: SQL server, database, user, password, branch code and
    ''' polling interval in minutes, one a line. Returns False when the database can't be reached.
    ''' </summary>
    Public Function Connect() As Boolean
        Try
            Dim lines = File.ReadAllLines(Application.StartupPath & "\ServerDetail.txt")
            db = New SqlConnection("Data Source=" & lines(0) & ";Initial Catalog=" & lines(1) & ";User ID=" & lines(2) & ";Password=" & lines(3) & ";Pooling=False")
            db.Open()
            gBranchCode = lines(4).Trim
            gInterval = Val(lines(5))
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Module
