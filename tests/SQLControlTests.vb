' SQLControl as written, against the SQL Server stand-in (stubs/SqlServerStandIn) started on a
' fresh SQLite file for each test. db.oddsserver.example must point at 127.0.0.1 (see README).
Public Class SQLControlTests
    Implements IDisposable

    ''' <summary>
    ''' GetTempFileName creates an empty file, and SQLite opens an empty file as a new database.
    ''' </summary>
    Private ReadOnly DatabaseFile As String = IO.Path.GetTempFileName()
    Private ReadOnly StandIn As Process

    Sub New()
        Dim dll = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/SqlServerStandIn/bin/Debug/net10.0/SqlServerStandIn.dll")
        StandIn = Process.Start(New ProcessStartInfo("dotnet", $"""{dll}"" ""{DatabaseFile}""") With {.RedirectStandardOutput = True, .UseShellExecute = False})
        StandIn.StandardOutput.ReadLine() ' Listening on ...
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        ' The pools are cleared and the process is waited for before the file is deleted, so that
        ' no connection to the killed server is kept and the file is no longer held open.
        StandIn.Kill()
        StandIn.WaitForExit()
        SqlClient.SqlConnection.ClearAllPools()
        IO.File.Delete(DatabaseFile)
    End Sub

    <Fact>
    Sub QueryFillsDatasetWithParameterisedRows()
        Dim sql As New SQLControl
        Assert.True(sql.HasConnection())
        sql.Query("CREATE TABLE Odds (Match TEXT, Home INTEGER, Stake REAL, Won INTEGER, Kickoff TEXT, Ref INTEGER)")
        For Each row In {New Object() {"Arsenal v Chelsea", 5, 2.5, True}, New Object() {"Leeds v Everton", 3, DBNull.Value, False}, New Object() {"Hull v Stoke", 1, 1.5, True}}
            sql.AddParam("@match", row(0)) : sql.AddParam("@home", row(1)) : sql.AddParam("@stake", row(2)) : sql.AddParam("@won", row(3))
            sql.AddParam("@kickoff", New Date(2026, 12, 16, 19, 45, 0)) : sql.AddParam("@ref", 10000000000L)
            sql.Query("INSERT INTO Odds VALUES (@match, @home, @stake, @won, @kickoff, @ref)")
            Assert.Empty(sql.Params)
        Next
        sql.AddParam("@home", 2)
        sql.Query("SELECT * FROM Odds WHERE Home >= @home ORDER BY Home")
        Assert.Null(sql.Exception)
        Assert.Empty(sql.Params)
        Assert.Equal(2, sql.RecordCount)
        Dim rows = sql.SQLDataset.Tables(0).Rows
        ' Integer and boolean values come back as Long, the missing stake as DBNull and the date
        ' as text; Hull v Stoke (Home 1) fails Home >= 2.
        Assert.Equal(New Object() {"Leeds v Everton", 3L, DBNull.Value, 0L, "2026-12-16 19:45:00", 10000000000L}, rows(0).ItemArray)
        Assert.Equal(New Object() {"Arsenal v Chelsea", 5L, 2.5, 1L, "2026-12-16 19:45:00", 10000000000L}, rows(1).ItemArray)
    End Sub

    <Fact>
    Sub QueryErrorSetsExceptionAndNextQueryClearsIt()
        Dim sql As New SQLControl
        sql.Query("SELECT 1 AS One")
        Assert.Equal(1, sql.RecordCount)
        ' Answering closes, with OK, any message box that the failing query shows.
        Using Answering(DialogResult.OK)
            sql.Query("SELECT * FROM Missing")
        End Using
        Assert.Contains("no such table: Missing", sql.Exception)
        Assert.Equal(0, sql.RecordCount)
        sql.Query("SELECT 1 AS One")
        Assert.Null(sql.Exception)
        Assert.Equal(1L, sql.SQLDataset.Tables(0).Rows(0)("One"))
    End Sub

    <Fact>
    Sub HasConnectionIsFalseWhereNothingListens()
        Dim sql As New SQLControl
        ' Nothing listens on port 6541, and the two-second timeout keeps the failing connect
        ' short.
        sql.SQLCon.ConnectionString = "Server=127.0.0.1,6541;Database=StaffDB;User=DB_USER;Password=DB_PASSWORD;Connect Timeout=2"
        Assert.False(sql.HasConnection())
    End Sub
End Class
