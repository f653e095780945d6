Imports HtmlAgilityPack
Imports Microsoft.Playwright
Imports System.Data.SqlTypes
Imports System.Globalization
Imports System.Net.WebRequestMethods
Imports System.Text.RegularExpressions
Imports System.Web.UI
Imports System.Windows.Automation
Imports System.Windows.Forms.AxHost

Partial Public Class FormWebScrapper
    Inherits System.Windows.Forms.Form

    Private Async Sub btnSkybetFootball_Click(sender As Object, e As EventArgs) Handles btnSkybetFootball.Click
        ' The prompt appears before any parsing, even when the pasted text yields no rows.
        Dim res = MessageBox.Show("Clear existing data before adding?", "DataGridView1", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        Dim lines As String() = tbxCopyFromPage.Text.Split(New String() {vbCrLf, vbCr, vbLf}, StringSplitOptions.None)
        Dim lTokens As New List(Of String)

        For Each line In lines
            lTokens.Add(line.Trim())
        Next

        ' The other button's columns, and the rows under them, give way to this market's.
        If Not DataGridView1.Columns.Contains("NoOdds") Then
            DataGridView1.Columns.Clear()
            DataGridView1.Columns.Add("League", "League")
            DataGridView1.Columns.Add("Match", "Match")
            DataGridView1.Columns.Add("YesOdds", "Yes Odds")
            DataGridView1.Columns.Add("NoOdds", "No Odds")
            DataGridView1.Columns.Add("DateTime", "Date Time")
        End If

        If res = DialogResult.Yes Then
            DataGridView1.Rows.Clear()
        End If

        ' ── Date/time patterns ────────────────────────────────────────────────────
        Dim today As Date = Date.Now.Date
        ' Accepts "9:30" or "19:45". Odds must be fractional, such as "5/2".
        Dim rxTime As Regex = New Regex("^\d{1,2}:\d{2}$")
        Dim rxOdds As Regex = New Regex("^\d+/\d+$")

        ' ── Step 1: identify header-row anchor positions ──────────────────────────
        '   A header row is detected where a non-blank token (the league name)
        '   is followed by "Yes", "No" and "Stats".  Every such position is
        '   collected so we know where each match block begins.
        '
        '   Header pattern:
        '     [0] League
        '     [1] "Yes"  ← confirms Yes/No pair-market
        '     [2] "No"
        '     [3] "Stats"
        ' ─────────────────────────────────────────────────────────────────────────

        Dim totalTokens As Integer = lTokens.Count

        ' Collect all header-opening indices for a quick look-up later
        Dim headerIndices As New List(Of Integer)
        ' The loop stops four short of the end so that i + 3 stays in range. Fewer than four
        ' tokens means no headers are found and no rows are added.
        For i As Integer = 0 To totalTokens - 4
            If lTokens(i) <> "" AndAlso
           lTokens(i + 1) = "Yes" AndAlso
           lTokens(i + 2) = "No" AndAlso
           lTokens(i + 3) = "Stats" Then
                headerIndices.Add(i)
            End If
        Next

        ' ── Step 2: for each header, walk the following match blocks ─────────────
        '   A match block starts at H+4 (where H is the header opening index)
        '   and ends at the next header opening index (or end of list).
        ' ─────────────────────────────────────────────────────────────────────────

        For gi As Integer = 0 To headerIndices.Count - 1

            ' League name is the first token of the header row.
            Dim sLeague As String = lTokens(headerIndices(gi))
            Dim matchBlockStart As Integer = headerIndices(gi) + 4    ' first potential match position
            ' The block stops at the next header so the next league's name is never read as a
            ' team.
            Dim matchBlockEnd As Integer = If(gi + 1 < headerIndices.Count,
                                          headerIndices(gi + 1),
                                          totalTokens)            ' exclusive end

            ' Collect all non-blank tokens in this block to make fixed-stride parsing easier.
            Dim blockTokens As New List(Of String)
            ' Blank lines are removed so they cannot break the fixed six-token stride.
            For bi As Integer = matchBlockStart To matchBlockEnd - 1
                If lTokens(bi) <> "" Then blockTokens.Add(lTokens(bi))
            Next

            ' Parse in groups of 6: [Home, Away, Date, Time, YesOdds, NoOdds]
            Dim bt As Integer = 0

            ' Six tokens must remain from bt onward. Any shorter group at the end of a block is
            ' dropped.
            While bt + 5 < blockTokens.Count

                Dim sHome As String = blockTokens(bt)
                Dim sAway As String = blockTokens(bt + 1)
                Dim sDate As String = blockTokens(bt + 2)
                Dim sTime As String = blockTokens(bt + 3)
                Dim sYesOdds As String = blockTokens(bt + 4)
                Dim sNoOdds As String = blockTokens(bt + 5)

                ' Validate this really is a match block row
                If rxTime.IsMatch(sTime) AndAlso
               rxOdds.IsMatch(sYesOdds) AndAlso
               rxOdds.IsMatch(sNoOdds) Then

                    ' ── Parse date/time
                    Dim rdt As Date
                    Select Case sDate.ToLower
                        Case "today" : rdt = today
                        Case "tomorrow" : rdt = today.AddDays(1)
                        Case Else
                            ' TryParse uses the current culture first. If it fails, the invariant
                            ' formats are tried, for example "Sat 14 Sep" or "14 Sep", which take
                            ' the current year. Text that neither accepts falls back to today.
                            If Not Date.TryParse(sDate, rdt) Then
                                If Not Date.TryParseExact(sDate, New String() {"ddd d MMM", "d MMM", "ddd dd MMM"},
                                                  CultureInfo.InvariantCulture,
                                                  DateTimeStyles.None, rdt) Then
                                    rdt = today
                                End If
                            End If
                    End Select
                    ' For example, "Tomorrow" with "19:45" gives tomorrow's date as yyyy-MM-dd
                    ' followed by " 19:45".
                    Dim sDateTime As String = rdt.ToString("yyyy-MM-dd") & " " & sTime

                    ' ── Write to DataGridView
                    DataGridView1.Rows.Add(New Object() {
                    sLeague,
                    sHome & " v " & sAway,
                    sYesOdds,
                    sNoOdds,
                    sDateTime
                })

                    ' A valid row consumes all six tokens. Otherwise the scan moves on by one
                    ' token to resynchronise.
                    bt += 6
                Else
                    ' Tokens at this position do not form a match row;
                    ' advance by one and keep scanning (handles malformed/partial rows).
                    bt += 1
                End If

            End While

        Next gi

        ' The pasted text is always cleared, even when no row was added.
        Me.tbxCopyFromPage.Clear()
    End Sub

    ' Skybet Handling for Coupon market TTS 2 Goals
    Private Async Sub btnSkybetFootballTTS2G_Click(sender As Object, e As EventArgs) Handles btnSkybetFootballTTS2G.Click

        Dim lines As String() = tbxCopyFromPage.Text.Split(New String() {vbCrLf, vbCr, vbLf}, StringSplitOptions.None)
        Dim lTokens As New List(Of String)

        For Each line In lines
            lTokens.Add(line.Trim())
        Next

        ' Detect which market this data belongs to before doing anything
        Dim blnMarketHome As Boolean = False
        Dim blnMarketAway As Boolean = False
        ' The scan stops at the first token that names either market, so exactly one of the two
        ' flags can be set.
        For Each tok In lTokens
            If tok.IndexOf("Home Team To Score 2+ Goals", StringComparison.OrdinalIgnoreCase) >= 0 Then
                blnMarketHome = True : Exit For
            End If
            If tok.IndexOf("Away Team To Score 2+ Goals", StringComparison.OrdinalIgnoreCase) >= 0 Then
                blnMarketAway = True : Exit For
            End If
        Next

        If Not blnMarketHome AndAlso Not blnMarketAway Then
            MessageBox.Show("Could not detect Home or Away market in pasted text.", "Unknown Market", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' The merge below reads the cells named "Match" and "AwayYes", so the other button's
        ' columns, and the rows under them, give way to this layout.
        If Not DataGridView1.Columns.Contains("AwayYes") Then
            DataGridView1.Columns.Clear()
            DataGridView1.Columns.Add("League", "League")
            DataGridView1.Columns.Add("Match", "Match")
            DataGridView1.Columns.Add("HomeYes", "Home Yes Odds")
            DataGridView1.Columns.Add("AwayYes", "Away Yes Odds")
            DataGridView1.Columns.Add("DateTime", "Date Time")
        End If

        ' Only the home paste offers to clear the grid. The away paste must merge into the rows
        ' the home paste left, so a home paste followed by an away paste is the order that fills
        ' both odds columns.
        If blnMarketHome Then
            Dim res = MessageBox.Show("Clear existing data before adding?", "DataGridView", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If res = DialogResult.Yes Then DataGridView1.Rows.Clear()
        End If

        ' Date/time patterns
        Dim today As Date = Date.Now.Date
        Dim rxTime As Regex = New Regex("^\d{1,2}:\d{2}$")
        Dim rxOdds As Regex = New Regex("^\d+/\d+$")

        Dim totalTokens As Integer = lTokens.Count
        Dim headerIdx As New List(Of Integer)

        For i As Integer = 0 To totalTokens - 4
            If lTokens(i) <> "" AndAlso
               lTokens(i + 1) = "Yes" AndAlso
               lTokens(i + 2) = "No" AndAlso
               lTokens(i + 3) = "Stats" Then
                headerIdx.Add(i)
            End If
        Next

        For gi As Integer = 0 To headerIdx.Count - 1

            Dim sLeague As String = lTokens(headerIdx(gi))
            Dim matchBlockStart As Integer = headerIdx(gi) + 4
            Dim matchBlockEnd As Integer = If(gi + 1 < headerIdx.Count,
                                              headerIdx(gi + 1),
                                              totalTokens)

            Dim blockTokens As New List(Of String)
            For bi As Integer = matchBlockStart To matchBlockEnd - 1
                If lTokens(bi) <> "" Then blockTokens.Add(lTokens(bi))
            Next

            Dim bt As Integer = 0

            While bt + 5 < blockTokens.Count

                Dim sHome As String = blockTokens(bt)
                Dim sAway As String = blockTokens(bt + 1)
                Dim sDate As String = blockTokens(bt + 2)
                Dim sTime As String = blockTokens(bt + 3)
                Dim sYesOdds As String = blockTokens(bt + 4)
                Dim sNoOdds As String = blockTokens(bt + 5)

                ' Validate this really is a match block row
                If rxTime.IsMatch(sTime) AndAlso
                   rxOdds.IsMatch(sYesOdds) AndAlso
                   rxOdds.IsMatch(sNoOdds) Then

                    Dim rdt As Date
                    Select Case sDate.ToLower
                        Case "today" : rdt = today
                        Case "tomorrow" : rdt = today.AddDays(1)
                        Case Else
                            If Not Date.TryParse(sDate, rdt) Then
                                If Not Date.TryParseExact(sDate, New String() {"ddd d MMM", "d MMM", "ddd dd MMM"},
                                                  CultureInfo.InvariantCulture,
                                                  DateTimeStyles.None, rdt) Then
                                    rdt = today
                                End If
                            End If
                    End Select
                    Dim sDateTime As String = rdt.ToString("yyyy-MM-dd") & " " & sTime
                    Dim sMatch As String = sHome & " v " & sAway

                    ' Home rows leave Away Yes Odds blank so a later away paste can fill it in.
                    If blnMarketHome Then
                        ' Home market: simple add
                        DataGridView1.Rows.Add(New Object() {
                            sLeague, sMatch, sYesOdds, "", sDateTime
                        })
                    Else
                        ' Match row from the home market then insert away odds
                        Dim blnMerged As Boolean = False

                        For Each targetRow As DataGridViewRow In DataGridView1.Rows

                            ' The grid's placeholder row for new entries has empty cells, so it is
                            ' skipped rather than compared.
                            If targetRow.IsNewRow Then Continue For

                            ' Rows are matched on the exact "Home v Away" text, so team names must
                            ' be spelled the same in both pastes. Only the first matching row is
                            ' updated.
                            If targetRow.Cells("Match").Value?.ToString() = sMatch Then

                                targetRow.Cells("AwayYes").Value = sYesOdds
                                blnMerged = True
                                Exit For
                            End If
                        Next

                        ' If nothing found then add new row
                        If Not blnMerged Then
                            ' An away match with no home row gets its own row with a blank Home
                            ' Yes Odds cell. A later home paste will not merge into it and adds a
                            ' second row.
                            DataGridView1.Rows.Add(New Object() {
                                sLeague, sMatch, "", sYesOdds, sDateTime
                            })
                        End If
                    End If

                    bt += 6
                Else
                    bt += 1
                End If

            End While

        Next gi

        Me.tbxCopyFromPage.Clear()

    End Sub

    Private Async Function NavigateToMarket(page As Microsoft.Playwright.IPage, marketText As String) As Task

        ' ++ RETRY LOOP ++

        Dim maxTries As Integer = 2
        ' Each retry starts again from the Accumulators tab.
        For i As Integer = 1 To maxTries
            Try

                ' Click Accumulators tab
                Dim accumulatorsTab As ILocator = page.Locator("button:has-text('Accumulators')")
                Await accumulatorsTab.First.WaitForAsync(New LocatorWaitForOptions() With {.Timeout = 10000})
                Await accumulatorsTab.First.ScrollIntoViewIfNeededAsync()
                Await accumulatorsTab.First.ClickAsync()

                ' The loop runs eleven times (0 to 10 inclusive), scrolling 300 px each time. That
                ' adds up to about 3300 px and 16.5 s before the link is looked for.
                For iCnt As Integer = 0 To 10
                    Await Task.Delay(1000)
                    Await page.Mouse.WheelAsync(0, 300)
                    Await Task.Delay(500)
                Next

                ' Always target the LINK, not the div inside it.
                Dim marketLink As ILocator = page.Locator(String.Format("a:has(div:has-text('{0}'))", marketText))
                Await marketLink.First.WaitForAsync(New LocatorWaitForOptions() With {.Timeout = 10000})
                Await marketLink.First.ScrollIntoViewIfNeededAsync()
                ' When several links match, the first one in the page is clicked.
                Await marketLink.First.ClickAsync()
                Await Task.Delay(4000)
                Exit For

            Catch ex As Exception
                ' A failure on the last attempt is shown in a message box and not rethrown. The
                ' function completes normally whether or not navigation worked.
                If i = maxTries Then
                    MessageBox.Show(String.Format("Failed to navigate to '{0}' after {1} attempts: {2}", marketText, maxTries, ex.Message))
                Else
                    Debug.WriteLine(String.Format("Attempt {0} to navigate to '{1}' failed, retrying...", i, marketText))
                End If
            End Try
        Next

        ' ++ RETRY LOOP ++
    End Function

End Class
