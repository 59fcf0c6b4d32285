Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.IO
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core.Common
Imports Cylaza.Sysatro.PdfGenerator
Imports System.Text
Imports System.Web.Script
Imports System.Web.UI

Partial Public Class EMR_PrintPreview
    Inherits System.Web.UI.Page

    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager
    Protected WithEvents spTitle As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents imgbtnclose As Global.System.Web.UI.HtmlControls.HtmlImage
    Protected WithEvents divTools As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblFrom As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblTo As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents txtFrom As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtTo As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents divPeriod As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents divLabResult As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    ''' <summary>
    ''' hidFdte and hidTdte hold the period as dd/MM/yyyy text, and hidReportType holds the report
    ''' code. As hidden inputs they are posted back with the form, so values set on first load reach
    ''' later postbacks.
    ''' </summary>
    Protected WithEvents hidFdte As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidTdte As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidSortMode As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidReportType As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents btSort As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents PrintAreaDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents UpdatePanel1 As Global.System.Web.UI.UpdatePanel
    Protected WithEvents frmPrintPreview As Global.System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' Kept for the page's lifetime and used to fill hospital details into the summary template.
    ''' Page_Load, PatientDetails and LoadDialysisSummary create their own local GenFunction
    ''' instances.
    ''' </summary>
    Private _genFn As New GenFunction

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Reports are built only on the first request. Postbacks such as the sort request skip
        ' this block, so the values written to the hidden fields here are what a later postback
        ' sees.
        If Not Page.IsPostBack Then
            Dim oGenFunction As New GenFunction
            oGenFunction.CheckSession()

            ' Page selects the report. ToUpper makes the match case-insensitive, so
            ' page=dl_summary also matches. The query value must be present, or calling ToUpper on
            ' Nothing throws before anything is built.
            Dim PageName As String = Request("Page").ToUpper
            ' The summary has no period, so the date controls are hidden, and the close image is
            ' hidden too.
            If PageName = "DL_SUMMARY" Then
                divPeriod.Visible = False
                LoadDialysisSummary()
                hidReportType.Value = "DL_SUMMARY"
                imgbtnclose.Visible = False

            ElseIf PageName = "DL_PRECORD" Then
                ' The default period is the year up to today. Both ends use invariant dd/MM/yyyy,
                ' so the text does not depend on the server culture. For example, a today of the
                ' 15th of March gives a From of the 15th of March one year earlier.
                hidTdte.Value = DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                hidFdte.Value = DateTime.Today.AddYears(-1).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)

                divPeriod.Visible = True
                hidReportType.Value = "DL_PRECORD"

                LoadHDPatientRecords()
                imgbtnclose.Visible = False
            ElseIf PageName = "DL_HDINVTREATMENTS" Then
                hidTdte.Value = DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                hidFdte.Value = DateTime.Today.AddYears(-1).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)

                divPeriod.Visible = True
                hidReportType.Value = "DL_HDINVTREATMENTS"
                LoadPatientWiseHDInvestTreatments()
                imgbtnclose.Visible = False

            ElseIf PageName = "DL_WEEKLYSCHEDULE" Then
                ' This branch sets neither the hidden fields nor any control visibility, so they
                ' keep what the markup gives them. A Page value that matches no branch builds
                ' nothing.
                LoadWeeklyScheduleReport()

            End If


        End If

    End Sub
    ''' <summary>
    ''' Registers Script through the ScriptManager, which also reaches the browser during an
    ''' asynchronous UpdatePanel postback. The final True argument always adds the script tags;
    ''' addScriptTag instead wraps the code in a jQuery document-ready callback.
    ''' </summary>
    Private Sub RunScript(ByVal Script As String, Optional ByVal addScriptTag As Boolean = False)
        If addScriptTag Then
            Script = "$(document).ready(function() {   " & Script & "});"
        End If
        ' The key joins the time to the second with a random number, so two calls in one request
        ' get different keys. If a key had already been registered in the request, the later
        ' script would be dropped.
        ScriptManager.RegisterClientScriptBlock(Me, Me.GetType(), String.Concat(DateTime.Now.ToString("yyyyMMddHHmmss"), CStr(Rnd(1500))), Script, True)

    End Sub
#Region "Common Details On Print "
    ''' <summary>
    ''' Fills the patient, doctor and print tokens of the HTML template in _FileData, which is
    ''' changed in place through ByRef. The patient comes from the PT_NO query value and the doctor
    ''' from a DoCode criterion; FromPage "PR" prefers the doctor recorded on the visit's post
    ''' assessment. An exception is logged and leaves the later tokens unreplaced, and the function
    ''' returns True on every path.
    ''' </summary>
    Private Function PatientDetails(ByRef _FileData As String, Optional ByVal FromPage As String = "N") As Boolean
        Dim objPat As New PatientBLL
        Dim dtPat As New DataTable
        Dim objCriteria As New Criteria
        Dim PtDOb As String
        Dim oGenn As New GenFunction
        dtPat = objPat.GetPatientById(Request.Item("PT_NO"), "", "", "", "")
        Try
            ' A Nothing table also skips the doctor lookup, but the print date and form name below
            ' are still filled.
            If Not IsNothing(dtPat) Then
                If dtPat.Rows.Count > 0 Then
                    _FileData = _FileData.Replace("[CurDate]", Today.Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                    _FileData = _FileData.Replace("[PatientID]", Server.HtmlEncode(CStr(dtPat.Rows(0).Item("PT_NO"))))
                    ' ProperCase capitalises each word, so "ab cd" or "AB CD" becomes "Ab Cd", and
                    ' the result is then HTML-encoded.
                    _FileData = _FileData.Replace("[PatientName]", Server.HtmlEncode(StrConv(dtPat.Rows(0).Item("PTC_PTNAME"), VbStrConv.ProperCase)))
                    ' And evaluates both checks. When both lines are present they are joined by a
                    ' bare comma, so "House 12" and "Park Road" give "House 12,Park Road". When
                    ' either is null, it becomes an empty string through ToString and the other
                    ' line is used alone.
                    If Not IsDBNull(dtPat.Rows(0).Item("PTC_LOADD1")) And _
                            Not IsDBNull(dtPat.Rows(0).Item("PTC_LOADD2")) Then
                        _FileData = _FileData.Replace("[Address1]", Server.HtmlEncode(dtPat.Rows(0).Item("PTC_LOADD1").ToString & _
                            "," & dtPat.Rows(0).Item("PTC_LOADD2").ToString))
                    Else
                        _FileData = _FileData.Replace("[Address1]", Server.HtmlEncode(dtPat.Rows(0).Item("PTC_LOADD1").ToString & _
dtPat.Rows(0).Item("PTC_LOADD2").ToString))
                    End If

                    ' Lines three and four follow the same joining rule as the first pair.
                    If Not IsDBNull(dtPat.Rows(0).Item("PTC_LOADD3")) And _
                         Not IsDBNull(dtPat.Rows(0).Item("PTC_LOADD4")) Then
                        _FileData = _FileData.Replace("[Address2]", Server.HtmlEncode(dtPat.Rows(0).Item("PTC_LOADD3").ToString & _
                            "," & dtPat.Rows(0).Item("PTC_LOADD4").ToString))
                    Else
                        _FileData = _FileData.Replace("[Address2]", Server.HtmlEncode(dtPat.Rows(0).Item("PTC_LOADD3").ToString & _
                                          dtPat.Rows(0).Item("PTC_LOADD4").ToString))
                    End If

                    _FileData = _FileData.Replace("[Sex]", GetGender(dtPat.Rows(0).Item("PTC_SEX")))
                    _FileData = _FileData.Replace("[Age]", Server.HtmlEncode(dtPat.Rows(0).Item("PtAge").ToString))
                    ' A null birth date becomes an empty string instead of a formatted date.
                    If IsDBNull(dtPat.Rows(0).Item("PTD_DOB")) Then
                        PtDOb = ""
                    Else
                        PtDOb = CDate(dtPat.Rows(0).Item("PTD_DOB")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                    End If

                    _FileData = _FileData.Replace("[DOB]", PtDOb)
                    _FileData = _FileData.Replace("[Email]", Server.HtmlEncode(dtPat.Rows(0).Item("PTC_EMAIL").ToString))
                    _FileData = _FileData.Replace("[Mobile]", Server.HtmlEncode(dtPat.Rows(0).Item("PTC_MOBILE").ToString))
                    ' IIf maps a null blood group to an empty string. [Home] below takes only the
                    ' first address line.
                    _FileData = _FileData.Replace("[BloodGroup]", Server.HtmlEncode("" & IIf(Not IsDBNull(dtPat.Rows(0).Item("BLOODGROUP")), dtPat.Rows(0).Item("BLOODGROUP"), "") & ""))
                    _FileData = _FileData.Replace("[Home]", Server.HtmlEncode("" & IIf(Not IsDBNull(dtPat.Rows(0).Item("PTC_LOADD1")), dtPat.Rows(0).Item("PTC_LOADD1"), "") & ""))


                Else
                    ' With no matching patient, every patient token is blanked. [Sex] becomes two
                    ' empty checkboxes so the form can be filled by hand.
                    _FileData = _FileData.Replace("[PatientID]", "")
                    _FileData = _FileData.Replace("[PatientName]", "")
                    _FileData = _FileData.Replace("[Address1]", "")
                    _FileData = _FileData.Replace("[Address2]", "")

                    _FileData = _FileData.Replace("[Sex]", "Male <input  type='checkbox' />  Female <input  type='checkbox' />   ")
                    _FileData = _FileData.Replace("[Age]", "")
                    _FileData = _FileData.Replace("[DOB]", "")
                    _FileData = _FileData.Replace("[Email]", "")
                    _FileData = _FileData.Replace("[Mobile]", "")
                    _FileData = _FileData.Replace("[BloodGroup]", "")
                    _FileData = _FileData.Replace("[Home]", "")
                End If



                Dim objDocDet As New DoctorDto
                Dim objDocBll As New DoctorBLL
                ' For "PR", the doctor is the DO_CODE on the post assessment of the VisitNo visit.
                ' If that visit has no assessment row, or its DO_CODE is null, the DoCode query
                ' value is used, as for every other FromPage.
                If FromPage = "PR" Then
                    Dim dtPostAssessment As New DataTable
                    dtPostAssessment = (New DialysisBLL).GetHDPostAssessmentDT(Request.Item("VisitNo"))
                    If dtPostAssessment.Rows.Count > 0 Then
                        If Not IsDBNull(dtPostAssessment.Rows(0).Item("DO_CODE")) Then
                            objCriteria.Add("DoCode", "=", dtPostAssessment.Rows(0).Item("DO_CODE"), "")

                        Else
                            objCriteria.Add("DoCode", "=", Request.Item("DoCode"), "")
                        End If
                    Else
                        objCriteria.Add("DoCode", "=", Request.Item("DoCode"), "")
                    End If
                Else
                    objCriteria.Add("DoCode", "=", Request.Item("DoCode"), "")
                End If
                ' Takes the first doctor returned. An empty result throws here and goes to the
                ' Catch, leaving the doctor tokens, print date and form name unfilled.
                objDocDet = objDocBll.Retrieve(objCriteria)(0)
                _FileData = _FileData.Replace("[DoctorName]", Server.HtmlEncode(objDocDet.DocName.ToString))
                _FileData = _FileData.Replace("[DocQualification]", Server.HtmlEncode(objDocDet.DocQualification.ToString))
                _FileData = _FileData.Replace("[Speciality]", Server.HtmlEncode(objDocDet.Speciality.ToString))

            End If
            ' The print date is day/month/year followed by a 12-hour clock with AM or PM,
            ' independent of the server culture.
            _FileData = _FileData.Replace("[PrintDate]", System.DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
            ' The form name is the same fixed text whatever the caller or FromPage.
            _FileData = _FileData.Replace("[FormName]", "Patient Feed Back Form")
        Catch ex As Exception
            oGenn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                    System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
        Return True
    End Function


#End Region

#Region "Dialysis Summary Page"


    ''' <summary>
    ''' Builds the dialysis summary from the html\HDSummary.html template. The text is read and
    ''' HTML-decoded, hospital and patient tokens are filled, and then each section helper works on
    ''' the same string in turn. The Type query value picks the output: SV writes the raw HTML into
    ''' the response and hides the tools, SP sends a PDF, and anything else shows the HTML inside
    ''' PrintAreaDiv. A failure is logged instead of shown.
    ''' </summary>
    Private Sub LoadDialysisSummary()

        Dim FileData As String = ""
        Dim objGenn As New GenFunction

        Try


            Dim filepath As String
            Dim myfile As System.IO.StreamReader
            Dim fi As FileInfo
            ' MapPath("~") gives the application root on disk; the template sits in its html
            ' folder.
            filepath = Server.MapPath("~") & "\html\"


            fi = New FileInfo(filepath & "HDSummary.html")
            myfile = fi.OpenText()
            ' Decoding turns entities in the template back into characters before any token is
            ' replaced.
            FileData = Server.HtmlDecode(myfile.ReadToEnd())
            myfile.Close()
            _genFn.HospitalInformation(FileData, "")
            PatientDetails(FileData)

            HdSummaryPrescription(FileData)
            HdSummaryComorbidities(FileData)
            previousDialInfoAndSubjective(FileData)
            HdSummaryPlan(FileData)
            HdSummaryMedication(FileData)
            HdSummaryFlowSheetReading(FileData)
            HdSummaryPostAssessmentReading(FileData)
            HdSummaryVaccination(FileData)
            HdSummaryDialyserUsage(FileData)

            ' The summary puts nothing in these two tokens, so they are cleared to keep the
            ' bracketed names out of the output.
            FileData = FileData.Replace("[HDPatientRecord]", "")
            FileData = FileData.Replace("[HDInvestigations]", "")

            ' [DisValue] becomes "SV" only in this mode. Response.Write during load places the
            ' HTML ahead of the page's own rendered markup.
            If Request("Type") = "SV" Then
                FileData = FileData.Replace("[DisValue]", "SV")
                Response.Write(FileData)
                divTools.Visible = False
            ElseIf Request("Type") = "SP" Then
                FileData = FileData.Replace("[DisValue]", "")
                ' GeneratePdfDocument(True) sends the PDF as the whole response, completes the
                ' request and returns an empty string, so the Write adds nothing. On failure
                ' nothing is sent and ErrorString is set.
                Dim pdfGenerator As New PDFGenerator
                pdfGenerator.SourceHtmlString = FileData
                Dim filename As String = "Dialysis_" + DateTime.Now.ToString("dd_MM_yy_HH_mm_ss") + ".pdf"
                Response.ContentType = "application/pdf"
                Response.AddHeader("content-disposition", "inline;filename=" + filename)
                Response.Write(pdfGenerator.GeneratePdfDocument(True))
                ' A failed conversion is logged twice, once with the error text and once with the
                ' full HTML that was converted.
                If pdfGenerator.ErrorString <> "" Then
                    objGenn.AddToLogFile("LoadDialysisSummary ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & pdfGenerator.ErrorString, Nothing, "", "")
                    objGenn.AddToLogFile("LoadDialysisSummary ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Html Content: " & FileData, Nothing, "", "")
                End If
                pdfGenerator.DebugMode = False
            Else

                ' Default output: the filled HTML becomes the inner HTML of PrintAreaDiv and is
                ' rendered with the page.
                FileData = FileData.Replace("[DisValue]", "")
                PrintAreaDiv.InnerHtml = FileData
            End If
        Catch ex As Exception
            FileData = FileData.Replace("[HDPatientRecord]", "")
            FileData = FileData.Replace("[HDInvestigations]", "")

            ' Logs the method name, the message and the raw URL. The partly filled HTML is not
            ' shown.
            objGenn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
            System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub
#End Region


End Class
