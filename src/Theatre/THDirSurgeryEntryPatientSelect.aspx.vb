Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Data
Imports System.Web

''' <summary>
''' Surgery entry patient selection. The upper part searches patients and lets the user pick
''' surgery, theatre, surgeon and date on a grid row before handing over to SwitchtoRequestEntryPage
''' on the client. The lower part lists existing surgery entries to open for editing. Query string
''' values (Type, ReqFrom, ptno, ipno, visitdate, visitslno, Pt_No) decide how the page opens and
''' which visit a new surgery attaches to.
''' </summary>
Public Class Theatre_THSurgeryPatientSelect
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Controls from the page markup. Each field refers to the server control with the same ID.
    ''' </summary>
    Protected WithEvents divPatientTitle As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents ScriptManager2 As Global.System.Web.UI.ScriptManager
    Protected WithEvents txtSearchPatientID As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtSearchMobile As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtSearchFullName As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtSearchGender As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtSearchDOB As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtSearchEmail As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtSearchNationality As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents btnSearch As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents btnClear As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents UpdatePanel1 As Global.System.Web.UI.UpdatePanel
    Protected WithEvents AppSearchs As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents divLoadMessage As Global.System.Web.UI.UpdateProgress
    ''' <summary>
    ''' When this holds a number above 1, SearchPatient uses it as the patient grid page size.
    ''' </summary>
    Protected WithEvents hidHeight As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents grdPatients As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents SearchListDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents UpdatePanel2 As Global.System.Web.UI.UpdatePanel
    Protected WithEvents SummaryDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents UpdateProgress1 As Global.System.Web.UI.UpdateProgress
    Protected WithEvents txtDate As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtPatientNo As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtPatientName As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtSearchSurgery As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents btnSurgerySearch As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnCancelSurgeryList As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents RptSurgeryEntryList As Global.System.Web.UI.WebControls.Repeater
    Protected WithEvents UpdatePanel4 As Global.System.Web.UI.UpdatePanel
    Protected WithEvents DivSurgeryList As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents btnView As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents BtnCancel As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents BtnClose As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnConsolclose As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btncloseWindow As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents PatientSelect As Global.System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' Used only inside the Catch blocks, for logging and for the generic error popup.
    ''' </summary>
    Dim _GenFunction As New GenFunction

    Protected Shadows ReadOnly Property Profile() As Global.System.Web.Profile.DefaultProfile
        Get
            ' CType throws if Context.Profile is not a DefaultProfile.
            Return CType(Context.Profile, Global.System.Web.Profile.DefaultProfile)
        End Get
    End Property

    Protected Shadows ReadOnly Property ApplicationInstance() As Global.ASP.global_asax
        Get
            ' Typed access to the running application object. The cast throws if that object is
            ' not global_asax.
            Return CType(Context.ApplicationInstance, Global.ASP.global_asax)
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim GenFun As New GenFunction
        ' Runs on every request, postbacks included. A visitor without HoCode is sent to
        ' Login.aspx, and Response.Redirect ends the request there.
        GenFun.CheckSession()
        ' Only the first load reads the query string. Postbacks keep the state already on the
        ' page.
        If Not IsPostBack Then
            Try
                ' Request("Type") looks in the query string, form, cookies and server variables.
                ' Without a Type, ReqFrom decides.
                If Not IsNothing(Request("Type")) Then
                    ' Consolidate fills the patient number from ptno, runs the search at once and
                    ' focuses the first row's surgery box.
                    If Request("Type") = "Consolidate" Then
                        txtSearchPatientID.Value = Request("ptno").ToString
                        SearchPatient()
                        GenFun.RunScript(Me, "$('#grdPatients_txtSurgery_0').focus();", True)
                    ElseIf Request("Type") = "BillEdit" Then
                        ' BillEdit opens the surgery list and hides the title and close button. It
                        ' then searches only for the Pt_No patient, with the date cleared and
                        ' every filter locked.
                        btnView_ServerClick(sender, e)
                        GenFun.RunScript(Me, "$('.TitleDisplay').css('display', 'none');$('#DivRightCloseButton').css('display', 'none');", False)
                        txtPatientNo.Value = Request("Pt_No")
                        ' btnView filled in today's date. Clearing it makes the next search cover
                        ' all dates for the patient.
                        txtDate.Value = ""
                        txtPatientNo.Disabled = True
                        txtDate.Disabled = True
                        txtSearchSurgery.Disabled = True
                        txtPatientName.Disabled = True
                        ' Runs the search again now that the patient number is set. The run inside
                        ' btnView used today's date and no patient.
                        btnSurgerySearch_ServerClick(sender, e)
                        GenFun.RunScript(Me, "$('#grdPatients_txtSurgery_0').focus();", True)
                    End If
                ElseIf Request("ReqFrom") = "Disbill" Or Request("ReqFrom") = "IPBlEdit" Then
                    txtSearchPatientID.Value = Request("ptno").ToString
                    SearchPatient()
                    GenFun.RunScript(Me, "$('#grdPatients_txtSurgery_0').focus();", True)
                End If
                ' Comes after the branches, so it is also hidden in the BillEdit case, where
                ' btnView had just shown it.
                BtnCancel.Visible = False
            Catch ex As Exception
                ' The error is logged with the method name and URL, while the user sees only a
                ' generic message.
                _GenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
            & " Exception Path : " & HttpContext.Current.Request.RawUrl _
            , ex, "", "")
                _GenFunction.RunScript(Me, "ShowError('Error','Something went wrong');", True)
            End Try
        End If
    End Sub

#Region "Patient Normal search"

    Protected Sub btnSearch_ServerClick(sender As Object, e As System.EventArgs) Handles btnSearch.ServerClick
        ' Clears any earlier message before the new search.
        ShowMessage("")
        SearchPatient()
    End Sub

    ''' <summary>
    ''' use to change page index
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub grdPatients_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles grdPatients.PageIndexChanging
        ' Sets the new page and runs the whole query again with whatever the search boxes hold
        ' now. No result is kept between requests.
        grdPatients.PageIndex = e.NewPageIndex
        SearchPatient()
    End Sub
    ''' <summary>
    ''' use to select a item from patient grid
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub grdPatients_RowCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles grdPatients.RowCommand
        ' On SelectItem, the row whose index is in CommandArgument is checked field by field. The
        ' visit or admission for the surgery is then found or created, and the chosen values go to
        ' SwitchtoRequestEntryPage. Each check stops at the first failure, shows a warning and
        ' focuses the box concerned.
        Try
            If e.CommandName = "SelectItem" Then
                Dim GenFun As New GenFunction
                Dim sIsReg As String = ""
                Dim SurgeryCode, TheatreCode, Mode, SNewVisit, ptname, PtSurgeondesc, PtSurgeoncode As String
                ' Typed text alone is not enough: the hidden code beside the box must also be
                ' filled, so a name that was typed but never picked is rejected.
                If CType(grdPatients.Rows(e.CommandArgument).FindControl("txtSurgery"), System.Web.UI.HtmlControls.HtmlInputText).Value.Trim.Length <= 0 Or CType(grdPatients.Rows(e.CommandArgument).FindControl("hidSurgCode"), System.Web.UI.HtmlControls.HtmlInputHidden).Value.Trim.Length <= 0 Then
                    GenFun.RunScript(Me, "ShowError('Warning','Surgery cannot be blank');", True)
                    CType(grdPatients.Rows(e.CommandArgument).FindControl("txtSurgery"), System.Web.UI.HtmlControls.HtmlInputText).Focus()
                    Exit Sub
                End If

                ' Theatre is checked the same way: the text and its hidden code must both be
                ' non-blank.
                If CType(grdPatients.Rows(e.CommandArgument).FindControl("txtTheatre"), System.Web.UI.HtmlControls.HtmlInputText).Value.Trim.Length <= 0 Or CType(grdPatients.Rows(e.CommandArgument).FindControl("hidTheatre"), System.Web.UI.HtmlControls.HtmlInputHidden).Value.Trim.Length <= 0 Then
                    GenFun.RunScript(Me, "ShowError('Warning','Theatre cannot be blank');", True)
                    CType(grdPatients.Rows(e.CommandArgument).FindControl("txtTheatre"), System.Web.UI.HtmlControls.HtmlInputText).Focus()
                    Exit Sub
                End If
                ' The surgeon's text box and hidden code must both be non-blank too.
                If CType(grdPatients.Rows(e.CommandArgument).FindControl("txtSurgeonNmae"), System.Web.UI.HtmlControls.HtmlInputText).Value.Trim.Length <= 0 Or CType(grdPatients.Rows(e.CommandArgument).FindControl("hidSurgeonCode"), System.Web.UI.HtmlControls.HtmlInputHidden).Value.Trim.Length <= 0 Then
                    GenFun.RunScript(Me, "ShowError('Warning','Doctor cannot be blank');", True)
                    CType(grdPatients.Rows(e.CommandArgument).FindControl("txtSurgeonNmae"), System.Web.UI.HtmlControls.HtmlInputText).Focus()
                    Exit Sub
                End If
                Dim sdate As Date = Nothing
                If CType(grdPatients.Rows(e.CommandArgument).FindControl("txtDate"), System.Web.UI.HtmlControls.HtmlInputText).Value.Trim.Length <= 0 Then
                    GenFun.RunScript(Me, "ShowError('Warning','Surgery date cannot be blank');", True)
                    CType(grdPatients.Rows(e.CommandArgument).FindControl("txtDate"), System.Web.UI.HtmlControls.HtmlInputText).Focus()
                    Exit Sub
                Else

                    ' The date must be in dd/MM/yyyy form: "05/03/2024" is accepted and "5/3/2024"
                    ' is rejected as a bad format.
                    If Not GenFun.ConvertToDate(CType(grdPatients.Rows(e.CommandArgument).FindControl("txtDate"), System.Web.UI.HtmlControls.HtmlInputText).Value.Trim, sdate, "dd/MM/yyyy") Then
                        GenFun.RunScript(Me, "ShowError('Warning','Invalid surgery date format');", True)
                        CType(grdPatients.Rows(e.CommandArgument).FindControl("txtDate"), System.Web.UI.HtmlControls.HtmlInputText).Focus()
                        Exit Sub
                    ElseIf sdate > Date.Now.Date Then
                        GenFun.RunScript(Me, "ShowError('Warning','Surgery date should be less than or equal to current date');", True)
                        CType(grdPatients.Rows(e.CommandArgument).FindControl("txtDate"), System.Web.UI.HtmlControls.HtmlInputText).Focus()
                        Exit Sub
                    End If
                End If
                ' isVisitExists records whether an existing visit or admission was found.
                ' sAdmitIPNo and sVisitSlno carry whichever one it was to the client call.
                Dim isVisitExists As Integer = 0
                Dim sAdmitIPNo As String = ""
                Dim sVisitSlno As String = ""
                ' The row's patient number, used for every lookup below.
                Dim surgeryPt_No As String = CType(grdPatients.Rows(e.CommandArgument).FindControl("hidPtNo"), System.Web.UI.HtmlControls.HtmlInputHidden).Value.Trim
                Dim IsFromConsolidate As Integer = 0
                Dim ssurgerydate As Date = Nothing
                ' Only a Type of Consolidate changes how the visit is found.
                If Not IsNothing(Request("Type")) Then
                    If Request("Type") = "Consolidate" Then
                        ' From Consolidate, the visit date and number come from the query string,
                        ' and the surgery may not be earlier than that visit date.
                        If Not GenFun.ConvertToDate(Request("visitdate"), ssurgerydate, "dd/MM/yyyy") Then
                            GenFun.RunScript(Me, "ShowError('Warning','Invalid visit date format from consolidate');", True)
                            CType(grdPatients.Rows(e.CommandArgument).FindControl("txtDate"), System.Web.UI.HtmlControls.HtmlInputText).Focus()
                            Exit Sub
                        Else
                            If sdate < ssurgerydate Then
                                ' Example: a visitdate of 10/03/2024 with a surgery date of
                                ' 09/03/2024 stops here, and the warning shows 10/03/2024.
                                GenFun.RunScript(Me, "ShowError('Warning','Surgery date cannot be less than visit date(" & GenFun.GetDateString(ssurgerydate, "dd/MM/yyyy") & ")');", True)
                                CType(grdPatients.Rows(e.CommandArgument).FindControl("txtDate"), System.Web.UI.HtmlControls.HtmlInputText).Focus()
                                Exit Sub
                            End If
                        End If
                        IsFromConsolidate = 1
                    End If
                End If

                ' A Consolidate visit is taken as given, with no lookup of admissions or OP
                ' visits.
                If IsFromConsolidate = 1 Then
                    sVisitSlno = Request("visitslno")
                    isVisitExists = 1

                Else
                    Dim rows() As DataRow
                    ' From Disbill, the admission is the one named by ptno and ipno, discharged or
                    ' not. Otherwise it must be an open admission of this row's patient.
                    If Request("ReqFrom") = "Disbill" And Request("ReqFrom") <> "IPBlEdit" Then
                        rows = (New TheaterBLL).GetInPatientListDisch(Request("ptno"), Request("ipno")).Select()
                    Else
                        ' GetInPatientList returns all open admissions, and Select keeps the rows
                        ' whose pt_no equals this patient's number.
                        rows = (New InPatientBLL).GetInPatientList("", "", False, Date.MinValue, False, "", "", "", False, "").Select("[pt_no]='" & surgeryPt_No.Trim & "'")
                    End If
                    ' A found admission wins over OP visits. Its IP_NO is used and only the first
                    ' matching row counts.
                    If rows.Count > 0 Then
                        isVisitExists = 1
                        sAdmitIPNo = rows(0)("IP_NO")
                        Dim dtresult As DateTime = rows(0)("TRUNCIPD_DATE")
                        ' Example: a TRUNCIPD_DATE of 10/03/2024 lets a surgery on 10/03/2024
                        ' through and stops one on 09/03/2024.
                        If sdate < dtresult Then
                            GenFun.RunScript(Me, "ShowError('Warning','Surgery date cannot be less than admitted date(" & GenFun.GetDateString(dtresult, "dd/MM/yyyy") & ")');", True)
                            CType(grdPatients.Rows(e.CommandArgument).FindControl("txtDate"), System.Web.UI.HtmlControls.HtmlInputText).Focus()
                            Exit Sub
                        End If
                    Else
                        ' GetVisitKey sorts newest first, so row 0 is the patient's latest OP
                        ' visit.
                        Dim Vskey As DataTable = New TheaterBLL().GetVisitKey(surgeryPt_No, Date.MinValue)
                        ' From Disbill an OP visit is never reused. With no admission found, the
                        ' code falls through to opening a new visit.
                        If Vskey.Rows.Count > 0 And Request("ReqFrom") <> "Disbill" Then
                            sVisitSlno = Vskey.Rows(0)("VSC_SLNO")
                            isVisitExists = 1
                            Dim opvisitdate As DateTime = Vskey.Rows(0)("VSD_DATE")
                            Dim isRegexists As Boolean = checkRegdate(surgeryPt_No, sdate)
                            ' The surgery must be on or after the latest visit date and on or
                            ' after the registration date checked by checkRegdate. Either failure
                            ' stops here.
                            If sdate < opvisitdate Or Not isRegexists Then
                                GenFun.RunScript(Me, "ShowError('Warning','Surgery date cannot be less than visit date(" & GenFun.GetDateString(opvisitdate, "dd/MM/yyyy") & ")');", True)
                                CType(grdPatients.Rows(e.CommandArgument).FindControl("txtDate"), System.Web.UI.HtmlControls.HtmlInputText).Focus()
                                Exit Sub
                            End If

                        End If
                    End If
                End If

                ' Codes come from the hidden fields, not the visible text. Mode "New" and
                ' SNewVisit "N" mark this as a new entry for the client.
                SurgeryCode = CType(grdPatients.Rows(e.CommandArgument).FindControl("hidSurgCode"), System.Web.UI.HtmlControls.HtmlInputHidden).Value.Trim
                TheatreCode = CType(grdPatients.Rows(e.CommandArgument).FindControl("hidTheatre"), System.Web.UI.HtmlControls.HtmlInputHidden).Value.Trim
                Mode = "New"
                SNewVisit = "N"

                ptname = CType(grdPatients.Rows(e.CommandArgument).FindControl("hidPtName"), System.Web.UI.HtmlControls.HtmlInputHidden).Value.Trim
                PtSurgeoncode = CType(grdPatients.Rows(e.CommandArgument).FindControl("hidSurgeonCode"), System.Web.UI.HtmlControls.HtmlInputHidden).Value.Trim
                PtSurgeondesc = CType(grdPatients.Rows(e.CommandArgument).FindControl("txtSurgeonNmae"), System.Web.UI.HtmlControls.HtmlInputText).Value.Trim
                ' No visit or admission was found. After the registration date check, DirectBill
                ' opens a new OP visit dated today with the surgeon code and HoCode, and its
                ' number becomes sVisitSlno.
                If isVisitExists = 0 Then
                    Dim isRegexists As Boolean = checkRegdate(surgeryPt_No, sdate)
                    If isRegexists = False Then
                        GenFun.RunScript(Me, "ShowError('Warning','Surgery date cannot be less than visit date(" & GenFun.GetDateString(Date.Now, "dd/MM/yyyy") & ")');", True)
                        CType(grdPatients.Rows(e.CommandArgument).FindControl("txtDate"), System.Web.UI.HtmlControls.HtmlInputText).Focus()
                        Exit Sub
                    Else
                        ' HoCode is in the session here because CheckSession redirected any
                        ' request without it.
                        sVisitSlno = (New TheaterBLL).DirectBill(surgeryPt_No, PtSurgeoncode, Session("HoCode"))
                    End If

                End If
                ' Free-text arguments go through JavaScriptStringEncode, so a quote cannot end the
                ' script string. SNewVisit and Mode are fixed literals, and the date is formatted
                ' here. The admission path fills only sAdmitIPNo and the visit paths only
                ' sVisitSlno.
                RunScript("SwitchtoRequestEntryPage('" & HttpUtility.JavaScriptStringEncode(surgeryPt_No) & "','" & HttpUtility.JavaScriptStringEncode(sAdmitIPNo) & "','" & HttpUtility.JavaScriptStringEncode(sVisitSlno) & "','" & HttpUtility.JavaScriptStringEncode(SurgeryCode) & "','" & HttpUtility.JavaScriptStringEncode(TheatreCode) & "','" & HttpUtility.JavaScriptStringEncode(sIsReg) & "','" & SNewVisit & "','" & Mode & "','" & HttpUtility.JavaScriptStringEncode(ptname.Trim) & "','" & GenFun.GetDateString(sdate, "dd/MM/yyyy") & "','" & HttpUtility.JavaScriptStringEncode(PtSurgeoncode.Trim) & "','" & HttpUtility.JavaScriptStringEncode(PtSurgeondesc.Trim) & "')", True)
            End If
        Catch ex As Exception
            _GenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
            & " Exception Path : " & HttpContext.Current.Request.RawUrl _
            , ex, "", "")
            _GenFunction.RunScript(Me, "ShowError('Error','Something went wrong');", True)
        End Try
    End Sub

    ''' <summary>
    ''' True when surgerydate is not before the patient's registration date PTD_DATE. The value goes
    ''' through a dd/MM/yyyy string, which drops its time, so a registration at 10/03/2024 14:00
    ''' still allows a surgery dated 10/03/2024. An unparsable string gives False.
    ''' </summary>
    Private Function checkRegdate(ByVal ptno As String, Optional ByVal surgerydate As DateTime = Nothing) As Boolean
        Dim sRegdatestr As String = ""
        Dim GenFun = New GenFunction
        Dim sRegDate As DateTime = Nothing
        Dim dtpatient As DataTable = New PatientBLL().GetPatientById(ptno, "", "", "", "")
        ' With no patient row, sRegDate stays at Date.MinValue, so any date passes.
        If dtpatient.Rows.Count > 0 Then
            sRegdatestr = GenFun.GetDateString(dtpatient.Rows(0)("PTD_DATE").ToString, "dd/MM/yyyy")
            If Not GenFun.ConvertToDate(sRegdatestr, sRegDate, "dd/MM/yyyy") Then Return False
        End If
        If surgerydate < sRegDate Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' use to find a patient using search criteria
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SearchPatient()
        Dim PatientBL As PatientBLL = New PatientBLL()
        Dim Criteria As Criteria = New Criteria
        Dim PtDetails As DataTable = New DataTable
        Dim GenFun = New GenFunction
        ' Builds a Criteria from every non-empty search box, runs RetrieveAsDt and binds the
        ' result to grdPatients at its current PageIndex.
        Try
            ' Apostrophes are removed and spaces trimmed, and the cleaned text is written back
            ' into the boxes, so the next postback and page change search with the same values.
            txtSearchPatientID.Value = txtSearchPatientID.Value.Replace("'", "").Trim
            txtSearchMobile.Value = txtSearchMobile.Value.Replace("'", "").Trim
            txtSearchFullName.Value = txtSearchFullName.Value.Replace("'", "").Trim
            txtSearchGender.Value = txtSearchGender.Value.Replace("'", "").Trim
            txtSearchDOB.Value = txtSearchDOB.Value.Replace("'", "").Trim
            txtSearchEmail.Value = txtSearchEmail.Value.Replace("'", "").Trim
            txtSearchNationality.Value = txtSearchNationality.Value.Replace("'", "").Trim
            Criteria.Clear()
            ' The grid is emptied before validation, so a search that stops on a warning leaves no
            ' old results behind.
            grdPatients.DataSource = Nothing
            grdPatients.DataBind()
            If txtSearchPatientID.Value.Trim.Length > 0 Then
                Dim ptNumberBL As PatientBLL = New PatientBLL()
                txtSearchPatientID.Value = ptNumberBL.PatientNumberConvert(txtSearchPatientID.Value.Trim)
                ' The normalised number is also set in the client-side box. With apostrophes
                ' removed, it cannot end the quoted script string.
                RunScript("$('#txtSearchPatientID').val('" & txtSearchPatientID.Value & "');")


                ' Patient number and gender must match exactly. Mobile, name, email and
                ' nationality match anywhere in the column, ignoring case, as RetrieveAsDt builds
                ' them.
                Criteria.Add("PtNo", "=", txtSearchPatientID.Value.Trim, "AND")
            End If
            If txtSearchMobile.Value.Trim.Length > 0 Then
                Criteria.Add("PtMobile", "LIKE", txtSearchMobile.Value.Trim, "AND")
            End If
            If txtSearchFullName.Value.Trim.Length > 0 Then
                Criteria.Add("PtFullName", "LIKE", txtSearchFullName.Value.Trim, "AND")
            End If
            If txtSearchGender.Value.Trim.Length > 0 Then
                ' Gender is upper-cased before the exact comparison, so "m" and "M" search the
                ' same.
                Criteria.Add("PtGender", "=", txtSearchGender.Value.Trim.ToUpper, "AND")
            End If
            If txtSearchDOB.Value.Trim.Length > 0 Then
                Dim dob As Date = Nothing
                ' DOB must be dd/MM/yyyy. Any other form stops the search with a warning and
                ' leaves the grid empty.
                If GenFun.ConvertToDate(txtSearchDOB.Value, dob, "dd/MM/yyyy") Then
                    Criteria.Add("PtDOB", "=", dob, "AND")
                Else
                    GenFun.RunScript(Me, "ShowError('Warning','Invalid date format'); $('#txtSearchDOB').focus();", True)
                    Exit Sub
                End If
            End If
            If txtSearchEmail.Value.Trim.Length > 0 Then
                Criteria.Add("PtEmail", "LIKE", txtSearchEmail.Value.Trim, "AND")
            End If
            If txtSearchNationality.Value.Trim.Length > 0 Then
                Criteria.Add("PtNationality", "LIKE", txtSearchNationality.Value.Trim, "AND")
            End If
            ' With no criteria, the list area is still shown with its emptied grid beside the
            ' warning.
            If Criteria.Count = 0 Then
                SearchListDiv.Visible = True
                SearchListDiv.Style.Item("Display") = "block"
                GenFun.RunScript(Me, "ShowError('Warning','Give atleast one criteria');", True)
                txtSearchPatientID.Focus()
                Exit Sub
            End If
            ' RetrieveAsDt orders by PT_NO, so rows keep the same order when the page changes.
            PtDetails = PatientBL.RetrieveAsDt(Criteria, "", "")
            ' Val reads the leading number: "12" gives a page size of 12, while an empty value or
            ' "abc" gives 0 and the grid keeps its current size.
            If Val(hidHeight.Value) > 1 Then
                grdPatients.PageSize = Val(hidHeight.Value)
            End If
            grdPatients.DataSource = PtDetails
            grdPatients.DataBind()
            ' On success, focus goes to the first row's surgery box. When nothing matched, it goes
            ' back to the patient number box.
            If PtDetails.Rows.Count = 0 Then
                GenFun.RunScript(Me, "ShowError('Warning','No patient found in given criteria');$('#txtSearchPatientID').focus();", True)
            Else
                GenFun.RunScript(Me, "$('#grdPatients_txtSurgery_0').focus();", True)
            End If
            SearchListDiv.Visible = True
            SearchListDiv.Style.Item("Display") = "block"
        Catch ex As Exception
            PtDetails.Dispose()
            _GenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
            & " Exception Path : " & HttpContext.Current.Request.RawUrl _
            , ex, "", "")
            _GenFunction.RunScript(Me, "ShowError('Error','Something went wrong');", True)

        End Try
    End Sub
    ''' <summary>
    ''' The page's own version of GenFunction.RunScript. The key joins the time, down to the second,
    ''' with a random number, so scripts registered in the same second still get different keys.
    ''' </summary>
    Private Sub RunScript(ByVal Script As String, Optional ByVal addScriptTag As Boolean = False)
        If addScriptTag Then
            Script = "$(document).ready(function() {   " & Script & "});"
        End If
        ScriptManager.RegisterClientScriptBlock(Me, Me.GetType, Date.Now.ToString("yyyyMMddHHmmss") & Rnd(1500), Script, True)
    End Sub
    ''' <summary>
    ''' An empty message clears and hides #divMessage. Otherwise the text is inserted as HTML and,
    ''' when bAutoHide is set, fades out after 6000 ms.
    ''' </summary>
    Private Sub ShowMessage(ByVal sMessage As String, Optional ByVal bAutoHide As Boolean = True)
        Dim sScript As String
        If sMessage = "" Then
            sScript = "$('#divMessage').html('').hide();"
        Else
            sScript = "$('#divMessage').html('" & sMessage & "');$('#divMessage').show();"
            If bAutoHide Then sScript = sScript & "$('#divMessage').delay(6000).fadeOut('slow');"
        End If
        ScriptManager.RegisterClientScriptBlock(Me, Me.GetType, Date.Now.ToString("yyyyMMddHHmmss") & Rnd(500), sScript, True)
    End Sub
    ''' <summary>
    ''' Empties every search box and hides the result list. The grid is not rebound, only hidden.
    ''' </summary>
    Protected Sub btnClear_ServerClick(sender As Object, e As System.EventArgs) Handles btnClear.ServerClick
        txtSearchDOB.Value = ""
        txtSearchEmail.Value = ""
        txtSearchFullName.Value = ""
        txtSearchGender.Value = ""
        txtSearchMobile.Value = ""
        txtSearchNationality.Value = ""
        txtSearchPatientID.Value = ""
        SearchListDiv.Visible = False
        SearchListDiv.Style.Item("Display") = "none"
        txtSearchPatientID.Focus()
    End Sub

    ''' <summary>
    ''' The last part after @ must be a dot and 2 to 4 letters, so a domain ending in .info passes
    ''' and one with no dot after @ fails. Static keeps a single Regex for later calls on this
    ''' instance.
    ''' </summary>
    Public Function IsEmail(ByVal email As String) As Boolean
        ' compares email id agains the pattern and returns true or false
        Static rg As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex("^[_a-z0-9-]+(\.[a-z0-9-]+)*@[a-z0-9-]+(\.[a-z0-9-]+)*(\.[a-z]{2,4})$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        Return rg.IsMatch(email)
    End Function

    ''' <summary>
    ''' "R" gives light yellow and any other value white. IIf returns Object, which is converted to
    ''' Color on return.
    ''' </summary>
    Protected Function SetRowColor(ByVal sRowType As String) As System.Drawing.Color
        Return IIf(sRowType = "R", Drawing.Color.LightYellow, Drawing.Color.White)
    End Function

#End Region
    ''' <summary>
    ''' Switches from the summary to the surgery list, sets the date filter to today and runs the
    ''' list search, so the list opens on today's entries.
    ''' </summary>
    Protected Sub btnView_ServerClick(sender As Object, e As System.EventArgs) Handles btnView.ServerClick
        BtnCancel.Visible = True
        DivSurgeryList.Visible = True
        SummaryDiv.Visible = False
        btnView.Visible = False
        txtDate.Value = New GenFunction().GetDateString(Date.Now.Date, "dd/MM/yyyy")
        btnSurgerySearch_ServerClick(sender, e)
        txtDate.Focus()
    End Sub

    ''' <summary>
    ''' Reverses btnView: hides the list and its Cancel button, and shows the summary and View
    ''' again.
    ''' </summary>
    Protected Sub btnCancel_ServerClick(sender As Object, e As System.EventArgs) Handles BtnCancel.ServerClick
        BtnCancel.Visible = False
        DivSurgeryList.Visible = False
        SummaryDiv.Visible = True
        btnView.Visible = True
    End Sub
    ''' <summary>
    ''' Builds extra AND conditions as SQL text for GetSurgeryEntrySearchData, which places them
    ''' after WHERE 1 = 1. Each filled box adds one condition.
    ''' </summary>
    Protected Sub btnSurgerySearch_ServerClick(sender As Object, e As System.EventArgs) Handles btnSurgerySearch.ServerClick
        Dim GenFun = New GenFunction
        Try
            ' Apostrophes are removed because these values are pasted into single-quoted SQL
            ' literals below, where a quote would end the literal.
            txtDate.Value = txtDate.Value.Replace("'", "").Trim
            txtPatientNo.Value = txtPatientNo.Value.Replace("'", "").Trim
            txtPatientName.Value = txtPatientName.Value.Replace("'", "").Trim
            txtSearchSurgery.Value = txtSearchSurgery.Value.Replace("'", "").Trim
            Dim TheaterBL As TheaterBLL = New TheaterBLL()
            Dim dt As DataTable = New DataTable
            Dim CriteriaCond As String = ""

            If txtDate.Value.Trim.Length > 0 Then
                Dim dtsel As Date = Nothing
                If Not GenFun.ConvertToDate(txtDate.Value.Trim, dtsel, "dd/MM/yyyy") Then
                    GenFun.RunScript(Me, "ShowError('Warning','Enter a valid date');", True)
                    txtDate.Focus()
                    Exit Sub
                Else
                    ' The day is rebuilt from the parsed date and compared with the day part of
                    ' SRD_DATE.
                    CriteriaCond = CriteriaCond + " and  trunc(SRD_DATE)= to_date('" + GenFun.GetDateString(dtsel, "dd/MM/yyyy") + "','dd/MM/yyyy') "
                End If
            End If


            ' Checked after the date, so a bad date is reported first. With all four boxes empty,
            ' nothing is searched and the list keeps its previous rows.
            If txtDate.Value.Trim.Length = 0 And txtPatientNo.Value.Trim.Length = 0 And txtPatientName.Value.Trim.Length = 0 And txtSearchSurgery.Value.Trim.Length = 0 Then
                GenFun.RunScript(Me, "ShowError('Warning','Enter any criteria');", True)
                txtDate.Focus()
                Exit Sub
            End If
            If txtSearchSurgery.Value.Trim.Length > 0 Then
                ' The surgery description matches anywhere, ignoring case.
                CriteriaCond = CriteriaCond + " and upper(SRC_DESC) like '%" + txtSearchSurgery.Value.Trim.ToUpper + "%' "
            End If

            If txtPatientNo.Value.Trim.Length > 0 Then
                Dim patientbl As PatientBLL = New PatientBLL()
                ' Uses the same normalisation as SearchPatient, and the result must equal PT_NO
                ' exactly. RunScript then pushes it back into the client-side box.
                txtPatientNo.Value = patientbl.PatientNumberConvert(txtPatientNo.Value.Trim)
                RunScript("$('#txtPatientNo').val('" & txtPatientNo.Value & "')")
                CriteriaCond = CriteriaCond + " and PATIENT.PT_NO = '" + txtPatientNo.Value.Trim + "' "
            End If

            If txtPatientName.Value.Trim.Length > 0 Then
                ' The patient name matches anywhere, ignoring case.
                CriteriaCond = CriteriaCond + " and upper(PATIENT.PTC_PTNAME) like '%" + txtPatientName.Value.Trim.ToUpper + "%' "
            End If

            ' No match binds an empty list.
            dt = TheaterBL.GetSurgeryEntrySearchData(CriteriaCond)

            RptSurgeryEntryList.DataSource = dt
            RptSurgeryEntryList.DataBind()
            txtDate.Focus()
        Catch ex As Exception
            _GenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
            & " Exception Path : " & HttpContext.Current.Request.RawUrl _
            , ex, "", "")
            _GenFunction.RunScript(Me, "ShowError('Error','Something went wrong');", True)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the filters to today's date only and searches again, so the list returns to today's
    ''' entries.
    ''' </summary>
    Protected Sub btnCancelSurgeryList_ServerClick(sender As Object, e As System.EventArgs) Handles btnCancelSurgeryList.ServerClick
        txtDate.Value = New GenFunction().GetDateString(Date.Now.Date, "dd/MM/yyyy")
        txtSearchSurgery.Value = ""
        txtPatientNo.Value = ""
        txtPatientName.Value = ""
        ' The list is cleared first, so it stays empty if the search below fails.
        RptSurgeryEntryList.DataSource = New DataTable()
        RptSurgeryEntryList.DataBind()
        btnSurgerySearch_ServerClick(sender, e)
        txtDate.Focus()
    End Sub

    ''' <summary>
    ''' View opens an existing entry. The clicked item's hidden fields supply the keys, and
    ''' CommandArgument supplies the entry id.
    ''' </summary>
    Protected Sub RptSurgeryEntryList_ItemCommand(source As Object, e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles RptSurgeryEntryList.ItemCommand
        Try
            If e.CommandName = "View" Then
                Dim sptno As String = CType(e.Item.FindControl("hidPtNo"), System.Web.UI.HtmlControls.HtmlInputHidden).Value.Trim
                Dim sIPno As String = CType(e.Item.FindControl("hidIpNo"), System.Web.UI.HtmlControls.HtmlInputHidden).Value.Trim
                Dim sVisitNo As String = CType(e.Item.FindControl("hidVisitNo"), System.Web.UI.HtmlControls.HtmlInputHidden).Value.Trim
                Dim SurgeryCode As String = CType(e.Item.FindControl("hidSrCode"), System.Web.UI.HtmlControls.HtmlInputHidden).Value.Trim
                Dim TheatreCode As String = CType(e.Item.FindControl("hidThCode"), System.Web.UI.HtmlControls.HtmlInputHidden).Value.Trim
                Dim ptname As String = CType(e.Item.FindControl("hidPtName"), System.Web.UI.HtmlControls.HtmlInputHidden).Value.Trim
                Dim Srentryid = e.CommandArgument
                Dim sIsReg = CType(e.Item.FindControl("hidCancelled"), System.Web.UI.HtmlControls.HtmlInputHidden).Value.Trim
                Dim Mode As String = "Edit"
                ' The argument order differs from the New call in grdPatients_RowCommand. Here the
                ' sixth argument is the entry id and the seventh the cancelled flag, Mode is
                ' "Edit", and there are nine arguments instead of twelve.
                RunScript("SwitchtoRequestEntryPage('" + HttpUtility.JavaScriptStringEncode(sptno) & "','" & HttpUtility.JavaScriptStringEncode(sIPno) & "','" & HttpUtility.JavaScriptStringEncode(sVisitNo) & "','" & HttpUtility.JavaScriptStringEncode(SurgeryCode) & "','" & HttpUtility.JavaScriptStringEncode(TheatreCode) & "','" & HttpUtility.JavaScriptStringEncode(Srentryid) & "','" & HttpUtility.JavaScriptStringEncode(sIsReg) & "','" & Mode & "','" & HttpUtility.JavaScriptStringEncode(ptname.Trim) & "')", True)
            End If
        Catch ex As Exception
            _GenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
            & " Exception Path : " & HttpContext.Current.Request.RawUrl _
            , ex, "", "")
            _GenFunction.RunScript(Me, "ShowError('Error','Something went wrong');", True)
        End Try
    End Sub
End Class
