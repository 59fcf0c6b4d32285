''' <summary>DL_PRECORD and DL_HDINVTREATMENTS: a patient's sessions and lab results over a date range.</summary>
Public Class RecordTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own signed-in client and
    ''' fresh patient and visit keys. This keeps rows left by earlier tests in the shared database
    ''' out of its results.
    ''' </summary>
    Private ReadOnly web As New Site()
    Private ReadOnly pt As String = Site.NewKey("P")
    Private ReadOnly visitNo As String = Site.NewKey("V")

    ''' <summary>
    ''' Uses the same invariant dd/MM/yyyy text the page prints, so dates compare as plain strings.
    ''' </summary>
    Private Shared Function Day(ByVal daysAgo As Integer) As String
        Return Date.Today.AddDays(-daysAgo).ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The data rows of the report's table, each as its cells' text.</summary>
    Private Shared Function Rows(ByVal html As String, ByVal heading As String) As List(Of String())
        ' Cuts the HTML from the heading to the next </table> and reads each bare <tr> with its
        ' cells' trimmed inner text. The first row is dropped as the header, and a missing heading
        ' gives an empty list.
        Dim found As New List(Of String())
        Dim start As Integer = html.IndexOf(heading)
        If start < 0 Then Return found
        Dim table As String = html.Substring(start, html.IndexOf("</table>", start) - start)
        For Each row As Match In Regex.Matches(table, "<tr>(.*?)</tr>", RegexOptions.Singleline)
            found.Add(Regex.Matches(row.Groups(1).Value, "<td[^>]*>(.*?)</td>", RegexOptions.Singleline).Cast(Of Match)().Select(Function(c) c.Groups(1).Value.Trim()).ToArray())
        Next
        Return found.Skip(1).ToList()
    End Function

    Private Sub AddSessions()
        AddPatient(pt, Site.NewKey("D"))
        Exec("INSERT INTO access_type VALUES ('AVF', 'Arteriovenous fistula') ON CONFLICT DO NOTHING")
        ' Creates sessions 400, 100 and 10 days back. The first falls outside the default year,
        ' and only the newest uses visitNo. Each stores daysAgo as its reuse number and in its
        ' note, so the 10-day row shows 10 and "Session 10".
        For Each daysAgo As Integer In {400, 100, 10}
            Dim number As String = If(daysAgo = 10, visitNo, Site.NewKey("V"))
            AddVisit(pt, number, Date.Today.AddDays(-daysAgo).AddHours(8), ", dtc_desc, dvn_ldreuseno", ", 'High flux', " & daysAgo)
            Exec("INSERT INTO dialysis_plan (dv_slno, dpc_bathcond, dpc_acc_type, dpn_obprewgt, dpn_obsbp, dpn_obdbp, dpn_duration) " &
                 "SELECT dv_slno, 'B', 'AVF', 72.5, 140, 90, 4 FROM dialysis_visit WHERE visitno = @v; " &
                 "INSERT INTO hd_post_assessment (dv_slno, hpn_ldprewgt, hpn_ldsbp, hpn_lddbp, hpc_nursingnotes) " &
                 "SELECT dv_slno, 70.1, 130, 80, 'Session ' || @d FROM dialysis_visit WHERE visitno = @v", "v", number, "d", daysAgo.ToString())
        Next
    End Sub

    <Fact>
    Public Sub PatientRecords_FirstLoadListsTheLastYearsSessions()
        AddSessions()
        Dim html As String = web.GetPage("Page=DL_PRECORD&Pt_No=" & pt & "&VisitNo=" & visitNo)
        ' The default period appears in the two labels, running from a year back to today.
        Assert.Contains("<label id=""lblFrom"" style=""font-weight: bold; color: rgb(23, 133, 230);"">" & Day(365) & "</label>", html)
        Assert.Contains("<label id=""lblTo"" style=""font-weight: bold; color: rgb(23, 133, 230);"">" & Day(0) & "</label>", html)
        Dim sessions = Rows(html, "Dialysis Patient Record")
        Assert.Equal({Day(100), Day(10)}, sessions.Select(Function(r) r(0)).ToArray())
        ' Pressures appear as systolic-diastolic, so 140 and 90 become 140-90, and 130 and 80
        ' become 130-80.
        Assert.Equal({Day(10), "2", "High flux", "10", "B", "NIL", "Arteriovenous fistula", "72.5", "70.1", "140-90", "130-80", "NIL", "",
                      "4", "-", "-", "-", "-", "-", "-", "Session 10"}, sessions(1))
        Assert.Contains("datepick();", html)
    End Sub

    <Fact>
    Public Sub PatientRecords_SortPostBackWithANarrowerRangeListsOnlyThatRange()
        AddSessions()
        Dim query As String = "Page=DL_PRECORD&Pt_No=" & pt & "&VisitNo=" & visitNo
        ' The range from 30 to 10 days back leaves only the 10-day session. The reply is a partial
        ' update of UpdatePanel1 whose From label shows the new start.
        Dim delta As String = web.SortPostBack(web.GetPage(query), query, Day(30), Day(10))
        Assert.Contains("|updatePanel|UpdatePanel1|", delta)
        Assert.Equal({Day(10)}, Rows(delta, "Dialysis Patient Record").Select(Function(r) r(0)).ToArray())
        Assert.Contains(">" & Day(30) & "</label>", delta)
    End Sub

    <Fact>
    Public Sub PatientRecords_FromAfterToAnswersTheWarning()
        AddSessions()
        Dim query As String = "Page=DL_PRECORD&Pt_No=" & pt & "&VisitNo=" & visitNo
        ' A From of today and a To of 30 days back is reversed, so the reply carries the warning
        ' script instead of the date picker setup.
        Dim delta As String = web.SortPostBack(web.GetPage(query), query, Day(0), Day(30))
        Assert.Contains("ShowError('Warning','From Date Must Be Less Than To Date ');", delta)
        Assert.DoesNotContain("datepick();", delta)
    End Sub

    Private Sub AddResult(ByVal daysAgo As Integer, ByVal test As String, ByVal result As Object, ByVal text As String, ByVal units As String)
        Exec("INSERT INTO lab_result VALUES (@pt, @d, @t, @r, @x, 12, 16, @u)", "pt", pt, "d", Date.Today.AddDays(-daysAgo).AddHours(9),
             "t", test, "r", result, "x", text, "u", units)
    End Sub

    <Fact>
    Public Sub Investigations_ResultsLandInTheirDateColumnsAndOutOfRangeIsRed()
        AddPatient(pt, Site.NewKey("D"))
        AddVisit(pt, visitNo, Date.Today)
        ' Results 40 and 5 days back each get a date column, while the 500-day result falls
        ' outside the default year and is left out. With the 12 and 16 stored by AddResult, 9.456
        ' (shown as 9.46) and 16.5 are red while 13 is not; Urea's null upper value leaves 20
        ' uncoloured. Each result gets its own row, empty in the other date's column.
        AddResult(40, "Haemoglobin", 9.456D, Nothing, "g/dL")
        AddResult(40, "Hb repeat", 13D, Nothing, "g/dL")
        AddResult(5, "Haemoglobin", 16.5D, Nothing, "g/dL")
        AddResult(500, "Haemoglobin", 11D, Nothing, "g/dL")
        Exec("INSERT INTO lab_result VALUES (@pt, @d, 'Urea', 20, NULL, 12, NULL, 'mg/dL')", "pt", pt, "d", Date.Today.AddDays(-5).AddHours(9))
        Dim html As String = web.GetPage("Page=DL_HDINVTREATMENTS&Pt_No=" & pt & "&VisitNo=" & visitNo)
        Dim table = Rows(html, "Investigation and Treatment Summary")
        Assert.Contains("<tr> <td>Date</td> <td>" & Day(40) & "</td> <td>" & Day(5) & "</td> </tr>", Site.Flat(html))
        Assert.Equal({"Haemoglobin", "<span style='color:red'>9.46g/dL</span>", ""}, table(0))
        Assert.Equal({"Hb repeat", "13g/dL", ""}, table(1))
        Assert.Equal({"Haemoglobin", "", "<span style='color:red'>16.5g/dL</span>"}, table(2))
        Assert.Equal({"Urea", "", "20mg/dL"}, table(3))
        Assert.Equal(4, table.Count)
    End Sub

    <Fact>
    Public Sub Investigations_TextOnlyResultKeepsItsRowAligned()
        AddPatient(pt, Site.NewKey("D"))
        AddVisit(pt, visitNo, Date.Today)
        ' A result with only text and no units shows that text in its own date column and leaves
        ' the other column blank.
        AddResult(20, "HBsAg", Nothing, "Non reactive", Nothing)
        AddResult(3, "HBsAg", Nothing, "Reactive", Nothing)
        Dim table = Rows(web.GetPage("Page=DL_HDINVTREATMENTS&Pt_No=" & pt & "&VisitNo=" & visitNo), "Investigation and Treatment Summary")
        Assert.Equal({"HBsAg", "Non reactive", ""}, table(0))
        Assert.Equal({"HBsAg", "", "Reactive"}, table(1))
    End Sub
End Class
