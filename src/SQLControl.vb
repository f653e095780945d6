' Runs SQL text over one shared connection and fills a new DataSet, with the row count or error
' message left on public fields. Callers queue parameters with AddParam before calling Query,
' which attaches them to the command and clears the list whether it succeeds or fails, so queued
' parameters serve only the next query.
Imports System.Data.SqlClient

Public Class SQLControl

    Public SQLCon As SqlConnection = New SqlConnection With {.ConnectionString = "Server=db.oddsserver.example,6540;Database=StaffDB;User=DB_USER;Password=DB_PASSWORD;"}
    Public SQLCmd As SqlCommand
    Public SQLDA As SqlDataAdapter
    Public SQLDataset As DataSet
    Public Params As New List(Of SqlClient.SqlParameter)
    Public RecordCount As Integer
    Public Exception As String

    Sub AddParam(ByVal Name As String, ByVal Value As Object)
        Params.Add(New SqlParameter(Name, Value))
    End Sub

    ''' <summary>
    ''' Opens and closes the connection to test it, and any exception gives False.
    ''' </summary>
    Function HasConnection() As Boolean
        Try

            SQLCon.Open()
            SQLCon.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Sub Query(ByVal Query As String)
        ' These are reset first, so a failure leaves RecordCount at 0 and a success leaves
        ' Exception as Nothing.
        RecordCount = 0
        Exception = Nothing
        Try
            SQLCon.Open()
            SQLCmd = New SqlCommand(Query, SQLCon)
            Params.ForEach(Sub(p)
                               SQLCmd.Parameters.Add(p)
                           End Sub)
            Params.Clear()
            SQLDA = New SqlDataAdapter(SQLCmd)
            SQLDataset = New DataSet
            RecordCount = SQLDA.Fill(SQLDataset)
            SQLCon.Close()
        Catch ex As Exception
            ' The connection is closed only if it is open, because the failure may have come from
            ' Open itself.
            If SQLCon.State = ConnectionState.Open Then
                SQLCon.Close()
            End If
            Exception = ex.Message
            Params.Clear()
            MsgBox(ex.Message)
        End Try
    End Sub
End Class
