<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="THDirSurgeryEntryPatientSelect.aspx.vb" Inherits="Theatre_THSurgeryPatientSelect" %>

<!DOCTYPE html PUBLIC "-//W3C//DTD XHTML 1.0 Transitional//EN" "http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd">
<html xmlns="http://www.w3.org/1999/xhtml">
<head runat="server">
    <meta content="" charset="utf-8" />
    <title>Ellíder Theatre</title>
    <!-- <meta name="viewport" content="width=device-width, initial-scale=1.0" />-->
    <meta name="description" content="Ellíder CAS - Centralised Appointment System" />
    <meta name="author" content="Northwind Software" />
	<link href="../CSS/bluestyle.css" rel="stylesheet" >
	 <link href="../CSS/StyleForms.css" type="text/css" rel="stylesheet" />  
    <!-- Fav and touch icons -->
    <link rel="shortcut icon" href="../img/favicon.ico">
       <link href="../css/EMRStyle.css" rel="stylesheet" type="text/css" />    
       <link href="../css/StatusMenuCss/StatusMenu.css" rel="stylesheet" type="text/css" /> 
       <link href="../CSS/EMRPatientRecord.css" rel="stylesheet" type="text/css" />
       <link href="../jqueryui/css/cupertino/jquery-ui-1.10.0.custom.css" rel="stylesheet">
       <script type="text/javascript" src="../js/jquery-latest.pack.js"> </script>
   <script type="text/javascript">
       function ShowError(title, message) {
           $('#divErrorMessage').text(title + ': ' + message).show();
       }

       $(function () {

           $('#txtSearchPatientID').on('input', function () {
               if ($.trim($(this).val()).length >= 10) {
                   $(this).css({ width: '120%', backgroundColor: '#e3efff' });
               }

               else {
                   $(this).css({ width: '21%', backgroundColor: '#fff' });
               }
           });


           $('#txtSearchMobile').on('input', function () {

               if ($.trim($(this).val()).length >= 9) {
                   $(this).css({ width: '120%', backgroundColor: '#e3efff' });
               }

               else {

                   $(this).css({ width: '21%', backgroundColor: '#fff' });
               }
           });

           $('#txtSearchFullName').on('input', function () {

               if ($.trim($(this).val()).length >= 10) {
                   $(this).css({ width: '120%', backgroundColor: '#e3efff', marginTop: '3px' });
               }

               else {
                   $(this).css({ width: '21%', backgroundColor: '#fff', marginTop: '3px' });
               }
           });

           $('#txtSearchEmail').on('input', function () {
               if ($.trim($(this).val()).length >= 23) {
                   $(this).css({ width: '120%', backgroundColor: '#e3efff', marginTop: '3px' });
               }

               else {
                   $(this).css({ width: '21%', backgroundColor: '#fff', marginTop: '3px' });
               }
           });

           $('#txtSearchGender').on('input', function () {

               if ($.trim($(this).val()).length >= 1) {
                   $(this).css({ width: '120%', backgroundColor: '#e3efff' });
               }

               else {
                   $(this).css({ width: '10%', backgroundColor: '#fff' });
               }
           });

       });

       $(function () {
                if ('<%=HttpUtility.JavaScriptStringEncode(Request("Type"))%>' == "Consolidate") {
                    var SelDoctors = '<%=HttpUtility.JavaScriptStringEncode(Request("SelDoctors"))%>';   
                    window.parent.$("#CallingPageDiv").attr('src', "../OP/ConsolidateBill.aspx?from=SUR&ptno=" + '<%=HttpUtility.JavaScriptStringEncode(Request("ptno"))%>' + "&visitslno=" + '<%=HttpUtility.JavaScriptStringEncode(Request("visitslno"))%>' + "&DoCode=" + '<%=HttpUtility.JavaScriptStringEncode(Request("doccode"))%>'+ '&SelDoctors=' + SelDoctors);
                }
                else if ('<%=HttpUtility.JavaScriptStringEncode(Request("ReqFrom"))%>' == 'Disbill' || '<%=HttpUtility.JavaScriptStringEncode(Request("ReqFrom"))%>' == 'CL') {
                    var SelDoctors = '<%=HttpUtility.JavaScriptStringEncode(Request("SelDoctors"))%>';   
                window.parent.$("#CallingPageDiv").attr('src', "../OP/ConsolidateBill.aspx?from=SUR&ptno=" + '<%=HttpUtility.JavaScriptStringEncode(Request("ptno"))%>' + "&visitslno=" + '<%=HttpUtility.JavaScriptStringEncode(Request("visitslno"))%>' + "&DoCode=" + '<%=HttpUtility.JavaScriptStringEncode(Request("doccode"))%>'+ '&SelDoctors=' + SelDoctors);
                }
                else if ('<%=HttpUtility.JavaScriptStringEncode(Request("Type"))%>' != "Consolidate" && '<%=HttpUtility.JavaScriptStringEncode(Request("Type"))%>' != "BillEdit" && '<%=HttpUtility.JavaScriptStringEncode(Request("ReqFrom"))%>' != "Disbill" && '<%=HttpUtility.JavaScriptStringEncode(Request("ReqFrom"))%>' != "CL") {

                    if ('<%=HttpUtility.JavaScriptStringEncode(Request("Type"))%>' == "SurgeryBillGen") {
                        window.parent.$("#CallingPageDiv").attr('src', "../OP/OPBilling.aspx?type=SurgeryBillGen&ptno=" + '<%=HttpUtility.JavaScriptStringEncode(Request("ptno"))%>' + "&visitslno=" + '<%=HttpUtility.JavaScriptStringEncode(Request("visitslno"))%>' + "&DoCode=" + '<%=HttpUtility.JavaScriptStringEncode(Request("doccode"))%>' + '&srno=' + '<%=HttpUtility.JavaScriptStringEncode(Request("SRNo"))%>' + '&srccode=' + '<%=HttpUtility.JavaScriptStringEncode(Request("SRCCode"))%>');
                    }
                    else if ('<%=HttpUtility.JavaScriptStringEncode(Request("ReqFrom"))%>' == "Disbill" || '<%=HttpUtility.JavaScriptStringEncode(Request("ReqFrom"))%>' == "CL") {
                        var SelDoctors = '<%=HttpUtility.JavaScriptStringEncode(Request("SelDoctors"))%>';
                        window.parent.$("#CallingPageDiv").attr('src', "OPBilling.aspx?ptno=" + '<%=HttpUtility.JavaScriptStringEncode(Request("ptno"))%>' + "&visitslno=" + '<%=HttpUtility.JavaScriptStringEncode(Request("visitslno"))%>' + "&type=Disbill&from_disbill=Y" + '&srccode=' + '<%=HttpUtility.JavaScriptStringEncode(Request("srccode"))%>' + '&SRNo=' + '<%=HttpUtility.JavaScriptStringEncode(Request("SRNo"))%>' + '&EditRightsDisBill=' + '<%=HttpUtility.JavaScriptStringEncode(Request("EditRightsDisBill"))%>' + '&SelDoctors=' + SelDoctors);

                    }

                    else {
                        window.parent.$("#CallingPageDiv").attr('src', "../IP/IPBillAddItems.aspx?type=Changesurgeon&DoCode=" + '<%=HttpUtility.JavaScriptStringEncode(Request("doccode"))%>' + "&FrmObj='CallingPageDiv'&ptno=" + '<%=HttpUtility.JavaScriptStringEncode(Request("ptno"))%>' + "&visitslno=" + '<%=HttpUtility.JavaScriptStringEncode(Request("visitslno"))%>');
                    }


                }

       });

   </script>
</head>
<body>
    <div id="divPatientTitle" runat="server" class="TitleDisplay">
        Patient Selection
    </div>
    <form id="PatientSelect" name="PatientSelect" runat="server">
        <asp:ScriptManager ID="ScriptManager2" runat="server">
        </asp:ScriptManager>
        <div id="SummaryDiv" runat="server" class="LGBorder" style="height: 537px; width: 100%; padding: 3px; margin-top: 35px; box-sizing: border-box;">
            <div id="TopDiv" style="width: 100%; box-sizing: border-box; background: #f5f5f5" class="LGBorder">
                <div id="AppSearchs" runat="server" style="padding: 8px;">
                    <asp:UpdatePanel ID="UpdatePanel1" runat="server">
                        <ContentTemplate>
                            <input id="txtSearchPatientID" name="txtPatientID" runat="server" type="text" autofocus="" onkeypress="return ValidAlphabet(event);" maxlength="10" placeholder="Patient ID" class="AppSearchText EnableSelection" style="width: 21%" />
                            <input id="txtSearchMobile" name="txtSearchMobile" runat="server" type="text" onkeypress="return numPlusOnly(event);" maxlength="25" placeholder="Mobile" title="Give Mobile" class="AppSearchText" style="width: 21%" />
                            <input id="txtSearchFullName" runat="server" type="text" onkeypress="return ValidAlphabet(event);" maxlength="40" placeholder="Patient Name" class="AppSearchText" style="width: 21%; margin-top: 3px;" />
                            <input id="txtSearchGender" runat="server" type="text" onkeypress="return ValidAlphabet(event);" placeholder="M/F/T/O" class="AppSearchText" maxlength="1" style="width: 10%; margin-top: 3px; text-transform: uppercase;" />
                            <br />
                            <input id="txtSearchDOB" runat="server" type="text" maxlength="10" placeholder="DOB [dd/mm/yyyy]" class="AppSearchText" style="width: 21%; margin-top: 3px;" />
                            <input id="txtSearchEmail" runat="server" type="text" placeholder="Email" class="AppSearchText" maxlength="70" style="width: 21%; margin-top: 3px;" />
                            <input id="txtSearchNationality" runat="server" type="text" onkeypress="return alphabetOnly(event);" maxlength="20" placeholder="Nationality" class="AppSearchText" style="width: 21%; margin-top: 3px;" />
                            <div style="float: right; margin-top: -15px; margin-right: -7px;">
                                <button id="btnSearch" runat="server" class="NewButton" type="button" title="Search" accesskey="R"
                                    style="height: 30px;">
                                    Search [Alt+R]</button>
                                <button id="btnClear" runat="server" type="button" accesskey="C" class="NewButton"
                                    style="margin-left: 20px; margin-right: 3px; height: 30px;">
                                    Clear [Alt+C]</button>
                            </div>
                        </ContentTemplate>
                    </asp:UpdatePanel>
                </div>
            </div>
            <asp:UpdateProgress ID="divLoadMessage" runat="server">
                <ProgressTemplate>
                    <div class="divLoadStatus">
                        Processing.. Please Wait...
                    </div>
                </ProgressTemplate>
            </asp:UpdateProgress>
            <div id="divMessage" class="divNormalMessage" style="display: none; width: 97%;">
            </div>
            <asp:UpdatePanel ID="UpdatePanel2" runat="server">
                <Triggers>
                    <asp:AsyncPostBackTrigger ControlID="btnSearch" EventName="ServerClick" />
                    <asp:AsyncPostBackTrigger ControlID="btnClear" EventName="ServerClick" />
                </Triggers>
                <ContentTemplate>
                    <input id="hidHeight" runat="server" type="hidden" />

                    <div id="SearchListDiv" runat="server" style="display: none">
                        <div id="divPatientGrid" style="overflow: auto; width: 100%; padding: 0px; box-sizing: border-box; margin-top: 3px;" class="LGBorder">
                            <asp:GridView runat="server" ID="grdPatients" CssClass="grdDetails"
                                Style="" AutoGenerateColumns="False" BorderStyle="None" CellSpacing="0"
                                AllowPaging="true" PageSize="10">
                                <AlternatingRowStyle CssClass="grdAltItemStyle DocRow" />
                                <RowStyle CssClass="grdItemStyle DocRow" />
                                <HeaderStyle CssClass="grdHeader" />
                                <PagerSettings Mode="NumericFirstLast" FirstPageText="First" NextPageText="Next"
                                    PreviousPageText="Prev." LastPageText="Last" />
                                <PagerStyle CssClass="pgr" />
                                <Columns>
                                    <asp:TemplateField>
                                        <HeaderTemplate>
                                            Surgery
                                        </HeaderTemplate>
                                        <ItemTemplate>
                                            <input id="txtSurgery" runat="server" type="text" autocomplete="off" class="Mandatory" style="background-color: white; width: 90px;" />
                                            <input id="hidSurgCode" runat="server" type="hidden" />
                                        </ItemTemplate>
                                        <HeaderStyle Width="12px" />
                                        <ItemStyle HorizontalAlign="Right" />
                                    </asp:TemplateField>
                                    <asp:TemplateField>
                                        <HeaderTemplate>
                                            Theatre
                                        </HeaderTemplate>
                                        <ItemTemplate>
                                            <input id="txtTheatre" runat="server" type="text" autocomplete="off" class="Mandatory" style="background-color: white; width: 85px;" />
                                            <input id="hidTheatre" runat="server" type="hidden" />
                                            <input id="hidPtName" runat="server" type="hidden" value='<%#Convert.ToString(DataBinder.Eval(Container, "DataItem.PtFullName"),Globalization.CultureInfo.CurrentCulture)%>' />
                                        </ItemTemplate>
                                        <HeaderStyle Width="12px" />
                                        <ItemStyle HorizontalAlign="Right" />
                                    </asp:TemplateField>
                                    <asp:TemplateField>
                                        <HeaderTemplate>
                                            Surgeon
                                        </HeaderTemplate>
                                        <ItemTemplate>
                                            <input id="txtSurgeonNmae" runat="server" type="text" autocomplete="off" class="Mandatory" style="background-color: white; width: 80px;" />
                                            <input id="hidSurgeonCode" runat="server" type="hidden" />
                                        </ItemTemplate>
                                        <HeaderStyle Width="12px" />
                                        <ItemStyle HorizontalAlign="Right" />
                                    </asp:TemplateField>
                                    <asp:TemplateField>
                                        <HeaderTemplate>
                                            Surgery Date
                                        </HeaderTemplate>
                                        <ItemTemplate>
                                            <input id="txtDate" runat="server" type="text" autocomplete="off" class="Mandatory SurgeryDate" style="background-color: white; width: 75px;" onkeypress="return NumbersOnly(event);" />
                                        </ItemTemplate>
                                        <HeaderStyle Width="12px" />
                                        <ItemStyle HorizontalAlign="Right" />
                                    </asp:TemplateField>
                                     <asp:TemplateField>
                                        <ItemTemplate>
                                            <asp:Button ID="imgEdit" runat="server" ToolTip="Select" CssClass="NewButton"
                                                CommandName="SelectItem" CommandArgument='<%#CType(Container, GridViewRow).RowIndex%>' Style="margin-top: 0px; margin-left: 5px; margin-right: 5px;" Text ="Add"  />
                                            <input id="hidPtNo" runat="server" type="hidden" value='<%#Convert.ToString(DataBinder.Eval(Container, "DataItem.PtNo"),Globalization.CultureInfo.CurrentCulture)%>' />
                                        </ItemTemplate>
                                        <HeaderStyle Width="12px" />
                                        <ItemStyle HorizontalAlign="Right" />
                                    </asp:TemplateField>

                                    <asp:BoundField DataField="PtNo" HeaderText="Patient ID" ItemStyle-CssClass="EnableSelection"
                                        HeaderStyle-HorizontalAlign="Left" ItemStyle-HorizontalAlign="Left" />

                                    <asp:TemplateField>
                                        <ItemTemplate>
                                            <asp:Label runat="server" class="spnPatientName "
                                                Text='<%# HttpUtility.HtmlEncode(Convert.ToString(Eval("PtFullName"))) %>' ToolTip='<%# Eval("PtFullName") %>'> </asp:Label>
                                        </ItemTemplate>
                                        <HeaderStyle HorizontalAlign="Left" />
                                        <ItemStyle HorizontalAlign="Left" />
                                        <HeaderText>Patient Name</HeaderText>
                                    </asp:TemplateField>
                                    <asp:BoundField DataField="PtGender" HeaderText="Gender" HeaderStyle-HorizontalAlign="Left"
                                        ItemStyle-HorizontalAlign="Left" />
                                    <asp:TemplateField>
                                        <ItemTemplate>
                                            <asp:Label runat="server" class="spnPatientName "
                                                Text='<%# HttpUtility.HtmlEncode(Convert.ToString(Eval("PtAge"))) %>' ToolTip='<%# Eval("PtAge") %>'> </asp:Label>
                                        </ItemTemplate>
                                        <HeaderStyle HorizontalAlign="Left" />
                                        <ItemStyle HorizontalAlign="Left" />
                                        <HeaderText>Age</HeaderText>
                                    </asp:TemplateField>
                                    <asp:TemplateField>
                                        <ItemTemplate>
                                            <asp:Label runat="server" class="spnPatientName "
                                                Text='<%# HttpUtility.HtmlEncode(Convert.ToString(Eval("PtMobile"))) %>' ToolTip='<%# Eval("PtMobile") %>'> </asp:Label>
                                        </ItemTemplate>
                                        <HeaderStyle HorizontalAlign="Left" />
                                        <ItemStyle HorizontalAlign="Left" />
                                        <HeaderText>Mobile #</HeaderText>
                                    </asp:TemplateField>
                                    <asp:TemplateField>
                                        <ItemTemplate>
                                            <asp:Label runat="server" class="spnPatientName "
                                                Text='<%# HttpUtility.HtmlEncode(Convert.ToString(Eval("PtEmail"))) %>' ToolTip='<%# Eval("PtEmail") %>'> </asp:Label>
                                        </ItemTemplate>
                                        <HeaderStyle HorizontalAlign="Left" />
                                        <ItemStyle HorizontalAlign="Left" />
                                        <HeaderText>Email</HeaderText>
                                    </asp:TemplateField>
                                    <asp:BoundField DataField="PtNationality" HeaderText="Nationality" HeaderStyle-HorizontalAlign="Left"
                                        ItemStyle-HorizontalAlign="Left" />
                                     
                                </Columns>
                            </asp:GridView>
                        </div>
                    </div>
                </ContentTemplate>
            </asp:UpdatePanel>
        </div>
        <div id="DivSurgeryList" runat="server" class="LGBorder" style="height: 537px; width: 100%; padding: 3px; margin-top: 35px; box-sizing: border-box;" visible="false">
            <asp:UpdateProgress ID="UpdateProgress1" runat="server" AssociatedUpdatePanelID="UpdatePanel4">
                <ProgressTemplate>
                    <div class="divLoadStatus">
                        Processing.. Please Wait...
                    </div>
                </ProgressTemplate>
            </asp:UpdateProgress>
            <asp:UpdatePanel ID="UpdatePanel4" runat="server">
                <ContentTemplate>
                    <div id="Div1" onclick="hideView()">
                        <table class="LeftPagination" align="left">
                            <tr>
                                <td>Date
                                </td>
                                <td>
                                    <input id="txtDate" runat="server" type="text" style="width: 90%;" onkeypress="return NumbersOnly(event);" onclick="javascript: NewCal('txtDate', 'ddmmyyyy')" />
                                </td>
                                <td>PatientID                               
                                </td>
                                <td>
                                    <input id="txtPatientNo" runat="server" type="text" />
                                </td>
                                <td>Patient Name
                               
                                </td>
                                <td>
                                    <input id="txtPatientName" runat="server" type="text" style="width: 90%;" />
                                </td>
                                <td>Surgery
                                </td>
                                <td>
                                    <input id="txtSearchSurgery" runat="server" type="text" style="width: 90%;" />
                                </td>
                                <td style="width: 195px;">
                                    <input id="btnSurgerySearch" runat="server" type="button" style="height: 30px; margin-top: 0px;" value="Search [Alt+R]" accesskey="R" class="NewButton" />
                                    <input id="btnCancelSurgeryList" runat="server" type="button" style="height: 30px; margin-top: 0px; margin-left:5px;" value="Clear [Alt+C]" accesskey="C" class="NewButton" />
                                </td>
                            </tr>
                        </table>
                        <asp:Repeater ID="RptSurgeryEntryList" runat="server" Visible="True">
                            <HeaderTemplate>
                                <!--CONTENT STARTS HERE-->
                                <div id="RepContent" class="cinsideTab Cntcont" style="width: 100%;
                                    margin-top: 35px; background: #fcfcfc; padding-bottom: 0px; height: 500px; border: 0px solid #afcfbe; overflow: auto;">
                                    <table id="Table2" cellpadding="0" class="MainTable" cellspacing="0"
                                        width="99.8%" border="0">
                                        <tbody>
                            </HeaderTemplate>
                            <ItemTemplate>
                                <tr>
                                    <td style="width: 5%">
                                        <%#Container.ItemIndex+1%>
                                    </td>
                                    <td style="width: 5%;">
                                        <%#(New GenFunction).GetDateString(Container.DataItem("SRD_DATE"), "dd/MM/yyyy")%>
                                    </td>
                                    <td style="width: 5%; padding-left: 10px;">
                                        <%#HttpUtility.HtmlEncode(Convert.ToString(Container.DataItem("SR_SLNO")))%>
                                    </td>
                                    <td style="width: 5%; padding-left: 10px;">
                                        <%#HttpUtility.HtmlEncode(Convert.ToString(Container.DataItem("Type")))%>
                                    </td>
                                    <td style="width: 5%;">
                                        <%#HttpUtility.HtmlEncode(Convert.ToString(Container.DataItem("PT_NO")))%>
                                    </td>
                                    <td style="width: 15%; padding-left: 10px;">
                                        <label class="spnPatientName" title='<%#HttpUtility.HtmlEncode(Convert.ToString(Container.DataItem("PtName")))%>'>
                                            <%#HttpUtility.HtmlEncode(Convert.ToString(Container.DataItem("PtName")))%>
                                        </label>
                                    </td>
                                    <td style="width: 10%;">
                                        <%#HttpUtility.HtmlEncode(Convert.ToString(Container.DataItem("SRC_DESC")))%>
                                    </td>
                                    <td style="width: 15%;">
                                        <%#HttpUtility.HtmlEncode(Convert.ToString(Container.DataItem("USC_NAME")))%>
                                    </td>
                                    <td style="width: 5%; text-align: center;">
                                        <div <%#IIf(Container.DataItem("SRC_CANCEL") = "C", "", "style='display:none;'")%>
                                            class="CancelledStyle Legend LGShadow Priority">
                                            Cancelled
                                        </div>
                                    </td>
                                    <td style="width: 10%; text-align: center">
                                        <input id="hidIpNo" runat="server" type="hidden" value='<%#Container.DataItem("IP_NO")%>' />
                                        <input id="hidVisitNo" runat="server" type="hidden" value='<%#Container.DataItem("VSC_SLNO")%>' />
                                        <input id="hidPtNo" runat="server" type="hidden" value='<%#Container.DataItem("PT_NO")%>' />
                                        <input id="hidSrCode" runat="server" type="hidden" value='<%#Container.DataItem("SR_CODE")%>' />
                                        <input id="hidThCode" runat="server" type="hidden" value='<%#Container.DataItem("TH_CODE")%>' />
                                        <input id="hidCancelled" runat="server" type="hidden" value='<%#Container.DataItem("SRC_CANCEL")%>' />
                                        <input id="hidPtName" runat="server" type="hidden" value='<%#Container.DataItem("PtName")%>' />
                                        <asp:ImageButton ID="btnEdit" runat="server" Style="margin-top: 0px;
                                            height: 15px; padding: 2px;" title="Edit surgery entry" CssClass="NewButton"
                                            CommandName="View" CommandArgument='<%#Container.DataItem("SR_SLNO")%>' ImageUrl="~/img/Edit.png" />
                                    </td>
                                </tr>
                            </ItemTemplate>
                            <FooterTemplate>
                                </tbody>
                                </table>
                            </FooterTemplate>
                        </asp:Repeater>
                    </div>
                </ContentTemplate>
            </asp:UpdatePanel>
        </div>
        <div id="divFooterTools" class="LGBorder" style="position: fixed; bottom: 0; width: 100%; box-sizing: border-box; background: #f5f5f5; color: black; padding: 10px; text-align: right; word-spacing: 10px;">
            <input id="btnView" runat="server" type="button" class="NewButton" style="height: 30px; width: 110px;" value="View" />
            <input id="BtnCancel" runat="server" type="button" style="height: 30px; width: 110px;" class="NewButton" value="Cancel" />
            <input id="BtnClose" runat="server" type="button" style="height: 30px; width: 110px;" class="NewButton" value="Close [Alt+O]" />
            <input id="btnConsolclose" runat="server" type="button" class="NewButton" style="height: 30px; width: 110px; display: none;" value="Close [Alt+O]" />
            <input id="btncloseWindow" runat="server" type="button" class="NewButton" style="height: 30px; width: 110px; display: none;" value="Close [Alt+O]" />
        </div>

        <div id="divErrorMessage" style="">
        </div>
    </form>
</body>
</html>
