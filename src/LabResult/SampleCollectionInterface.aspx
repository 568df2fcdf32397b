<%@ Page Language="VB" EnableSessionState="True" AutoEventWireup="false" CodeBehind="SampleCollectionInterface.aspx.vb" Inherits="LabResult_SampleCollectionInterface" %>

<!DOCTYPE html PUBLIC "-//W3C//DTD XHTML 1.0 Transitional//EN" "http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd">
<html xmlns="http://www.w3.org/1999/xhtml">
<head runat="server">
    <title></title>
    <link href="../css/EMRStyle.css" rel="stylesheet" type="text/css" />
    <link href="../css/EMRPatientRecord.css" rel="stylesheet" type="text/css" />
    <link href="../css/NSStyle.css" rel="stylesheet" type="text/css" />
    <link href="../jqueryui/css/cupertino/jquery-ui-1.10.0.custom.css" rel="stylesheet"
        type="text/css" />
    <script type="text/javascript">
        var from = '<%=Request("from") %>';
    </script>
    <style type="text/css">
        /* Inline, these two buttons keep only display: Mono's ASP.NET can take a style off an element only when it is its one style. */
        #btnbarCode { padding: 5px; height: 30px; min-width: 100px; }
        #btndel { padding: 5px; height: 30px; width: 100px; }
    </style>
    <script src="../Scripts/json2.min.js"></script>
    <link href="../node_modules/jquery-ui/dist/themes/cupertino/jquery-ui.min.css" rel="stylesheet" type="text/css" />
    <script src="../node_modules/jquery/dist/jquery.min.js" type="text/javascript"></script>
    <script src="../node_modules/jquery-ui/dist/jquery-ui.min.js" type="text/javascript"></script>
    <script src="js/SampleCollectionInterface.js" type="text/javascript"></script>
    <script type="text/javascript">
        var WorkListRequired = "<%=WorkListRequired%>";
        var BarCodePopup = "<%=BarCodePopup%>";
        var AuthReq = "<%=AuthReq%>";

            var _JsLibrary = '<%=Session("LbCode")%>'
            var HOCode = '<%=Session("HoCode")%>'

    </script>
</head>
<body>
    <form id="form1" runat="server">
    <asp:ScriptManager runat="server" ID="ScriptManager1" ScriptMode="Release">
    </asp:ScriptManager>
    <div id="SummaryDiv" style="width: 100%; padding: 3px; margin-top: 39px; box-sizing: border-box;">
        <asp:UpdateProgress ID="divLoadMessage" runat="server">
            <ProgressTemplate>
                <div class="divLoadStatus">
                    Processing.. Please Wait...</div>
            </ProgressTemplate>
        </asp:UpdateProgress>
        <div id="divMessage" class="divNormalMessage" style="display: none">
        </div>
        <asp:UpdatePanel runat="server" ID="UpdatePanel1">
            <ContentTemplate>
                <div id="div_PatientInfo" style="width: 100%; height: 40px; margin-bottom: 5px; padding-bottom: 4px;
                    text-align: left; background-color: #FFF; border-bottom: 1px solid #eee; padding: 3px;
                    box-shadow: 0 0 1px #3278B3, 0 1px 1px rgba(0,0,0,0.2);">
                    <span style="float: left; width: 40%;">
                        <table style="width: 100%">
                            <tbody>
                                <tr>
                            <td style="font-weight: bold; width: 15%">
                                Patient No
                            </td>
                            <td>
                                <div runat="server" id="Div_Patient_No" style="font-weight: bold;">
                                </div>
                            </td>
                            <td>
                                Patient Name
                            </td>
                            <td>
                                <div runat="server" id="Div_Patient_Name" style="font-weight: bold;">
                                </div>
                            </td>
                            <td>
                                Age
                            </td>
                            <td>
                                <div runat="server" id="Div_Age" style="font-weight: bold;">
                                </div>
                            </td>
                            <td>
                                Gender
                            </td>
                            <td>
                                <div runat="server" id="Div_Gender" style="font-weight: bold;">
                                </div>
                            </td>
                                </tr>
                            </tbody>
                        </table>
                        <table style="width: 100%;">
                            <tbody>
                                <tr>
                            <td>
                                Bill No
                            </td>
                            <td>
                                <div runat="server" id="Div_Bill_No" style="font-weight: bold;">
                                </div>
                            </td>
                            <td>
                                Bill Date
                            </td>
                            <td>
                                <div runat="server" id="Div_Bill_Date" style="font-weight: bold;">
                                </div>
                            </td>
                                </tr>
                            </tbody>
                        </table>
                    </span><span style="margin-left: 2%; margin-top: 7px; float: left; width: 40%; line-height: 20px">
                    </span>
                </div>
                <input type="hidden" id="hidbmcslno" runat="server" />
                <input type="hidden" id="hidAccepeted" runat="server" />
                <input type="hidden" id="hdnptno" runat="server" />
                <input type="hidden" id="hdnIPOP" runat="server" />
                <input type="hidden" id="hdnvisitno" runat="server" />
                <input type="hidden" id="hdnvisitdate" runat="server" />
                <input type="hidden" id="hdnDocode" runat="server" />
                <input type="hidden" id="hidOutsideRight" runat="server" />
                <input type="hidden" id="hidSampCollRequired" runat="server" />
                <div style="width: 100%;">
                    <div>
                        <span>
                            <div id="divNurseStationSel" runat="server" class="LGShadow  divNurseStationSel" style="left: 9px; display: none;">
                            </div>
                            <input type="hidden" id="hdnNSCode" runat="server" /></span>
                    </div>
                    <div style="float: right; margin-right: 23%; margin-bottom: -3%; margin-top: 10px;">
                        <input type="checkbox" runat="server" id="ChkMasterCheck" checked="true" /><b><label
                            style="vertical-align: middle;" for="ChkMasterCheck">
                            Mark All</label></b>
                    </div>
                </div>
                <div id="div_allergy" runat="server" style="position: relative; margin-left: -5%; width: 30%; float: left;
                    margin-top: -28px; border: none;">
                </div>
                <div style="margin-top: 2%;">
                    <asp:Repeater runat="server" ID="RptBillDetails">
                        <HeaderTemplate>
                            <table style="width: 100%; float: left; margin-bottom: 10px;">
                                <tr>
                                    <td>
                                    </td>
                                    <td>
                                        Sample
                                    </td>
                                    <td>
                                        Test
                                    </td>
                                        <td runat="server" id="thsubtest">
                                            Sub
                                        </td>
                                        <td runat="server" id="thoutside">
                                            Outside Test
                                        </td>
                                    <td>
                                        Remarks
                                    </td>
                                    <td>
                                        Sample No
                                    </td>
                                    <td>
                                    </td>
                                    <td>
                                        Duration
                                    </td>
                                    <td>
                                        Container
                                    </td>
                                    <td>
                                        Location
                                    </td>
                                </tr>
                        </HeaderTemplate>
                        <ItemTemplate>
                            <tr data-duration='<%# TrimData(Container.DataItem("calcduration")) %>'>
                                <td>
                                    <%# Container.ItemIndex + 1 %>
                                    <input id="hidSlno" runat="server" type="hidden" value='<%# Container.ItemIndex + 1 %>' />
                                </td>
                                <td style="max-width: 100px; text-overflow: ellipsis; overflow: hidden; white-space: nowrap;"
                                    title='<%# Container.DataItem("Sample") %>'>
                                    <%# Container.DataItem("Sample") %>
                                </td>
                                <td style="max-width: 140px; text-overflow: ellipsis; overflow: hidden; white-space: nowrap;"
                                    class='RemarksFlag' data-value='<%# Container.DataItem("BillRemark") %>' title='<%# Container.DataItem("Main") %>'>
                                    <%# Container.DataItem("Main") %>
                                    <input type="hidden" id="hdnBillRemark" runat="server" value='<%# Container.DataItem("BillRemark") %>' />
                                    <img src="../img/remarks.png" id="imgRemarks" runat="server" class="RemarksFlag"
                                        data-value='<%# Container.DataItem("BillRemark") %>' style="float: right;" />
                                </td>
                                <td style="max-width: 140px; text-overflow: ellipsis; overflow: hidden; white-space: nowrap;"
                                    id="tdsubtest" runat="server" title='<%# Container.DataItem("Sub") %>'>
                                    <%# Container.DataItem("Sub") %>
                                </td>
                                <td runat="server" id="tdoutside">
                                    <input type="checkbox" runat="server" id="chkoutTest" checked='<%# If(Container.DataItem("TSC_TESTOUTSIDE") = "Y", True, False) %>'
                                        disabled='<%# If(IsDBNull(Container.DataItem("SMC_SLNO")), False, True) %>' />
                                    
                                </td>
                                <td>
                                    <textarea runat="server" name="txtRemarks" id="txtRemarks" rows="1" cols="20" placeholder="Remarks"
                                        autocomplete="Off" style="width: 91%; resize: none; text-align: left; padding-right: 2px;"
                                        maxlength="500" disabled='<%# If(IsDBNull(Container.DataItem("SMC_SLNO")), False, True) %>'><%# Container.DataItem("TSC_TESTOUTSIDEREMARKS") %></textarea>
                                </td>
                                <td>
                                    <input type="text" runat="server" style="border: none; width: 71%; background-color: transparent;"
                                        id="txtSampleNo" readonly="readonly" value='<%# Container.DataItem("SMC_SLNO") %>' />
                                    <!---->
                                </td>
                                <td style="text-align: center;">
                                    <input type="checkbox" runat="server" id="ChkGenSlno" class="chkselall" style="margin-bottom: 2%;"
                                        disabled='<%# If(IsDBNull(Container.DataItem("SMC_SLNO")), False, True) %>'
                                        checked='<%# If(IsDBNull(Container.DataItem("SMC_SLNO")), True, False) %>' />
                                </td>
                                <td style="max-width: 100px; text-overflow: ellipsis; overflow: hidden; white-space: nowrap;">
                                    <%# Container.DataItem("Duration") %><%# Container.DataItem("Dur_Type") %>
                                </td>
                                <td id="tdPickup" runat="server">
                                    <%# If(IsDBNull(Container.DataItem("PPC_CONTAINER")), "", Container.DataItem("PPC_CONTAINER")) %>
                                    <input type="hidden" runat="server" id="hidColor" value='<%# Container.DataItem("PPC_COLOR") %>' />
                                </td>
                                <td>
                                    <input type="text" runat="server" id="txtlocation" class="txtloc  Mandatory"
                                        disabled='<%# If(IsDBNull(Container.DataItem("SMC_SLNO")), False, True) %>'
                                        value='<%# Container.DataItem("LABOUTNAME") %>' />
                                    <input type="hidden" runat="server" id="hidLocation" value='<%# Container.DataItem("LABOUTLET") %>' />
                                    <input type="hidden" runat="server" id="hidbmc_slno" value='<%# Container.DataItem("BMC_SLNO") %>' />
                                    <input type="hidden" runat="server" id="hidMainpdcode" value='<%# Container.DataItem("PD_CODE") %>' />
                                    <input type="hidden" runat="server" id="hidpdcodemn" value='<%# Container.DataItem("TSC_MAIN_PDCODESUB") %>' />
                                    <input type="hidden" runat="server" id="hidsubpdcode" value='<%# Container.DataItem("TSC_PDCODESUB") %>' />
                                    <input type="hidden" runat="server" id="hidbmccount" value='<%# Container.DataItem("BMC_CNT") %>' />
                                    <input type="hidden" runat="server" id="hidbmno" value='<%# Container.DataItem("BM_NO") %>' />
                                    <input type="hidden" runat="server" id="hidOuCode" value='<%# Container.DataItem("LABOUTLET") %>' />
                                    <input type="hidden" runat="server" id="hidSmcSlno" value='<%# Container.DataItem("SMC_SLNO") %>' />
                                    <input type="hidden" runat="server" id="hidposttest" value='<%# Container.DataItem("PDC_POSTTEST") %>' />
                                    <input type="hidden" runat="server" id="hidBarcodeChar" value='<%# Container.DataItem("PDC_BARCODECHAR") %>' />
                                    <input type="hidden" runat="server" id="hidProgroupChar" value='<%# Container.DataItem("PG_SAMPCH") %>' />
                                    <input type="hidden" runat="server" id="hidSampleTypeChar" value='<%# Container.DataItem("SMC_SAMPLECHAR") %>' />
                                    <input type="hidden" runat="server" id="hdnsbgrptest" value='<%# Container.DataItem("SBGrptest") %>' />
                                    <input type="hidden" runat="server" id="hidSampleGenerationOrder" value='<%# Container.DataItem("TSN_SAMPLEORDER") %>' />                                    
                                </td>
                            </tr>
                        </ItemTemplate>
                        <FooterTemplate>
                            </table>
                        </FooterTemplate>
                    </asp:Repeater>
                    <input type="hidden" id="hdnSlno" runat="server" value="F" />
                </div>
                <div style="display: none; width: 90%; background-color: #fff;" id="divSample">
                    <asp:Repeater runat="server" ID="RptSample">
                        <HeaderTemplate>
                            <table style="width: 100%; float: left; margin-bottom: 10px;">
                                <tr>
                                    <td style="width: 1%;">
                                    </td>
                                    <td style="width: 33%;">
                                    </td>
                                    <td style="width: 33%;">
                                    </td>
                                    <td style="width: 33%;">
                                    </td>
                                </tr>
                        </HeaderTemplate>
                        <ItemTemplate>
                            <tr>
                                <td style="width: 1%;">
                                    <%# Container.ItemIndex + 1 %>
                                    <input id="hidSlno" runat="server" type="hidden" value='<%# Container.ItemIndex + 1 %>' />
                                </td>
                                <td style="width: 33%;">
                                    <%# TrimData(Container.DataItem("SUB")) %>
                                    <input type="hidden" runat="server" id="hidSubName" value='<%# Container.DataItem("SUB") %>' />
                                </td>
                                <td style="width: 33%;">
                                    <input type="text" runat="server" style="border: none; width: 40%; background-color: transparent;"
                                        id="txtSampleNo" readonly="readonly" value='<%# Container.DataItem("SMC_SLNO") %>' />
                                    <input type="checkbox" runat="server" class="chkAll" id="ChkGenSlno" checked='<%# IIf(Container.DataItem("SMC_MARKED") = "Y", True, False) %>' />
                                    <input type="hidden" runat="server" id="hidsmcmarked" value='<%# Container.DataItem("SMC_MARKED") %>' />
                                </td>
                                <td style="width: 33%;">
                                    <asp:TextBox ID="txtreason" TextMode="MultiLine" runat="server" Style="resize: none;
                                        width: 96%; height: 16px;" MaxLength="250"></asp:TextBox>
                                    <input type="hidden" runat="server" id="hidSampleDate" value='<%# DataBinder.Eval(Container.DataItem, "SMC_DATE", "{0:d/M/yyyy hh:mm:ss tt}") %>' />
                                    <input type="hidden" runat="server" id="hidbmc_slno" value='<%# Container.DataItem("BMC_SLNO") %>' />
                                    <input type="hidden" runat="server" id="hidMainpdcode" value='<%# Container.DataItem("PD_CODE") %>' />
                                    <input type="hidden" runat="server" id="hidsubpdcode" value='<%# Container.DataItem("SMC_TSCPDCODE") %>' />
                                    <input type="hidden" runat="server" id="hidbmccount" value='<%# Container.DataItem("BMC_CNT") %>' />
                                    <input type="hidden" runat="server" id="hidSmcSlno" value='<%# Container.DataItem("SMC_SLNO") %>' />
                                </td>
                            </tr>
                        </ItemTemplate>
                        <FooterTemplate>
                            </table>
                        </FooterTemplate>
                    </asp:Repeater>
                </div>
                <asp:Button runat="server" CssClass="NewButton" ID="BtnDelete" Text=" Delete " Style="padding: 5px;
                    height: 37px; width: 100px; display: none;" TabIndex="5" />
                <div style="display: none; width: 100%; background-color: #FFF;" id="divAccept">
                    <asp:Repeater runat="server" ID="RptAccept">
                        <HeaderTemplate>
                            <table style="width: 100%; float: left; margin-bottom: 10px;">
                                <tr>
                                    <td style="width: 1%;">
                                    </td>
                                    <td style="width: 32%;">
                                        <input type="checkbox" runat="server" id="chkMastSel" clientidmode="Static"
                                            onclick="SelectAllSamples(this);" />Sample
                                    </td>
                                    <td style="width: 5%;">
                                        <input type="checkbox" />Accept
                                    </td>
                                    <td style="width: 30%;">
                                        ColorCode
                                    </td>
                                    <td style="width: 32%;">
                                        Process Group
                                    </td>
                                </tr>
                        </HeaderTemplate>
                        <ItemTemplate>
                            <tr>
                                <td style="width: 1%;">
                                    <%# Container.ItemIndex + 1 %>
                                    <input id="hidSlno" runat="server" type="hidden" value='<%# Container.ItemIndex + 1 %>' />
                                </td>
                                <td style="width: 32%;">
                                    <%# TrimData(Container.DataItem("SUB")) %>
                                    <input type="hidden" runat="server" id="hidSubName" value='<%# Container.DataItem("SUB") %>' />
                                </td>
                                <td style="width: 5%;">
                                    <input type="checkbox" runat="server" id="ChkAccept" class="chkAcc" checked="true" />
                                </td>
                                <td style="width: 30%;">
                                    <input type="text" runat="server" style="border: none; width: 40%; background-color: transparent"
                                        id="txtworkNo" readonly="readonly" />
                                    <input type="hidden" runat="server" id="hidbmc_slno" value='<%# Container.DataItem("BMC_SLNO") %>' />
                                    <input type="hidden" runat="server" id="hidMainpdcode" value='<%# Container.DataItem("PD_CODE") %>' />
                                    <input type="hidden" runat="server" id="hidsubpdcode" value='<%# Container.DataItem("SMC_TSCPDCODE") %>' />
                                    <input type="hidden" runat="server" id="hidbmccount" value='<%# Container.DataItem("BMC_CNT") %>' />
                                    <input type="hidden" runat="server" id="hidSmcSlno" value='<%# Container.DataItem("SMC_SLNO") %>' />
                                </td>
                                <td style="width: 32%;">
                                    <select runat="server" id="selWorkGroup" style="width: 90%;">
                                    </select>
                                </td>
                            </tr>
                        </ItemTemplate>
                        <FooterTemplate>
                            </table>
                        </FooterTemplate>
                    </asp:Repeater>
                </div>
                <script type="text/javascript">
                    var _UserName = '<%=Session("UserName")%>'
                </script>
                <div>
                    <tbody id="tbdybarcode" runat="server">
                        </tbody>
                    <div>
                        <!-- AddAllergyRadFileds-->
                        <img style="width: 23px; float: left;" id="btnAddAlrgy" runat="server" title="Add Allergy"
                            class="NewButton" src="../LabResult/Img/Disease.png" />
                        <div style="float: right; margin-top: 2px;">
                            <asp:Button runat="server" ID="btSave" Text=" Generate " CssClass="NewButton" Style="padding: 5px;
                                height: 30px; min-width: 100px; display: none;" TabIndex="4" />
                            <input type="button" name="PrintButton" class="NewButton eventPreview" runat="server"
                                id="btnPrint" value=" Print[Alt+P] " style="padding: 5px; height: 30px; min-width: 100px; display: none;"
                                tabindex="5" accesskey="P" />
                            <input type="button" name="PrintButton" class="NewButton eventPreview" runat="server"
                                id="btnDosPrint" value="Dos Print " style="padding: 5px; height: 30px; min-width: 100px; display: none;"
                                tabindex="5" />
                            <input type="button" name="BarCodeButton" class="NewButton eventbarcode" runat="server"
                                id="btnbarCode" value=" BarCode [Alt+B] " style="display: none;" tabindex="5" accesskey="B" />
                            <input type="button" name="btnTempButton" class="NewButton eventgenerate" runat="server"
                                id="btnTempButton" value=" Generate [Alt+G]" style="padding: 5px; height: 30px;
                                min-width: 100px;" tabindex="5" onclick="GenerateSample(this);" accesskey="G"
                                autofocus />
                            <input type="button" name="AcceptButton" class="NewButton evetaccept" runat="server"
                                id="btnAccept" value=" Accept [Alt+A] " style="padding: 5px; height: 30px; width: 100px; display: none;"
                                tabindex="5" accesskey="A" />
                            <input type="button" id="btndel" class="NewButton eventdelete" runat="server" style="display: none;" value="Delete [Alt+L]" accesskey="L" />
                            <input type="hidden" id="hdndurations" runat="server" />
                            <input type="hidden" id="hdnmaxduration" runat="server" />
                            <input type="button" id="btnDummyNew" runat="server" class="NewButton" style="padding: 5px;
                                height: 30px; width: 100px; display: none;" value="Delete" />
                        </div>
                    </div>
                    <div id="divExpTime" runat="server" style="width: 23%; float: right; background-color: rgba(154, 153, 150, 0.94);
                        position: relative; margin-top: -4px; margin-right: 27px; padding: 3px; text-align: left;
                        display: none; line-height: 7px;">
                        <span runat="server" style="">
                            <label style="color: #dcdcdc;">
                                Expected delivery time</label><br />
                            <label id="lblExpTime" runat="server" style="color: white; font-size: 16px; font-weight: bold;
                                line-height: 18px; margin-top: 3px; display: block;">
                            </label>
                        </span>
                    </div>
                </div>
                
                <iframe id="AddAlleryFrame" style="width: 100%; display: none"></iframe>
                <input type="button" runat="server" id="btnRefresh" style="display: none;" />
                <input type="button" runat="server" id="btndummy" style="display: none;" />
            </ContentTemplate>
            <Triggers>
                <asp:AsyncPostBackTrigger ControlID="btnPrint" EventName="ServerClick" />
                <asp:AsyncPostBackTrigger ControlID="btndummy" EventName="ServerClick" />
                <asp:AsyncPostBackTrigger ControlID="btnRefresh" EventName="ServerClick" />
            </Triggers>
        </asp:UpdatePanel>
        <iframe id="SamplePreviewFrame" style="display: none; width: auto;"></iframe>
    </div>
    <!--SummaryDiv"-->
    </form>
</body>
</html>
