Imports System.Data.SqlClient

''' <summary>
''' Runs FrmSync's SQL on db. The worker closes db after every run, so each call opens it again;
''' where that fails, the running FrmSync stops polling through ProgramStop.
''' </summary>
Public Class DataAccess
    Private Function Command(ByVal sql As String, ByVal trn As SqlTransaction) As SqlCommand
        If db.State = ConnectionState.Closed AndAlso Not Connect() Then
            CType(Application.OpenForms("FrmSync"), FrmSync).ProgramStop("Failed Database Connectivity!!")
        End If
        Return New SqlCommand(sql, db, trn)
    End Function

    Public Function GetRecords(ByVal sql As String, Optional ByVal trn As SqlTransaction = Nothing) As SqlDataReader
        Return Command(sql, trn).ExecuteReader()
    End Function

    ''' <summary>The first column of the first row as a number, 0 where there is no row.</summary>
    Public Function GetRecordsCount(ByVal sql As String, Optional ByVal trn As SqlTransaction = Nothing) As Long
        Dim value = Command(sql, trn).ExecuteScalar()
        If value Is Nothing OrElse IsDBNull(value) Then Return 0
        Return CLng(value)
    End Function

    Public Sub InsertUpdateDeleteRecord(ByVal sql As String, ByVal trn As SqlTransaction)
        Command(sql, trn).ExecuteNonQuery()
    End Sub
End Class
