Imports System.Net
Imports System.Net.Http
Imports Npgsql

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The running site (scripts/start.sh), signed in as the test user.</summary>
Public Class Site
    ''' <summary>
    ''' Fixed address of the locally started site; the page under test lives under /Dialysis.
    ''' </summary>
    Public Const Root As String = "http://127.0.0.1:8080"
    Public Const PageUrl As String = Root & "/Dialysis/PrintPreview.aspx"
    Public ReadOnly Client As HttpClient

    Public Sub New(Optional ByVal signIn As Boolean = True)
        ' The cookie container keeps the session cookie from sign-in for later requests. Redirects
        ' are not followed, so the sign-in reply is not chased to its target.
        Client = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer, .AllowAutoRedirect = False})
        If signIn Then
            ' ON CONFLICT DO NOTHING lets every Site instance run these inserts against the same
            ' database.
            Db.Exec("INSERT INTO users VALUES ('TNURSE', 'Test Nurse') ON CONFLICT DO NOTHING; " &
                    "INSERT INTO hospital VALUES ('H1', 'City Kidney Hospital', 'MG Road', '0484 200200', 'care@example.org') ON CONFLICT DO NOTHING")
            ' Signing in stores TNURSE in the session; the response is disposed unread.
            Client.GetAsync(Root & "/SignIn.aspx?UserCode=TNURSE&ReturnUrl=/").Result.Dispose()
        End If
    End Sub

    Public Function GetPage(ByVal query As String) As String
        ' GetStringAsync throws on a non-success status, so a redirect away from the page fails
        ' the test instead of returning HTML.
        Return Client.GetStringAsync(PageUrl & "?" & query).Result
    End Function

    ''' <summary>Applies a new range the way the page's script does: an async postback of btSort.</summary>
    Public Function SortPostBack(ByVal html As String, ByVal query As String, ByVal fromDate As String, ByVal toDate As String) As String
        ' Copies every input's name and value from the page, decoding entities, so view state and
        ' validation fields post back as rendered. Only double-quoted attributes are matched.
        Dim fields As New Dictionary(Of String, String)
        For Each input As Match In Regex.Matches(html, "<input [^>]*>")
            Dim name As Match = Regex.Match(input.Value, "name=""([^""]*)""")
            Dim value As Match = Regex.Match(input.Value, "value=""([^""]*)""")
            If name.Success Then fields(name.Groups(1).Value) = If(value.Success, WebUtility.HtmlDecode(value.Groups(1).Value), "")
        Next
        fields("hidFdte") = fromDate : fields("txtFrom") = fromDate
        fields("hidTdte") = toDate : fields("txtTo") = toDate
        ' These fields mimic the ASP.NET AJAX client. The ScriptManager field names the panel and
        ' the control, __EVENTTARGET raises btSort, and btSort itself is then removed from the
        ' posted fields.
        fields("ScriptManager1") = "UpdatePanel1|btSort"
        fields("__EVENTTARGET") = "btSort"
        fields("__ASYNCPOST") = "true"
        fields.Remove("btSort")
        Dim request As New HttpRequestMessage(HttpMethod.Post, PageUrl & "?" & query) With {.Content = New FormUrlEncodedContent(fields)}
        ' This header asks for the partial-rendering reply, a pipe-delimited delta, instead of a
        ' whole page.
        request.Headers.Add("X-MicrosoftAjax", "Delta=true")
        Return Client.SendAsync(request).Result.Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>The HTML with each run of white space made one blank.</summary>
    Public Shared Function Flat(ByVal html As String) As String
        Return Regex.Replace(html, "\s+", " ")
    End Function

    Public Shared Function NewKey(ByVal prefix As String) As String
        ' Joins the prefix with the first eight hex digits of a new GUID, so "P" gives a
        ' nine-character key.
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function
End Class

''' <summary>Test data goes straight into the site's database.</summary>
Public Module Db
    Public Const Connection As String = "Host=127.0.0.1;Port=55432;Database=dialysis;Username=emr;Password=emr"

    ''' <summary>Runs the SQL with named values given as name, value pairs; returns the first value it selects.</summary>
    Public Function Exec(ByVal sql As String, ByVal ParamArray pairs As Object()) As Object
        Using connection As New NpgsqlConnection(Db.Connection)
            connection.Open()
            Using command As New NpgsqlCommand(sql, connection)
                ' Pairs are read two at a time, name then value, and Nothing is sent as DBNull.
                ' ExecuteScalar returns the first column of the first row, so several statements
                ' can share one call.
                For i As Integer = 0 To pairs.Length - 2 Step 2
                    command.Parameters.AddWithValue(CStr(pairs(i)), If(pairs(i + 1), DBNull.Value))
                Next
                Return command.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>A patient and a doctor, with the given keys.</summary>
    Public Sub AddPatient(ByVal pt As String, ByVal doc As String)
        ' The patient and doctor inserts have no conflict clause, so each call needs keys not used
        ' before, such as ones from NewKey.
        Exec("INSERT INTO users VALUES ('TNURSE', 'Test Nurse') ON CONFLICT DO NOTHING; " &
             "INSERT INTO patient VALUES (@pt, 'asha menon', 'House 12', 'Park Road', 'Kochi', 'Kerala', 'F', '1970-05-01', 'asha@example.org', '9800000000', 'O+'); " &
             "INSERT INTO doctor VALUES (@doc, 'Dr Ravi Kumar', 'MD DM', 'Nephrology')", "pt", pt, "doc", doc)
    End Sub

    ''' <summary>A session of the patient on the given day; returns its dv_slno.</summary>
    Public Function AddVisit(ByVal pt As String, ByVal visitNo As String, ByVal day As Date, Optional ByVal columns As String = "", Optional ByVal values As String = "") As Integer
        ' columns and values are pasted into the SQL as text and must each start with a comma, for
        ' example ", dtc_desc" with ", 'High flux'". RETURNING gives the new dv_slno.
        Return CInt(Exec("INSERT INTO dialysis_visit (visitno, pt_no, dvd_date" & columns & ") VALUES (@v, @pt, @d" & values & ") RETURNING dv_slno",
                         "v", visitNo, "pt", pt, "d", day))
    End Function
End Module
