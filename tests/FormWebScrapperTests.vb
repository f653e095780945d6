' The window's jobs, run as a user runs them: text put into the box, a button clicked on a
' shown form, and the modal prompts answered by a timer.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class FormWebScrapperTests
    ''' <summary>
    ''' Both dates are fixed when the test class is built, in the yyyy-MM-dd form the grid shows
    ''' before the kick-off time, so a paste's "Today" or "Tomorrow" can be checked against them.
    ''' </summary>
    Private ReadOnly Today As String = Date.Now.ToString("yyyy-MM-dd")
    Private ReadOnly Tomorrow As String = Date.Now.AddDays(1).ToString("yyyy-MM-dd")

    ''' <summary>
    ''' Tokens are joined with a bare line feed, so each token is one pasted line and an empty token
    ''' gives a blank line.
    ''' </summary>
    Private Shared Function Lines(ParamArray tokens As String()) As String
        Return String.Join(vbLf, tokens)
    End Function

    ' Pastes the text, clicks the button and gives the answer to the message box it shows.
    Private Shared Sub PasteAndClick(form As Form, text As String, button As String, Optional answer As DialogResult = DialogResult.OK)
        form.Controls("tbxCopyFromPage").Text = text
        ' The answering timer must be running before the click, because PerformClick does not
        ' return while a modal box is open; the box is closed from the timer's tick, and the Using
        ' stops the timer afterwards.
        Using Answering(answer)
            CType(form.Controls(button), Button).PerformClick()
        End Using
    End Sub

    Private Shared Function Rows(form As Form) As List(Of String)
        ' The grid's empty new-row placeholder is skipped, and each row's cell values are joined
        ' with "|", so a cell with no value shows as two bars side by side.
        Return CType(form.Controls("DataGridView1"), DataGridView).Rows.Cast(Of DataGridViewRow)().
            Where(Function(r) Not r.IsNewRow).
            Select(Function(r) String.Join("|", r.Cells.Cast(Of DataGridViewCell)().Select(Function(c) c.Value))).ToList()
    End Function

    <Fact>
    Sub StartOpensFormWebScrapper()
        Dim opened As Form = Nothing
        ' The timer ticks inside the message loop that the program's entry point runs, closes the
        ' first open form so that Invoke returns, and keeps that form for the assertion.
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   timer.Stop()
                                   opened = Application.OpenForms(0)
                                   opened.Close()
                               End Sub
        timer.Start()
        GetType(FormWebScrapper).Assembly.EntryPoint.Invoke(Nothing, Nothing)
        Assert.IsType(Of FormWebScrapper)(opened)
    End Sub

    <Fact>
    Sub SkybetFootballFillsOneRowPerMatchAndClearsOnYes()
        Using form As New FormWebScrapper
            form.Show()
            ' The "Broken FC" match has "nine" for its time and is expected to leave no row, which
            ' is why three rows remain; the "14 Sep" date is checked only by its ends.
            PasteAndClick(form, Lines("Premier League", "Yes", "No", "Stats", "",
                                      "Arsenal", "Chelsea", "Today", "19:45", "5/4", "4/6", "",
                                      "Broken FC", "Nowhere", "Today", "nine", "1/2", "2/1",
                                      "Leeds", "Everton", "Tomorrow", "15:00", "11/10", "8/13",
                                      "Championship", "Yes", "No", "Stats",
                                      "Hull", "Stoke", "14 Sep", "12:30", "6/5", "4/6"), "btnSkybetFootball", DialogResult.No)
            Dim grid = Rows(form)
            Assert.Equal({"Premier League|Arsenal v Chelsea|5/4|4/6|" & Today & " 19:45",
                          "Premier League|Leeds v Everton|11/10|8/13|" & Tomorrow & " 15:00"}, grid.Take(2))
            Assert.StartsWith("Championship|Hull v Stoke|6/5|4/6|", grid(2))
            Assert.EndsWith(" 12:30", grid(2))
            Assert.Equal(3, grid.Count)
            Assert.Equal("", form.Controls("tbxCopyFromPage").Text)

            Dim oneMatch = Lines("Serie A", "Yes", "No", "Stats", "Roma", "Lazio", "Today", "20:00", "1/1", "4/5")
            ' Answering No keeps the three earlier rows and adds one (4); answering Yes clears
            ' them first, leaving only the new row.
            PasteAndClick(form, oneMatch, "btnSkybetFootball", DialogResult.No)
            Assert.Equal(4, Rows(form).Count)
            PasteAndClick(form, oneMatch, "btnSkybetFootball", DialogResult.Yes)
            Assert.Equal({"Serie A|Roma v Lazio|1/1|4/5|" & Today & " 20:00"}, Rows(form))

            ' The other button's pastes lay the grid out for their market, so the away odds merge.
            PasteAndClick(form, Lines("Home Team To Score 2+ Goals", "Serie A", "Yes", "No", "Stats", "Roma", "Lazio", "Today", "20:00", "2/1", "1/3"), "btnSkybetFootballTTS2G", DialogResult.No)
            PasteAndClick(form, Lines("Away Team To Score 2+ Goals", "Serie A", "Yes", "No", "Stats", "Roma", "Lazio", "Today", "20:00", "4/1", "1/8"), "btnSkybetFootballTTS2G")
            ' The home paste puts 2/1 in the third column, and the away paste of the same match
            ' fills the fourth column of that row with 4/1.
            Assert.Equal({"Serie A|Roma v Lazio|2/1|4/1|" & Today & " 20:00"}, Rows(form))
        End Using
    End Sub

    <Fact>
    Sub TeamToScore2GoalsMergesAwayOddsIntoHomeRows()
        Using form As New FormWebScrapper
            form.Show()
            PasteAndClick(form, Lines("Home Team To Score 2+ Goals", "Premier League", "Yes", "No", "Stats",
                                      "Arsenal", "Chelsea", "Today", "19:45", "2/1", "1/3"), "btnSkybetFootballTTS2G", DialogResult.Yes)
            PasteAndClick(form, Lines("Away Team To Score 2+ Goals", "Premier League", "Yes", "No", "Stats",
                                      "Arsenal", "Chelsea", "Today", "19:45", "4/1", "1/8",
                                      "Leeds", "Everton", "Tomorrow", "15:00", "5/1", "1/10"), "btnSkybetFootballTTS2G")
            Dim expected = {"Premier League|Arsenal v Chelsea|2/1|4/1|" & Today & " 19:45",
                            "Premier League|Leeds v Everton||5/1|" & Tomorrow & " 15:00"}
            Assert.Equal(expected, Rows(form))

            Dim yesNo = Lines("Premier League", "Yes", "No", "Stats", "Roma", "Lazio", "Today", "20:00", "1/1", "4/5")
            PasteAndClick(form, yesNo, "btnSkybetFootballTTS2G")
            ' A paste with no market heading is refused under the caption "Unknown Market" and
            ' leaves the rows as they were.
            Assert.Equal("Unknown Market", LastCaption)
            Assert.Equal(expected, Rows(form))

            ' A Yes/No paste puts its odds under its own headings, not under the home and away ones.
            PasteAndClick(form, yesNo, "btnSkybetFootball", DialogResult.No)
            Assert.Equal({"Premier League|Roma v Lazio|1/1|4/5|" & Today & " 20:00"}, Rows(form))
            Assert.Equal("No Odds", CType(form.Controls("DataGridView1"), DataGridView).Columns(3).HeaderText)
        End Using
    End Sub
End Class
