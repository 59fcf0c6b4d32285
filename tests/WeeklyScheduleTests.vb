''' <summary>DL_WEEKLYSCHEDULE: each session's seven days from the given date, with the bookings in its hours.</summary>
Public Class WeeklyScheduleTests
    Private ReadOnly web As New Site()

    <Fact>
    Public Sub WeekOfSessions_PutsEachBookingUnderItsSessionAndDay()
        ' Clears this month's bookings and the two test sessions so reruns start empty; the count
        ' of three at the end depends on this. The morning session runs 08:00 to 11:30 and the
        ' afternoon 13:00 to 16:30.
        Exec("DELETE FROM dialysis_booking WHERE dbd_bookfrmtime >= '2031-01-01' AND dbd_bookfrmtime < '2031-02-01'; " &
             "DELETE FROM dialysis_session WHERE dsc_code IN ('T1', 'T2'); " &
             "INSERT INTO dialysis_session VALUES ('T1', 'Test Morning', '2000-01-01 08:00', '2000-01-01 11:30'), " &
             "('T2', 'Test Afternoon', '2000-01-01 13:00', '2000-01-01 16:30')")
        Dim pt As String = Site.NewKey("P")
        AddPatient(pt, Site.NewKey("D"))
        ' Each booking probes a boundary: the first morning, an afternoon two days in, a time
        ' before any session, exactly the morning's end on the seventh day, and the eighth day.
        ' The first name is longer than the fifteen characters the page keeps.
        Dim names As New Dictionary(Of String, String) From {
            {"2031-01-06 08:30", "Bartholomew Alexander"}, {"2031-01-08 14:00", "Chen Li"}, {"2031-01-09 07:00", "Too Early"},
            {"2031-01-12 11:30", "Last Day"}, {"2031-01-13 08:30", "Next Week"}}
        For Each booking In names
            Dim other As String = Site.NewKey("P")
            Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES (@p, @n); INSERT INTO dialysis_booking VALUES (@p, NULL, 'HD-03', @t::timestamp)",
                 "p", other, "n", booking.Value, "t", booking.Key)
        Next

        Dim html As String = web.GetPage("Page=DL_WEEKLYSCHEDULE&date=06/01/2031")
        Assert.Contains("id=""imgbtnclose""", html)
        ' The footer carries today's date, so the expected text is built at run time in dd/MM/yyyy
        ' form.
        Assert.Contains("Printed on " & Date.Now.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " by Test Nurse", html)
        Dim days As New Dictionary(Of String, String())
        ' Each match is one session: its name plus its markup up to the next session block or the
        ' closing clear div. Splitting on the day border and skipping the text before the first
        ' border leaves one entry per day, Monday first.
        For Each session As Match In Regex.Matches(html, "<span class='SubSession'>(Test \w+)</span>(.*?)(?=<div style='width:100%; float:left|</div>\s*<div style=""clear)", RegexOptions.Singleline)
            days(session.Groups(1).Value) = Regex.Split(session.Groups(2).Value, "<Div class='LGBorder").Skip(1).ToArray()
        Next
        Assert.Equal(7, days("Test Morning").Length)
        Assert.Contains("<h3  style='background-color:rgb(228, 229, 223); padding: 5px;'>Monday</h3>", days("Test Morning")(0))
        Assert.Contains("12/01/2031", days("Test Afternoon")(6))
        Dim shown = Function(session As String, day As Integer) Regex.Matches(days(session)(day), "<strong>(.*?)</strong>").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray()
        Assert.Equal({"Bartholomew Ale"}, shown("Test Morning", 0))
        Assert.Contains("08:30 AM > HD-03", days("Test Morning")(0))
        Assert.Equal({"Chen Li"}, shown("Test Afternoon", 2))
        Assert.Equal({"Last Day"}, shown("Test Morning", 6))
        ' Only the three bookings that fall inside both a session's hours and the week appear
        ' anywhere.
        Assert.Equal(3, days.Values.Sum(Function(week) week.Sum(Function(day) Regex.Matches(day, "<strong>").Count)))
        Assert.DoesNotContain("Too Early", html)
        Assert.DoesNotContain("Next Week", html)
    End Sub

    <Fact>
    Public Sub BadDate_AnswersTheErrorScript()
        ' ON CONFLICT DO NOTHING lets this run whether or not T1 already exists. Since 31/02 is
        ' not a real date, the page must answer with the error script and no sessions.
        Exec("INSERT INTO dialysis_session VALUES ('T1', 'Test Morning', '2000-01-01 08:00', '2000-01-01 11:30') ON CONFLICT DO NOTHING")
        Dim html As String = web.GetPage("Page=DL_WEEKLYSCHEDULE&date=31/02/2031")
        Assert.Contains("ShowError('Error','Error on  Starting Date ');", html)
        Assert.DoesNotContain("SubSession", html)
    End Sub
End Class
