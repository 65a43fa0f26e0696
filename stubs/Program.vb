' Starts one of the stand-ins in this folder:
'   sqlserver <database file> [port, 1433 by default] [SQL files run when the database file is new]
'   orders <data file> <port>
Module Program
    Sub Main(ByVal args As String())
        If args(0) = "orders" Then
            OrderService.Run(CInt(args(2)), args(1))
        Else
            Dim port = 1433
            Dim sqlFiles As New List(Of String)
            For Each arg In args.Skip(2)
                If IsNumeric(arg) Then port = CInt(arg) Else sqlFiles.Add(arg)
            Next
            SqlServer.Run(port, args(1), sqlFiles)
        End If
    End Sub
End Module
