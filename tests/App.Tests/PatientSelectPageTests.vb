''' <summary>
''' The jobs of the surgery-entry patient-select page, run as a user runs them: a sign-in, then GETs and
''' postbacks against the site that run.sh serves on the sample data of db/sample.sql.
''' </summary>
Public Class PatientSelectPageTests
    Private Const PagePath As String = "/Theatre/THDirSurgeryEntryPatientSelect.aspx"
    Private ReadOnly Client As New HttpClient With {.BaseAddress = New Uri(Environment.GetEnvironmentVariable("SITE_URL"))}
    ''' <summary>
    ''' Today is formatted as day/month/year with a four-digit year, and the tests expect the page
    ''' to print and accept dates in that form; Days builds its dates the same way.
    ''' </summary>
    Private ReadOnly Today As String = Date.Today.ToString("dd/MM/yyyy")
    ''' <summary>
    ''' Url and Html always hold the last response, so each PostBack needs a Receive before it,
    ''' because it reads its inputs from Html and posts them to Url.
    ''' </summary>
    Private Url As String
    Private Html As String

    ''' <summary>signs in through the sign-in stand-in, which returns to the page at that query</summary>
    Private Sub Open(Optional ByVal Query As String = "")
        ' the query is escaped, so its & and = stay inside ReturnUrl and do not become parameters
        ' of Login.aspx; for example ?ReqFrom=Disbill&ptno=P004 travels whole to the page.
        Receive(Client.GetAsync("/Login.aspx?ReturnUrl=" & Uri.EscapeDataString(PagePath & Query)).Result)
        ' the sign-in form arrives through Receive, so this post goes to the login address;
        ' OpensOnlyAfterSignIn checks that the response then comes from PagePath.
        PostBack("txtHoCode", "HO1", "btnSignIn", "Sign in")
    End Sub

    ''' <summary>posts the form back as a browser does, with its fields and the given ones</summary>
    Private Sub PostBack(ByVal ParamArray Fields() As String)
        ' later inputs with the same name overwrite earlier ones; only input tags are read, so
        ' select and textarea values are not posted.
        Dim Form As New Dictionary(Of String, String)
        For Each Input As Match In Regex.Matches(Html, "<input\b[^>]*>")
            Dim Name As String = Attribute(Input.Value, "name")
            ' submit, button and image inputs are left out, as a browser leaves out unpressed
            ' buttons; any tag holding the text disabled anywhere is dropped as well, and an input
            ' with no type attribute is kept.
            If Name IsNot Nothing AndAlso Not {"submit", "button", "image"}.Contains(Attribute(Input.Value, "type")) AndAlso Not Input.Value.Contains("disabled") Then
                Form(Name) = If(Attribute(Input.Value, "value"), "")
            End If
        Next
        ' Fields are read as name and value pairs and override what was scraped; an odd count
        ' throws on the last pair.
        For i As Integer = 0 To Fields.Length - 1 Step 2
            Form(Fields(i)) = Fields(i + 1)
        Next
        Receive(Client.PostAsync(Url, New FormUrlEncodedContent(Form)).Result)
    End Sub

    Private Sub Receive(ByVal Response As HttpResponseMessage)
        ' with redirects followed, RequestMessage is the last request made, so Url becomes the
        ' page that answered, such as Login.aspx?ReturnUrl=... after an unsigned GET.
        Url = Response.RequestMessage.RequestUri.PathAndQuery
        Html = Response.Content.ReadAsStringAsync.Result
        ' the assertion comes after Html is stored and uses the body as its message, so a failing
        ' status shows the page's error text.
        Assert.True(Response.IsSuccessStatusCode, Html)
    End Sub

    Private Shared Function Attribute(ByVal Tag As String, ByVal Name As String) As String
        ' the name must follow whitespace, so name does not match inside data-name; only
        ' double-quoted values are read, only the first match counts, and HtmlDecode turns
        ' entities such as &#39; back into characters.
        Dim Found As Match = Regex.Match(Tag, "\s" & Name & "=""([^""]*)""")
        Return If(Found.Success, Net.WebUtility.HtmlDecode(Found.Groups(1).Value), Nothing)
    End Function

    ''' <summary>the values of the inputs with that name, or of that field in each row of the grid or list</summary>
    Private Function Values(ByVal Name As String) As String()
        ' each underscore in Name stands for a $-separated container segment, so
        ' grdPatients_hidPtNo becomes grdPatients\$\w+\$hidPtNo and matches
        ' grdPatients$ctl02$hidPtNo, grdPatients$ctl03$hidPtNo and so on in page order; a name
        ' without an underscore matches only itself.
        Dim Pattern As String = "<input\b[^>]*\sname=""" & Name.Replace("_", "\$\w+\$") & """[^>]*>"
        Return (From Input As Match In Regex.Matches(Html, Pattern) Select If(Attribute(Input.Value, "value"), "")).ToArray
    End Function

    Private Sub Search(ByVal ParamArray Fields() As String)
        ' the search fields come first, and __EVENTTARGET names btnSearch, so the server raises
        ' that control's event.
        PostBack(Fields.Concat({"__EVENTTARGET", "btnSearch"}).ToArray)
    End Sub

    ''' <summary>fills the first grid row and presses its Add button</summary>
    Private Sub Add(ByVal SurgeryDate As String, Optional ByVal Surgery As String = "S01", Optional ByVal Theatre As String = "T1", Optional ByVal Surgeon As String = "D01")
        ' display text goes in the visible boxes and the codes that the tests vary go in the
        ' hidden fields; posting imgEdit with the value Add acts as a press of that row's button.
        PostBack("grdPatients$ctl02$txtSurgery", "Appendectomy", "grdPatients$ctl02$hidSurgCode", Surgery,
                 "grdPatients$ctl02$txtTheatre", "Theatre One", "grdPatients$ctl02$hidTheatre", Theatre,
                 "grdPatients$ctl02$txtSurgeonNmae", "Dr. Grey", "grdPatients$ctl02$hidSurgeonCode", Surgeon,
                 "grdPatients$ctl02$txtDate", SurgeryDate, "grdPatients$ctl02$imgEdit", "Add")
    End Sub

    Private Function Days(ByVal Offset As Integer) As String
        ' Days(-3) gives the date three days before today, and Days(1) gives tomorrow.
        Return Date.Today.AddDays(Offset).ToString("dd/MM/yyyy")
    End Function

    <Fact>
    Public Sub OpensOnlyAfterSignIn()
        ' before any sign-in, the GET must end on the sign-in page with a return address.
        Receive(Client.GetAsync(PagePath).Result)
        Assert.StartsWith("/Login.aspx?ReturnUrl=", Url)
        Open()
        Assert.Equal(PagePath, Url)
        Assert.Contains("id=""txtSearchPatientID""", Html)
    End Sub

    <Fact>
    Public Sub SearchShowsThePatientInTheGrid()
        Open()
        ' the padded lower-case ID expects the page to trim and upper-case it, so the grid lists
        ' P002.
        Search("txtSearchPatientID", " p002 ")
        Assert.Equal({"P002"}, Values("grdPatients_hidPtNo"))
        ' one year is taken off until 1 July is reached; on 15 March 2030 this gives 2030 - 1975 -
        ' 1 = 54.
        Dim Age As Integer = Date.Today.Year - 1975 - If(Date.Today < New Date(Date.Today.Year, 7, 1), 1, 0)
        For Each Shown As String In {"Omar Outpatient", ">M<", ">" & Age & "<", "0501110002", "omar@example.com", "Omani"}
            Assert.Contains(Shown, Html)
        Next
    End Sub

    <Theory>
    <InlineData("txtSearchMobile", "0501110003", "P003")>
    <InlineData("txtSearchFullName", "ANNA", "P001")>
    <InlineData("txtSearchGender", "m", "P002,P004")>
    <InlineData("txtSearchDOB", "20/01/1960", "P004")>
    <InlineData("txtSearchEmail", "Nina@", "P003")>
    <InlineData("txtSearchNationality", "dan", "P004")>
    Public Sub SearchMatchesEachCriterion(ByVal Field As String, ByVal Value As String, ByVal Found As String)
        Open()
        Search(Field, Value)
        ' Found is a comma list in grid order; m for gender is expected to match both male
        ' patients.
        Assert.Equal(Found.Split(","c), Values("grdPatients_hidPtNo"))
    End Sub

    <Theory>
    <InlineData("", "", "Give atleast one criteria")>
    <InlineData("txtSearchDOB", "31/02/1990", "Invalid date format")>
    <InlineData("txtSearchFullName", "Nobody", "No patient found in given criteria")>
    Public Sub SearchWarns(ByVal Field As String, ByVal Value As String, ByVal Warning As String)
        Open()
        ' with Field empty, Search adds a field with an empty name and no criterion, which gives
        ' the first warning.
        Search(Field, Value)
        Assert.Contains("ShowError('Warning','" & Warning & "')", Html)
        Assert.Empty(Values("grdPatients_hidPtNo"))
    End Sub

    <Fact>
    Public Sub GridPagesAtTheHeightGiven()
        Open()
        ' the prefix 05011100 fits all four sample mobiles, and hidHeight 2 is expected to cut the
        ' grid to two rows per page.
        Search("txtSearchMobile", "05011100", "hidHeight", "2")
        Assert.Equal({"P001", "P002"}, Values("grdPatients_hidPtNo"))
        ' Page$2 is the grid's paging argument for the second page.
        PostBack("__EVENTTARGET", "grdPatients", "__EVENTARGUMENT", "Page$2")
        Assert.Equal({"P003", "P004"}, Values("grdPatients_hidPtNo"))
    End Sub

    <Fact>
    Public Sub ClearEmptiesTheSearch()
        Open()
        Search("txtSearchFullName", "Omar")
        PostBack("__EVENTTARGET", "btnClear")
        Assert.Equal({""}, Values("txtSearchFullName"))
        Assert.DoesNotContain("grdPatients", Html)
    End Sub

    <Fact>
    Public Sub AddTakesTheInPatientsAdmission()
        Open()
        Search("txtSearchPatientID", "P001")
        Add(Today)
        Assert.Contains("SwitchtoRequestEntryPage('P001','IP001','','S01','T1','','N','New','Anna O\u0027Neill','" & Today & "','D01','Dr. Grey')", Html)
    End Sub

    <Theory>
    <InlineData("", "T1", "D01", "Surgery cannot be blank")>
    <InlineData("S01", "", "D01", "Theatre cannot be blank")>
    <InlineData("S01", "T1", "", "Doctor cannot be blank")>
    Public Sub AddWarnsOnABlankField(ByVal Surgery As String, ByVal Theatre As String, ByVal Surgeon As String, ByVal Warning As String)
        Open()
        Search("txtSearchPatientID", "P001")
        Add(Today, Surgery, Theatre, Surgeon)
        Assert.Contains("ShowError('Warning','" & Warning & "')", Html)
        Assert.DoesNotContain("SwitchtoRequestEntryPage(", Html)
    End Sub

    <Theory>
    <InlineData("P001", "", "Surgery date cannot be blank", 0)>
    <InlineData("P001", "2026-01-01", "Invalid surgery date format", 0)>
    <InlineData("P001", "1", "Surgery date should be less than or equal to current date", 0)>
    <InlineData("P001", "-6", "Surgery date cannot be less than admitted date({0})", -5)>
    <InlineData("P002", "-4", "Surgery date cannot be less than visit date({0})", -3)>
    Public Sub AddWarnsOnTheSurgeryDate(ByVal PtNo As String, ByVal SurgeryDate As String, ByVal Warning As String, ByVal ShownDay As Integer)
        Dim Offset As Integer
        Open()
        Search("txtSearchPatientID", PtNo)
        ' numeric strings are offsets from today and other strings are posted as they stand, so
        ' "1" becomes tomorrow and "-6" becomes one day before an admission five days ago;
        ' ShownDay is the offset of the date that the warning names.
        Add(If(Integer.TryParse(SurgeryDate, Offset), Days(Offset), SurgeryDate))
        Assert.Contains("ShowError('Warning','" & String.Format(Warning, Days(ShownDay)) & "')", Html)
        Assert.DoesNotContain("SwitchtoRequestEntryPage(", Html)
    End Sub

    <Fact>
    Public Sub AddTakesTheLatestOutPatientVisit()
        Open()
        Search("txtSearchPatientID", "P002")
        Add(Today)
        Assert.Contains("SwitchtoRequestEntryPage('P002','','V0001','S01','T1',", Html)
    End Sub

    <Fact>
    Public Sub AddOpensANewVisitWhenThereIsNone()
        Open()
        Search("txtSearchPatientID", "P003")
        Add(Today)
        Dim Visit As New Data.DataTable
        ' the database at DB_CONNECTION is read directly, to prove the page inserted exactly one
        ' visit for P003.
        Using Adapter As New Npgsql.NpgsqlDataAdapter("SELECT VSC_SLNO, VSD_DATE, US_CODE, HO_CODE FROM OP_VISIT WHERE PT_NO = 'P003'", Environment.GetEnvironmentVariable("DB_CONNECTION"))
            Adapter.Fill(Visit)
        End Using
        Assert.Equal(1, Visit.Rows.Count)
        ' the visit must be dated today, with the doctor chosen in Add and the HO1 code used at
        ' sign-in.
        Assert.Equal({Date.Today, "D01", "HO1"}, {Visit.Rows(0)("VSD_DATE"), Visit.Rows(0)("US_CODE"), Visit.Rows(0)("HO_CODE")})
        Assert.Contains("SwitchtoRequestEntryPage('P003','','" & Visit.Rows(0)("VSC_SLNO").ToString & "','S01','T1',", Html)
    End Sub

    <Theory>
    <InlineData("?Type=Consolidate&ptno=P002&visitslno=V0009&visitdate=", "SwitchtoRequestEntryPage('P002','','V0009',")>
    <InlineData("?ReqFrom=Disbill&ptno=P004&ipno=IP002", "SwitchtoRequestEntryPage('P004','IP002','',")>
    <InlineData("?ReqFrom=IPBlEdit&ptno=P001&ipno=IP001", "SwitchtoRequestEntryPage('P001','IP001','',")>
    Public Sub EntryModesSearchThePatientAndTakeTheirVisit(ByVal Query As String, ByVal Switch As String)
        ' a query ending in = gets a visit date three days back, so in Consolidate mode a surgery
        ' today falls after the visit.
        Open(Query & If(Query.EndsWith("="), Days(-3), ""))
        Assert.Single(Values("grdPatients_hidPtNo"))
        Add(Today)
        Assert.Contains(Switch, Html)
    End Sub

    <Fact>
    Public Sub ConsolidateWarnsBeforeTheVisitDate()
        ' the visit is yesterday and the surgery two days ago, so the warning names yesterday's
        ' date.
        Open("?Type=Consolidate&ptno=P002&visitslno=V0001&visitdate=" & Days(-1))
        Add(Days(-2))
        Assert.Contains("ShowError('Warning','Surgery date cannot be less than visit date(" & Days(-1) & ")')", Html)
    End Sub

    <Fact>
    Public Sub BillEditListsThePatientsSurgeries()
        Open("?Type=BillEdit&Pt_No=P001")
        ' in this mode the patient's two entries are listed and the patient number box is
        ' disabled.
        Assert.Equal({"P001", "P001"}, Values("RptSurgeryEntryList_hidPtNo"))
        Assert.Matches("id=""txtPatientNo""[^>]*disabled", Html)
    End Sub

    <Fact>
    Public Sub ViewListsTodaysSurgeriesAndCancelGoesBack()
        Open()
        PostBack("__EVENTTARGET", "btnView")
        Assert.Equal({"P002", "P002", "P001"}, Values("RptSurgeryEntryList_hidPtNo"))
        ' the entries come in the same order as the patient numbers above, and only the first is
        ' flagged C.
        Assert.Equal({"C", "N", "N"}, Values("RptSurgeryEntryList_hidCancelled"))
        PostBack("__EVENTTARGET", "BtnCancel")
        Assert.DoesNotContain("RptSurgeryEntryList", Html)
        Assert.Contains("id=""txtSearchPatientID""", Html)
    End Sub

    <Theory>
    <InlineData("txtPatientNo", "p001", "P001 S01,P001 S02")>
    <InlineData("txtPatientName", "omar", "P002 S01,P002 S02")>
    <InlineData("txtSearchSurgery", "cholec", "P002 S02")>
    Public Sub SurgerySearchFilters(ByVal Field As String, ByVal Value As String, ByVal Entries As String)
        Open()
        PostBack("__EVENTTARGET", "btnView")
        ' txtDate is emptied for the name and number filters and set to today for the surgery
        ' filter, so each filter is tested alone or with today's date.
        PostBack("txtDate", If(Field = "txtSearchSurgery", Today, ""), Field, Value, "__EVENTTARGET", "btnSurgerySearch")
        ' Zip pairs each row's patient and surgery code, giving entries such as "P001 S01" in list
        ' order.
        Assert.Equal(Entries.Split(","c), Values("RptSurgeryEntryList_hidPtNo").Zip(Values("RptSurgeryEntryList_hidSrCode"), Function(PtNo, SrCode) PtNo & " " & SrCode))
    End Sub

    <Theory>
    <InlineData("31/02/2026", "Enter a valid date")>
    <InlineData("", "Enter any criteria")>
    Public Sub SurgerySearchWarns(ByVal SurgeryDate As String, ByVal Warning As String)
        Open()
        PostBack("__EVENTTARGET", "btnView")
        PostBack("txtDate", SurgeryDate, "__EVENTTARGET", "btnSurgerySearch")
        Assert.Contains("ShowError('Warning','" & Warning & "')", Html)
    End Sub

    <Fact>
    Public Sub ClearingTheSurgerySearchListsToday()
        Open()
        PostBack("__EVENTTARGET", "btnView")
        PostBack("txtDate", "", "txtPatientName", "anna", "__EVENTTARGET", "btnSurgerySearch")
        ' after a narrowed search, cancelling resets the date to today and lists all three of
        ' today's entries again.
        PostBack("__EVENTTARGET", "btnCancelSurgeryList")
        Assert.Equal({Today}, Values("txtDate"))
        Assert.Equal({"P002", "P002", "P001"}, Values("RptSurgeryEntryList_hidPtNo"))
    End Sub

    <Fact>
    Public Sub EditOpensTheListedEntry()
        Open()
        PostBack("__EVENTTARGET", "btnView")
        ' image buttons post their click coordinates as .x and .y, which is how a press is sent;
        ' ctl02 is the first listed row and ctl03 the second.
        PostBack("RptSurgeryEntryList$ctl02$btnEdit.x", "5", "RptSurgeryEntryList$ctl02$btnEdit.y", "5")
        Assert.Contains("SwitchtoRequestEntryPage('P002','','V0001','S02','T2','2','N','Edit','Omar Outpatient')", Html)
        PostBack("RptSurgeryEntryList$ctl03$btnEdit.x", "5", "RptSurgeryEntryList$ctl03$btnEdit.y", "5")
        Assert.Contains("SwitchtoRequestEntryPage('P001','IP001','','S01','T1','1','N','Edit','Anna O\u0027Neill')", Html)
    End Sub
End Class
