Imports System.Configuration
Imports System.Globalization
Imports System.Web
Imports System.Web.Services
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain

Partial Class LabResult_SampleCollectionInterface
    Inherits System.Web.UI.Page
    Dim _genFun As New GenFunction
    ''' <summary>
    ''' One business-layer instance serves the whole page request and is reused by Page_Load,
    ''' GetBillDetailsByBillNo, GenerateSampleNumber and LoadSampleCollectionGrid. The shared web
    ''' methods below create their own instances because they run without a page object.
    ''' </summary>
    Dim _SampleCollectionBLL As New SampleCollectionBLL
    Dim billSlno As String 'global variable for Bill Slno received from Query string- Being used for Reload procedure grid while Deleting sample number
    Public AuthReq As String 'global variable for checking whether authorization is required for accepting sample
    Public AcceptanceRequired As String    'global variable for checking whether accept screen activated in Lab Parameter
    Public WorkListRequired As String    'global variable for checking whether WorkList screen activated in Lab Parameter
    Public BarCodePopup As String    'global variable for checking whether barcode popup activated in Lab Parameter
    Public GroupWiseView As String  'global variable GroupWiseView from LAB parameter(If available display procedures as per procedure group or else as sample wise group and subtest)
    ''' <summary>
    ''' Page_Load sets this on every request, and btnDummyNew_ServerClick sets it again. It comes
    ''' from the session lab code, or from a lookup on the hospital code when that session value is
    ''' missing. Postback handlers run after Page_Load, so they always see the resolved value.
    ''' </summary>
    Private LabOutlet As String = ""
    ''' <summary>
    ''' Lab-parameter setting that GenerateSampleNumber switches on. "T" uses the barcode character,
    ''' falling back to the sample-type character. "N" uses the barcode character, falling back to
    ''' the procedure-group character. Any other value uses only the barcode character.
    ''' </summary>
    Private SampNoGenType As String = ""
    Private blocksample As String = ""
    'Page Load Event
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Everything in this block runs on every request, postbacks included, so the
        ' parameter-backed fields are fresh before any button handler reads them. Any exception is
        ' logged, and the page still renders with whatever was set up to that point.
        Try
            ' A lab code already chosen in the session wins. Otherwise the outlet is looked up
            ' from the hospital code, and that value is used for the parameter lookup and the
            ' acceptance grid.
            If IsNothing(Session("LbCode")) Then
                LabOutlet = New LabResultBLL().GetLabOutLet(Session("HoCode").ToString().Trim()).Trim
            Else
                LabOutlet = Session("LbCode").ToString()
            End If
            Dim objLab As Object
            ' objLab is declared As Object, so the property reads in the With block are resolved
            ' at run time. If no parameters come back, the public flags stay Nothing and the
            ' private ones stay empty, so the later comparisons against "Y" and "N" do not match.
            objLab = New LabResultBLL().GetLabParameter(CStr(Session("HoCode")), LabOutlet)

            If Not IsNothing(objLab) Then
                With (objLab)
                    ' The sample-collection flag goes into a hidden field for client script, and
                    ' the same value drives AcceptanceRequired on the server.
                    hidSampCollRequired.Value = .SCRequired
                    AcceptanceRequired = .SCRequired
                    WorkListRequired = .WorkListRequired
                    BarCodePopup = .BacodeQtyFromProgroup
                    GroupWiseView = .GroupwiseView
                    SampNoGenType = .SampNoGenType
                    blocksample = .blcksampleforpendingopbill
                End With
            End If
            '#Region "Patient Information"
            Dim pt_No As String = ""
            ' Request(...) looks in the query string, form, cookies and server variables, so a
            ' missing Pt_No gives Nothing and the patient section is skipped.
            If Not IsNothing(Request("Pt_No")) Then
                pt_No = Request("Pt_No")
            End If
            ' With a patient number, the header is filled from patient records and the number is
            ' kept in hdnptno. ExecuteLabProcedure then receives the trimmed bill serial, or an
            ' empty string when Bsno is absent, through the two-argument If. With only BillNo it
            ' runs with an empty patient number, and with neither parameter it is not called.
            If pt_No.Trim.Length > 0 Then
                LoadPatientInfo(Request("Pt_No").Trim())
                hdnptno.Value = Request("Pt_No").Trim()

                _SampleCollectionBLL.ExecuteLabProcedure(Request("Pt_No"), If(Request("Bsno"), "").Trim())
            ElseIf Not IsNothing(Request("BillNo")) Then
                _SampleCollectionBLL.ExecuteLabProcedure("", If(Request("Bsno"), "").Trim())
            End If

            '#End Region

            '#Region "Bill Details"
            If Not IsNothing(Request("Bsno")) Then
                If Not IsNothing(Request("Bsno")) Then
                    billSlno = Request("Bsno").Trim()
                Else
                    billSlno = ""
                End If
                ' Bill details are bound only on the first request; on postbacks the repeater
                ' comes back from view state and the handlers rebind it when needed.
                ' FillProcedures must run before GetBillDetailsByBillNo because it writes
                ' Session("PgCode"), the procedure-group filter passed to the bill query. It is
                ' skipped when hdnNSCode already carries a selection.
                If Not IsPostBack Then
                    If hdnNSCode.Value.Trim.Length = 0 Then
                        FillProcedures()
                    End If
                    GetBillDetailsByBillNo(Request("BillNo").Trim(), billSlno, Session("PgCode"))
                End If
            End If
            '#End Region
            If Not IsPostBack Then
                ' Both grids filter on hidbmcslno, which GetBillDetailsByBillNo fills from the
                ' first grouped bill row. These calls must therefore stay after the bill-details
                ' block.
                LoadSampleCollectionGrid(hidbmcslno.Value)
                LoadDataForAcceptance(hidbmcslno.Value, LabOutlet)

            End If

            Dim dtUserMenu As DataTable
            Dim menucode As Integer
            ' Reads the user's LR menu entries. A row whose unique id is SAMPLEACCEPTFROM_SAMPCOLL
            ' makes the accept button display inline.
            dtUserMenu = New MenuBLL().GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "LR", "S", "")
            If Not IsNothing(dtUserMenu) AndAlso dtUserMenu.Rows.Count > 0 Then
                menucode = dtUserMenu.Select("[CMENU_UNIQUEID]='SAMPLEACCEPTFROM_SAMPCOLL'").Count
                If menucode > 0 Then
                    btnAccept.Style.Add("display", "inline")
                End If
            End If
            ' This runs after the menu check. Whenever the lab parameter is "Y" or "N", the button
            ' ends up hidden even for users who hold the menu entry. Any other value, including
            ' Nothing when no parameters were found, leaves the menu check's result in place.
            If AcceptanceRequired = "Y" Or AcceptanceRequired = "N" Then
                btnAccept.Style.Add("display", "none")
            End If
            ' The page keeps this in the public AuthReq field. UpdateAccept reads the same setting
            ' again on its own, because shared web methods cannot reach page fields.
            AuthReq = New SampleCollectionBLL().GetSampleAcceptAutorization(Session("HoCode").ToString())
            '#Region "GET BILL DETAILS PARAMETER"
            Dim BillParameter As String
            BillParameter = New LabResultBLL().GetSampleCollectParam()

            '#End Region
            '#Region "Get Bill Details"
            Dim strbillno As String = ""
            If Not IsNothing(BillParameter) Then
                If Not IsNothing(Request("Bsno")) Then
                    billSlno = Request("Bsno").Trim()
                    ' The bill serial becomes a quoted SQL literal with embedded single quotes
                    ' doubled; for example, 12'3 becomes '12''3'. Without Bsno the parameter query
                    ' receives an empty string.
                    strbillno = "'" & Request("Bsno").Trim().Replace("'", "''") & "'"
                End If
                Dim dt As DataTable
                dt = New SampleCollectionBLL().GetBillDetailsParam(strbillno, Session("HoCode"))
                If Not IsNothing(dt) AndAlso dt.Rows.Count > 0 Then
                    Dim OPCslno = dt.Rows(0)("OPC_SLNO")
                    Dim CashCredit = dt.Rows(0)("BMC_CACR")
                    Dim OPorIP = dt.Rows(0)("BMC_ER")
                    ' An OP credit bill ("O" in BMC_CACR, "N" in BMC_ER) that has no OPC_SLNO yet
                    ' counts as not consolidated. If the collect parameter is "Y", the four action
                    ' buttons get the disabled attribute and a script disables every input. Exit
                    ' Sub then leaves Page_Load, skipping the Accepeted handling, the DOS-print
                    ' visibility, the visit lookup and the loadEachDuration script. Otherwise the
                    ' warning only appears on a first load without an Accepeted value, because Len
                    ' of a missing parameter is 0.
                    If (IsDBNull(OPCslno)) And (CashCredit = "O") And (OPorIP = "N") Then
                        If BillParameter = "Y" Then
                            _genFun.RunScript(Me, "ShowError('Warning','Consolidate bill is not generated. please generate the bill to continue.');", True)
                            btnTempButton.Attributes.Add("disabled", "disabled")
                            btnAccept.Attributes.Add("disabled", "disabled")
                            btnPrint.Attributes.Add("disabled", "disabled")
                            btnDosPrint.Attributes.Add("disabled", "disabled")
                            _genFun.RunScript(Me, "$('input').prop('disabled',true);", True)
                            Exit Sub
                        ElseIf (Not IsPostBack) And (Len(Request("Accepeted")) = 0) Then
                            _genFun.RunScript(Me, "ShowError('Warning','Consolidate bill is not generated.');", True)

                        End If
                    End If
                End If
            End If
            '#End Region
            If Not IsNothing(Request("Accepeted")) Then
                ' A caller that reports the samples as already accepted gets the accept button
                ' disabled, whatever the grids decided earlier.
                If Request("Accepeted") = "Y" Then
                    btnAccept.Attributes.Add("disabled", "disabled")
                End If
            End If

            Dim dosprint As Integer = 0
            ' The DosPrintInSample app setting controls the button: 0 hides the DOS print button
            ' and any other integer shows it.
            dosprint = CInt(ConfigurationManager.AppSettings("DosPrintInSample"))
            If dosprint = 0 Then
                btnDosPrint.Visible = False
            Else
                btnDosPrint.Visible = True
            End If

            ' Runs last, so the visit fields are filled even when the bill checks above only
            ' warned.
            getvisitno()
        Catch ex As Exception
            _genFun.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
        ' This sits outside the Try, so it runs even after a logged exception. It does not run
        ' after the Exit Sub taken for an unconsolidated bill.
        _genFun.RunScript(Me, "loadEachDuration();", True)
    End Sub
    ''' <summary>
    ''' Copies the patient's latest visit number and date into hidden fields. Each field is left
    ''' untouched when its column is null, when no row comes back or when Pt_No is absent. Failures
    ''' are only logged.
    ''' </summary>
    Private Sub getvisitno()
        Try
            If Not IsNothing(Request("Pt_No")) Then
                Dim pt_No As String = Request("Pt_No")
                Dim dt As DataTable
                dt = New LabResultBLL().GetLastVisitNo(pt_No.Trim())
                If dt.Rows.Count > 0 Then
                    If Not IsDBNull(dt.Rows(0)("vsc_slno")) Then
                        hdnvisitno.Value = dt.Rows(0)("vsc_slno").ToString()
                    End If
                    If Not IsDBNull(dt.Rows(0)("vsd_date")) Then
                        hdnvisitdate.Value = dt.Rows(0)("vsd_date")
                    End If
                End If
            End If
        Catch ex As Exception
            _genFun = New GenFunction
            _genFun.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ' Save Button Click event
    Protected Sub btSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btSave.Click

        ' Save runs after Page_Load, which does not rebind RptBillDetails on a postback.
        ' GenerateSampleNumber therefore reads the checkbox and hidden-field states the browser
        ' posted back.
        GenerateSampleNumber()

    End Sub
    'Deleting a row
    Protected Sub BtnDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnDelete.Click
        ' Redraws the sample repeater from the table LoadSampleCollectionGrid stored in view
        ' state, without querying the database again.
        Dim dtsampdata As DataTable
        dtsampdata = ViewState("Sample")
        RptSample.DataSource = dtsampdata
        RptSample.DataBind()
    End Sub
    '#Region "Load PatientInfo"

    Private Sub LoadPatientInfo(Optional ByVal PatCode As String = "")
        Dim patAge As String = ""
        Dim patGender As String = ""
        Dim patName As String
        Dim dtPatient As DataTable
        Dim objPatient As PatientBLL
        Dim objInPatient As InPatientBLL
        objPatient = New PatientBLL
        objInPatient = New InPatientBLL
        dtPatient = New DataTable
        Try
            If PatCode.Length > 0 Then
                dtPatient = objPatient.GetPatientById(PatCode, "", "", "", "")
                patName = StrConv(dtPatient.Rows(0)("PTC_PTNAME"), VbStrConv.ProperCase)
                ' Maps the sex code: "M" to Male, "F" to Female, "T" to Transgender, and any other
                ' value to Others.
                patGender = If(dtPatient.Rows(0)("PTC_SEX") = "M", "Male", If(dtPatient.Rows(0)("PTC_SEX") = "F", "Female", If(dtPatient.Rows(0)("PTC_SEX") = "T", "Transgender", "Others")))

                ' Each age part above zero is appended with its unit, separated by spaces. For
                ' example, 5 years, 3 months and 0 days give "5Y 3M", and 0, 0 and 12 give "12D".
                If dtPatient.Rows(0)("PTN_YEARAGE") > 0 Then
                    If patAge <> "" Then
                        patAge = patAge & " / "
                    End If
                    patAge = patAge & dtPatient.Rows(0)("PTN_YEARAGE") & "Y"
                End If
                If dtPatient.Rows(0)("PTN_MONTHAGE") > 0 Then
                    If patAge <> "" Then
                        patAge = patAge & " "
                    End If
                    patAge = patAge & dtPatient.Rows(0)("PTN_MONTHAGE") & "M"
                End If
                If dtPatient.Rows(0)("PTN_DAYAGE") > 0 Then
                    If patAge <> "" Then
                        patAge = patAge & " "
                    End If
                    patAge = patAge & dtPatient.Rows(0)("PTN_DAYAGE") & "D"
                End If
                Div_Patient_Name.InnerText = patName
                Div_Age.InnerText = patAge
                Div_Gender.InnerText = patGender
                ' The doctor code is copied only when present, so a patient without one keeps
                ' hdnDocode's previous value.
                If Not IsDBNull(dtPatient.Rows(0)("DO_CODE")) Then
                    hdnDocode.Value = dtPatient.Rows(0)("DO_CODE")
                End If
                ' Allergy
                Dim strB As New System.Text.StringBuilder
                Dim objPATREGMASBLL As New AllergiesBLL
                Dim dtPatDrugAllergy As New DataTable
                Dim dtPatDrugAllergyXclude As DataTable

                If Not IsDBNull(PatCode) Then
                    ' Two lookups use the same patient and numeric argument and differ only in the
                    ' "D" and "X" type codes. The flag markup is built when either returns rows;
                    ' otherwise div_allergy is set to an empty string.
                    dtPatDrugAllergy = objPATREGMASBLL.RetrieveAsDt(PatCode, 50, "D")
                    dtPatDrugAllergyXclude = objPATREGMASBLL.RetrieveAsDt(PatCode, 50, "X")
                    If (Not IsNothing(dtPatDrugAllergy) And dtPatDrugAllergy.Rows.Count > 0) Or (Not IsNothing(dtPatDrugAllergyXclude) And dtPatDrugAllergyXclude.Rows.Count > 0) Then
                        strB.AppendLine("<div runat='server' id='divAllergyIndications' class='AllergyFlag'>")
                        strB.AppendLine("<div " & If(IsDBNull(PatCode), "style='display:none'", "") & "")
                        ' The patient number is HTML-encoded because it is written inside an
                        ' attribute value of raw markup.
                        strB.AppendLine("data-allergyptno='" & HttpUtility.HtmlEncode(PatCode) & "' id='divAllergy' title='Allergy'>")
                        strB.AppendLine(
                            "<img id='imgAllergy' class='Allergy' src='../img/AlergyRed.png' alt='allergy img'")
                        strB.AppendLine("height='20px'>")
                        strB.AppendLine("</div>")
                        strB.AppendLine("</div>")

                    End If
                End If
                div_allergy.InnerHtml = strB.ToString
                ' The IP/OP indicator from the query string is kept in a hidden field only when it
                ' is supplied.
                If Not IsNothing(Request("IPOP")) Then
                    hdnIPOP.Value = Request("IPOP")
                End If
            End If
        Catch ex As Exception
            _genFun = New GenFunction
            _genFun.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    '#End Region
    '#Region "Get Bill Details"

    Private Sub GetBillDetailsByBillNo(ByVal BillNo As String, Optional ByVal BillSlnoValue As String = "", Optional ByVal PgCodes As String = "")
        Dim pdsubcode As String = ""
        Dim mainpdcode As String = ""
        Dim mainpdcode_prev As String = ""
        Try
            _genFun.CheckSession()
            Dim dtBillDetails As New DataTable
            Dim dtrow As DataRow = Nothing
            If PgCodes.IndexOf("'") < 0 Then
                ' A plain list such as 01,05 becomes '01','05', and an empty value becomes ''. A
                ' value that already contains a quote, as the Session("PgCode") written by
                ' FillProcedures does, is passed unchanged.
                PgCodes = "'" + PgCodes.Replace(",", "','") + "'"
            End If
            ' A from=Sample request forces the sample-wise "N" layout in the query. A missing or
            ' blank from uses the lab's GroupWiseView.
            If IsNothing(Request("from")) Then
                dtBillDetails = _SampleCollectionBLL.GetBillDetailsByBillNo(BillNo, BillSlnoValue, Session("HoCode").ToString.Trim, PgCodes, GroupWiseView)

            ElseIf Request("from").Trim.Length > 0 Then
                If Request("from") = "Sample" Then
                    dtBillDetails = _SampleCollectionBLL.GetBillDetailsByBillNo(BillNo, BillSlnoValue, Session("HoCode").ToString.Trim, PgCodes, "N")
                Else
                    dtBillDetails = _SampleCollectionBLL.GetBillDetailsByBillNo(BillNo, BillSlnoValue, Session("HoCode").ToString.Trim, PgCodes, GroupWiseView)
                End If
            Else
                dtBillDetails = _SampleCollectionBLL.GetBillDetailsByBillNo(BillNo, BillSlnoValue, Session("HoCode").ToString.Trim, PgCodes, GroupWiseView)

            End If

            Dim dtExistingBill As DataTable
            Dim dtGrouping As DataTable
            Dim dvdtBill As DataView
            ' Adds a minutes column. "D" durations are multiplied by 1440, "H" durations by 60,
            ' and anything else is taken as minutes; for example, 2 D gives 2880 and 3 H gives
            ' 180. Rows whose Dur_Type is null keep a null calcduration.
            dtBillDetails.Columns.Add("calcduration")
            If dtBillDetails.Rows.Count > 0 Then
                For k As Integer = 0 To dtBillDetails.Rows.Count - 1
                    dtrow = dtBillDetails.Rows(k)
                    If Not IsDBNull(dtBillDetails.Rows(k)("Dur_Type")) Then
                        If dtBillDetails.Rows(k)("Dur_Type") = "D" Then
                            dtrow("calcduration") = ((dtrow("Duration") * 24) * 60)
                        ElseIf dtBillDetails.Rows(k)("Dur_Type") = "H" Then
                            dtrow("calcduration") = (dtrow("Duration") * 60)
                        Else
                            dtrow("calcduration") = dtrow("Duration")
                        End If
                    End If
                Next
                dvdtBill = New DataView(dtBillDetails)
                ' Holds the distinct patient and bill header values. Only the first row is read,
                ' so if the query spans several bill serials the header shows the first one
                ' returned.
                dtGrouping = dvdtBill.ToTable(True, "PT_NO", "PTC_NAME", "PREFIX", "BMD_DATE", "PTN_YEARAGE", "PTN_MONTHAGE", "PTN_DAYAGE", "PTC_SEX", "BMC_SLNO")
                Dim patGender As String = ""
                Dim patAge As String = ""
                Dim patName As String
                ' Same sex mapping and space-joined age parts as LoadPatientInfo, but taken from
                ' the bill rows, so a bill-only request still gets a patient header.
                patGender = If(dtGrouping.Rows(0)("PTC_SEX") = "M", "Male", If(dtGrouping.Rows(0)("PTC_SEX") = "F", "Female", If(dtGrouping.Rows(0)("PTC_SEX") = "T", "Transgender", "Others")))
                If dtGrouping.Rows(0)("PTN_YEARAGE") > 0 Then
                    If patAge <> "" Then
                        patAge = patAge & " / "
                    End If
                    patAge = patAge & dtGrouping.Rows(0)("PTN_YEARAGE") & "Y"
                End If
                If dtGrouping.Rows(0)("PTN_MONTHAGE") > 0 Then
                    If patAge <> "" Then
                        patAge = patAge & " "
                    End If
                    patAge = patAge & dtGrouping.Rows(0)("PTN_MONTHAGE") & "M"
                End If
                If dtGrouping.Rows(0)("PTN_DAYAGE") > 0 Then
                    If patAge <> "" Then
                        patAge = patAge & " "
                    End If
                    patAge = patAge & dtGrouping.Rows(0)("PTN_DAYAGE") & "D"
                End If
                Div_Bill_No.InnerText = BillNo.ToString
                ' CDate parses the stored date text with the current culture, and the result is
                ' then shown as dd/MM/yyyy in the invariant culture.
                Div_Bill_Date.InnerText = CDate(dtGrouping.Rows(0)("BMD_DATE").ToString()).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
                ' The prefix loses its dots and gets a single ". " before the name, and the whole
                ' string is then proper-cased. For example, prefix "MR." and name "ABC K" give
                ' "Mr. Abc K".
                patName = StrConv((dtGrouping.Rows(0)("PREFIX").ToString().Replace(".", "") & ". " & dtGrouping.Rows(0)("PTC_NAME")), VbStrConv.ProperCase)
                Div_Patient_Name.InnerText = patName
                Div_Gender.InnerText = patGender
                Div_Age.InnerText = patAge
                Div_Patient_No.InnerText = dtGrouping.Rows(0)("PT_NO").ToString()
                ' Set from the first grouped row. The sample grid, the acceptance grid, the
                ' pre-tick logic below and GenerateSampleNumber all filter on this value.
                hidbmcslno.Value = dtGrouping.Rows(0)("BMC_SLNO").ToString()

                ' The "N" (or from=Sample) and "Y" layouts take the same distinct column set
                ' straight from the query rows; they differ only by the view flag passed to the
                ' query. Any other GroupWiseView value falls through to the manual collapse below.
                If (GroupWiseView = "N") Or ((Request("from") <> "") And (Request("from") = "Sample")) Then
                    dvdtBill = New DataView(dtBillDetails)
                    dtExistingBill = dvdtBill.ToTable(True, "Sample", "Main", "Sub", "TSC_MAIN_PDCODESUB", "SBGrptest", "TSC_TESTOUTSIDE", "SMC_SLNO", "TSC_TESTOUTSIDEREMARKS", "Dur_Type", "PPC_CONTAINER", "PPC_COLOR", "LABOUTNAME", "LABOUTLET", "BMC_SLNO", "PD_CODE", "TSC_PDCODESUB", "BMC_CNT", "BM_NO", "PDC_POSTTEST", "PDC_BARCODECHAR", "PG_SAMPCH", "SMC_SAMPLECHAR", "calcduration", "Duration", "TSN_SAMPLEORDER", "BILLREMARK")
                ElseIf GroupWiseView = "Y" Then
                    dvdtBill = New DataView(dtBillDetails)
                    dtExistingBill = dvdtBill.ToTable(True, "Sample", "Main", "Sub", "TSC_MAIN_PDCODESUB", "SBGrptest", "TSC_TESTOUTSIDE", "SMC_SLNO", "TSC_TESTOUTSIDEREMARKS", "Dur_Type", "PPC_CONTAINER", "PPC_COLOR", "LABOUTNAME", "LABOUTLET", "BMC_SLNO", "PD_CODE", "TSC_PDCODESUB", "BMC_CNT", "BM_NO", "PDC_POSTTEST", "PDC_BARCODECHAR", "PG_SAMPCH", "SMC_SAMPLECHAR", "calcduration", "Duration", "TSN_SAMPLEORDER", "BILLREMARK")
                Else
                    ' The table is built by hand so sub-group rows can be collapsed and flagged in
                    ' SBGrptest before the distinct projection.
                    Dim dtnew As New DataTable
                    dtnew.Columns.Add("Sample")
                    dtnew.Columns.Add("Main")
                    dtnew.Columns.Add("Main2")
                    dtnew.Columns.Add("TSC_MAIN_PDCODESUB")
                    dtnew.Columns.Add("Sub")
                    dtnew.Columns.Add("TSC_TESTOUTSIDE")
                    dtnew.Columns.Add("SMC_SLNO")
                    dtnew.Columns.Add("TSC_TESTOUTSIDEREMARKS")
                    dtnew.Columns.Add("Dur_Type")
                    dtnew.Columns.Add("PPC_CONTAINER")
                    dtnew.Columns.Add("PPC_COLOR")
                    dtnew.Columns.Add("LABOUTNAME")
                    dtnew.Columns.Add("LABOUTLET")
                    dtnew.Columns.Add("BMC_SLNO")
                    dtnew.Columns.Add("PD_CODE")
                    dtnew.Columns.Add("TSC_PDCODESUB")
                    dtnew.Columns.Add("BMC_CNT")
                    dtnew.Columns.Add("BM_NO")
                    dtnew.Columns.Add("PDC_POSTTEST")
                    dtnew.Columns.Add("PDC_BARCODECHAR")
                    dtnew.Columns.Add("PG_SAMPCH")
                    dtnew.Columns.Add("SMC_SAMPLECHAR")
                    dtnew.Columns.Add("calcduration")
                    dtnew.Columns.Add("Duration")
                    dtnew.Columns.Add("SBGrptest")
                    dtnew.Columns.Add("TSN_SAMPLEORDER")
                    dtnew.Columns.Add("BILLREMARK")
                    For x As Integer = 0 To dtBillDetails.Rows.Count - 1
                        mainpdcode = dtBillDetails.Rows(x)("PD_CODE")
                        pdsubcode = dtBillDetails.Rows(x)("TSC_MAIN_PDCODESUB")

                        dtrow = dtnew.NewRow
                        ' A row whose PD_CODE equals its TSC_MAIN_PDCODESUB is copied as a plain
                        ' row with SBGrptest blank. Otherwise only the first row of each
                        ' consecutive run sharing a TSC_MAIN_PDCODESUB is kept, labelled with
                        ' Main2 and flagged "Y". For example, for sub-group codes G1, G1, G2: the
                        ' first G1 is added, the second is skipped because mainpdcode_prev is G1,
                        ' and G2 is added. The rows must arrive grouped by sub-group for the
                        ' collapse to work.
                        If mainpdcode = pdsubcode Then
                            dtrow("Main") = dtBillDetails.Rows(x)("Main")
                            dtrow("Sample") = dtBillDetails.Rows(x)("Sample")
                            dtrow("TSC_MAIN_PDCODESUB") = dtBillDetails.Rows(x)("TSC_MAIN_PDCODESUB")
                            dtrow("Sub") = dtBillDetails.Rows(x)("Sub")
                            dtrow("TSC_TESTOUTSIDE") = dtBillDetails.Rows(x)("TSC_TESTOUTSIDE")
                            dtrow("SMC_SLNO") = dtBillDetails.Rows(x)("SMC_SLNO")
                            dtrow("TSC_TESTOUTSIDEREMARKS") = dtBillDetails.Rows(x)("TSC_TESTOUTSIDEREMARKS")
                            dtrow("Dur_Type") = dtBillDetails.Rows(x)("Dur_Type")
                            dtrow("PPC_CONTAINER") = dtBillDetails.Rows(x)("PPC_CONTAINER")
                            dtrow("PPC_COLOR") = dtBillDetails.Rows(x)("PPC_COLOR")
                            dtrow("LABOUTNAME") = dtBillDetails.Rows(x)("LABOUTNAME")
                            dtrow("LABOUTLET") = dtBillDetails.Rows(x)("LABOUTLET")
                            dtrow("BMC_SLNO") = dtBillDetails.Rows(x)("BMC_SLNO")
                            dtrow("PD_CODE") = dtBillDetails.Rows(x)("PD_CODE")
                            dtrow("TSC_PDCODESUB") = dtBillDetails.Rows(x)("TSC_PDCODESUB")
                            dtrow("BMC_CNT") = dtBillDetails.Rows(x)("BMC_CNT")
                            dtrow("BM_NO") = dtBillDetails.Rows(x)("BM_NO")
                            dtrow("PDC_POSTTEST") = dtBillDetails.Rows(x)("PDC_POSTTEST")
                            dtrow("PDC_BARCODECHAR") = dtBillDetails.Rows(x)("PDC_BARCODECHAR")
                            dtrow("PG_SAMPCH") = dtBillDetails.Rows(x)("PG_SAMPCH")
                            dtrow("SMC_SAMPLECHAR") = dtBillDetails.Rows(x)("SMC_SAMPLECHAR")
                            dtrow("calcduration") = dtBillDetails.Rows(x)("calcduration")
                            dtrow("Duration") = dtBillDetails.Rows(x)("Duration")
                            dtrow("SBGrptest") = ""
                            dtrow("TSN_SAMPLEORDER") = dtBillDetails.Rows(x)("TSN_SAMPLEORDER")
                            dtrow("BILLREMARK") = dtBillDetails.Rows(x)("BILLREMARK")
                            dtnew.Rows.Add(dtrow)
                        ElseIf mainpdcode_prev <> pdsubcode Then
                            dtrow("Main") = dtBillDetails.Rows(x)("Main2")
                            dtrow("Sample") = dtBillDetails.Rows(x)("Sample")
                            dtrow("TSC_MAIN_PDCODESUB") = dtBillDetails.Rows(x)("TSC_MAIN_PDCODESUB")
                            dtrow("Sub") = dtBillDetails.Rows(x)("Sub")
                            dtrow("TSC_TESTOUTSIDE") = dtBillDetails.Rows(x)("TSC_TESTOUTSIDE")
                            dtrow("SMC_SLNO") = dtBillDetails.Rows(x)("SMC_SLNO")
                            dtrow("TSC_TESTOUTSIDEREMARKS") = dtBillDetails.Rows(x)("TSC_TESTOUTSIDEREMARKS")
                            dtrow("Dur_Type") = dtBillDetails.Rows(x)("Dur_Type")
                            dtrow("PPC_CONTAINER") = dtBillDetails.Rows(x)("PPC_CONTAINER")
                            dtrow("PPC_COLOR") = dtBillDetails.Rows(x)("PPC_COLOR")
                            dtrow("LABOUTNAME") = dtBillDetails.Rows(x)("LABOUTNAME")
                            dtrow("LABOUTLET") = dtBillDetails.Rows(x)("LABOUTLET")
                            dtrow("BMC_SLNO") = dtBillDetails.Rows(x)("BMC_SLNO")
                            dtrow("PD_CODE") = dtBillDetails.Rows(x)("PD_CODE")
                            dtrow("TSC_PDCODESUB") = dtBillDetails.Rows(x)("TSC_PDCODESUB")
                            dtrow("BMC_CNT") = dtBillDetails.Rows(x)("BMC_CNT")
                            dtrow("BM_NO") = dtBillDetails.Rows(x)("BM_NO")
                            dtrow("PDC_POSTTEST") = dtBillDetails.Rows(x)("PDC_POSTTEST")
                            dtrow("PDC_BARCODECHAR") = dtBillDetails.Rows(x)("PDC_BARCODECHAR")
                            dtrow("PG_SAMPCH") = dtBillDetails.Rows(x)("PG_SAMPCH")
                            dtrow("SMC_SAMPLECHAR") = dtBillDetails.Rows(x)("SMC_SAMPLECHAR")
                            dtrow("calcduration") = dtBillDetails.Rows(x)("calcduration")
                            dtrow("Duration") = dtBillDetails.Rows(x)("Duration")
                            dtrow("SBGrptest") = "Y"
                            dtrow("TSN_SAMPLEORDER") = dtBillDetails.Rows(x)("TSN_SAMPLEORDER")
                            dtrow("BILLREMARK") = dtBillDetails.Rows(x)("BILLREMARK")
                            dtnew.Rows.Add(dtrow)
                        End If
                        ' Updated after every row, plain ones included, so a plain row between two
                        ' runs of the same sub-group starts a new run.
                        mainpdcode_prev = pdsubcode
                    Next
                    Dim dvdtBillnew As New DataView(dtnew)
                    ' The distinct projection then drops any exact duplicates left in the
                    ' hand-built table.
                    dtExistingBill = dvdtBillnew.ToTable(True, "Sample", "Main", "Sub", "TSC_MAIN_PDCODESUB", "TSC_TESTOUTSIDE", "SMC_SLNO", "TSC_TESTOUTSIDEREMARKS", "Dur_Type", "PPC_CONTAINER", "PPC_COLOR", "LABOUTNAME", "LABOUTLET", "BMC_SLNO", "PD_CODE", "TSC_PDCODESUB", "BMC_CNT", "BM_NO", "PDC_POSTTEST", "PDC_BARCODECHAR", "PG_SAMPCH", "SMC_SAMPLECHAR", "calcduration", "Duration", "SBGrptest", "TSN_SAMPLEORDER", "BILLREMARK")
                End If
                RptBillDetails.DataSource = dtExistingBill
                RptBillDetails.DataBind()
                Dim Sample As Integer = 0
                ' Counts rows of this bill serial that still have no sample number. If any exist,
                ' the generate button is enabled and the delete button hidden. If every row has a
                ' number, generation is disabled and delete is shown.
                Sample = dtBillDetails.Select("[BMC_SLNO]='" + hidbmcslno.Value + "' AND [SMC_SLNO] IS NULL").Count
                If Sample > 0 Then
                    btnTempButton.Disabled = False
                    btndel.Visible = False
                Else
                    btnTempButton.Disabled = True
                    btndel.Visible = True
                End If
            Else
                ' An empty result is bound as-is, so the repeater empties and the header keeps its
                ' earlier values.
                RptBillDetails.DataSource = dtBillDetails
                RptBillDetails.DataBind()
            End If
            ' Get Generated Sample Count
            Dim count As Integer = 0
            Dim indexPdCode As New ArrayList
            Dim dr_temp() As DataRow
            Dim PdCod As String
            Dim MinSampleOrder As Integer = 0
            Dim MaxSampleOrder As Integer
            ' Pre-ticking suggests the next sample-order batch. MinSampleOrder is the highest
            ' TSN_SAMPLEORDER among rows that already have a sample number, or 0 if none do, and
            ' MaxSampleOrder is one more. For example, if order 1 is already numbered, unnumbered
            ' rows with order 1 or 2 are ticked and order 3 is not. A blank order reads as 0
            ' through Val, so it is only ticked while Min is 0.
            Dim tempsampleord = dtBillDetails.Compute("MAX(TSN_SAMPLEORDER)", "[BMC_SLNO]='" + hidbmcslno.Value + "' AND [SMC_SLNO] IS NOT NULL")
            If IsDBNull(tempsampleord) Then
                MinSampleOrder = 0
            Else
                MinSampleOrder = CInt(Val(tempsampleord))
            End If
            MaxSampleOrder = MinSampleOrder + 1
            For i = 0 To RptBillDetails.Items.Count - 1
                With RptBillDetails
                    ' Only rows whose sample-number box is empty are considered. Rows that already
                    ' have a number just increase count, which the post-test rule reads.
                    If CType((.Items(i).FindControl("txtSampleNo")), HtmlControls.HtmlInputText).Value = "" Then
                        Dim temp = Val(CType(RptBillDetails.Items(i).FindControl("hidSampleGenerationOrder"), HtmlControls.HtmlInputHidden).Value)
                        If temp >= MinSampleOrder And temp <= MaxSampleOrder Then
                            CType((.Items(i).FindControl("ChkGenSlno")), HtmlControls.HtmlInputCheckBox).Checked = True
                            PdCod = CType(RptBillDetails.Items(i).FindControl("hidsubpdcode"), HtmlControls.HtmlInputHidden).Value
                            dr_temp = dtBillDetails.Select("[TSC_PDCODESUB]='" + PdCod + "'")
                            ' When a sub code occurs on more than one bill row, only the first
                            ' repeater row carrying it stays ticked, because the code is
                            ' remembered in indexPdCode.
                            If dr_temp.Count > 1 Then
                                If indexPdCode.Contains(PdCod) Then
                                    CType((.Items(i).FindControl("ChkGenSlno")), HtmlControls.HtmlInputCheckBox).Checked = False
                                Else
                                    CType((.Items(i).FindControl("ChkGenSlno")), HtmlControls.HtmlInputCheckBox).Checked = True
                                End If
                                indexPdCode.Add(PdCod)
                            End If
                        Else
                            CType((.Items(i).FindControl("ChkGenSlno")), HtmlControls.HtmlInputCheckBox).Checked = False
                        End If
                        Dim PostTestValue = CType(RptBillDetails.Items(i).FindControl("hidposttest"), HtmlControls.HtmlInputHidden).Value
                        ' A post-test row is left unticked while no earlier repeater row has a
                        ' sample number. Once one does, count is non-zero and the rule no longer
                        ' applies.
                        If PostTestValue = "Y" AndAlso count = 0 Then
                            CType((.Items(i).FindControl("ChkGenSlno")), HtmlControls.HtmlInputCheckBox).Checked = False
                        End If

                    Else
                        count += 1
                    End If
                End With
            Next
            ' Re-enabled on every successful load. The acceptance grid can still disable it
            ' through the disabled attribute.
            btnAccept.Disabled = False

        Catch ex As Exception
            _genFun = New GenFunction
            _genFun.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub
    '#End Region

    Private Sub GenerateSampleNumber()
        Try
            If ValidatePage() = False Then
                Exit Sub
            End If
            Dim flg As Boolean
            Dim GenerateList As New List(Of SampleCollectionDto)
            Dim sampleDto As SampleCollectionDto
            ' Mirrors the override in GetBillDetailsByBillNo: the repeater was bound in the
            ' sample-wise layout, so it must be read the same way. This overwrites the page field
            ' for the rest of the request.
            If Not IsNothing(Request("from")) Then
                If Request("from").Trim.Length > 0 Then
                    If Request("from") = "Sample" Then
                        GroupWiseView = "N"
                    End If
                End If
            End If
            If GroupWiseView = "N" Then

                ' In sample-wise mode each ticked row is one procedure, read directly from its
                ' hidden fields.
                For i = 0 To RptBillDetails.Items.Count - 1
                    With RptBillDetails
                        sampleDto = New SampleCollectionDto
                        Dim Selchkbox As HtmlInputCheckBox
                        Selchkbox = CType((.Items(i).FindControl("ChkGenSlno")), HtmlInputCheckBox)
                        If Selchkbox.Checked Then
                            sampleDto.BillNo = CType(.Items(i).FindControl("hidbmno"), HtmlInputHidden).Value
                            sampleDto.BillSlno = CType(.Items(i).FindControl("hidbmc_slno"), HtmlInputHidden).Value
                            sampleDto.MainPdCode = CType(.Items(i).FindControl("hidMainpdcode"), HtmlInputHidden).Value
                            sampleDto.SubPdCode = CType(.Items(i).FindControl("hidsubpdcode"), HtmlInputHidden).Value
                            sampleDto.UserCode = Session("UserCode").ToString.Trim()
                            sampleDto.MultiHospitalCode = Session("HoCode").ToString.Trim()
                            sampleDto.OriginalOuCode = CType(.Items(i).FindControl("hidOuCode"), HtmlInputHidden).Value
                            sampleDto.BillCnt = CType(.Items(i).FindControl("hidbmccount"), HtmlInputHidden).Value
                            sampleDto.Marked = "Y"
                            If CType(.Items(i).FindControl("chkoutTest"), HtmlInputCheckBox).Checked Then
                                sampleDto.OutsideTest = "Y"
                                sampleDto.OutsideTestRemarks = CType(.Items(i).FindControl("txtRemarks"), HtmlTextArea).Value
                            Else
                                sampleDto.OutsideTest = "N"
                                sampleDto.OutsideTestRemarks = ""
                            End If
                            ' Both the hidden location code and the visible location text must be
                            ' non-blank. The first ticked row that fails this stops the whole
                            ' generation before anything is saved.
                            If CType(.Items(i).FindControl("hidLocation"), HtmlInputHidden).Value.Trim.Length <= 0 Or CType(.Items(i).FindControl("txtlocation"), HtmlInputText).Value.Trim.Length <= 0 Then
                                _genFun.RunScript(Me, "ShowError('Warning','Test location cannot be blank  ');", True)
                                CType(.Items(i).FindControl("txtlocation"), HtmlInputText).Focus()
                                Exit Sub
                            Else
                                sampleDto.DestinationOutlet = CType(.Items(i).FindControl("hidLocation"), HtmlInputHidden).Value.Trim
                            End If
                            ' UserDomainName comes from the server process environment, while
                            ' MachineName carries the client IP returned by GetClientIPAddress.
                            sampleDto.UserDomainName = Environment.UserDomainName
                            sampleDto.MachineName = _genFun.GetClientIPAddress()
                            sampleDto.AppName = "LR"
                            ' When both the preferred and the fallback character are blank,
                            ' SampleNogenerationChar is not set on the DTO.
                            Select Case SampNoGenType
                                Case "T"
                                    If CType(.Items(i).FindControl("hidBarcodeChar"), HtmlInputHidden).Value.Trim.Length > 0 Then
                                        sampleDto.SampleNogenerationChar = CType(.Items(i).FindControl("hidBarcodeChar"), HtmlInputHidden).Value.Trim
                                    ElseIf CType(.Items(i).FindControl("hidSampleTypeChar"), HtmlInputHidden).Value.Trim.Length > 0 Then
                                        sampleDto.SampleNogenerationChar = CType(.Items(i).FindControl("hidSampleTypeChar"), HtmlInputHidden).Value.Trim
                                    End If
                                Case "N"
                                    If CType(.Items(i).FindControl("hidBarcodeChar"), HtmlInputHidden).Value.Trim.Length > 0 Then
                                        sampleDto.SampleNogenerationChar = CType(.Items(i).FindControl("hidBarcodeChar"), HtmlInputHidden).Value.Trim
                                    ElseIf CType(.Items(i).FindControl("hidProgroupChar"), HtmlInputHidden).Value.Trim.Length > 0 Then
                                        sampleDto.SampleNogenerationChar = CType(.Items(i).FindControl("hidProgroupChar"), HtmlInputHidden).Value.Trim
                                    End If
                                Case Else
                                    If CType(.Items(i).FindControl("hidBarcodeChar"), HtmlInputHidden).Value.Trim.Length > 0 Then
                                        sampleDto.SampleNogenerationChar = CType(.Items(i).FindControl("hidBarcodeChar"), HtmlInputHidden).Value.Trim
                                    End If
                            End Select
                            GenerateList.Add(sampleDto)
                        End If
                    End With
                Next
            ElseIf GroupWiseView = "G" Then
                Dim dtTemp1 As New DataTable
                Dim dtNew As New DataTable
                ' The bill is read again in "G" mode with the procedure-group filter from
                ' hdnNSCode, trailing commas trimmed. Each ticked line is matched against these
                ' query rows rather than the repeater, so one line can yield several DTOs.
                dtNew = _SampleCollectionBLL.GetBillDetailsByBillNo(Request("BillNo"), hidbmcslno.Value, Session("HoCode").ToString.Trim, hdnNSCode.Value.TrimEnd(","c), GroupWiseView)
                If dtNew.Select("", "BMC_CNT").Count > 0 Then
                    ' Select with an empty filter and a sort returns every row ordered by BMC_CNT.
                    ' CopyToDataTable is only reached when there is at least one row, because it
                    ' throws on an empty sequence.
                    dtTemp1 = dtNew.Select("", "BMC_CNT").CopyToDataTable
                End If
                For i = 0 To RptBillDetails.Items.Count - 1
                    With RptBillDetails
                        Dim Selchkbox As HtmlInputCheckBox
                        Selchkbox = CType((.Items(i).FindControl("ChkGenSlno")), HtmlInputCheckBox)
                        If Selchkbox.Checked Then
                            Dim dr As DataRow
                            ' A collapsed sub-group line (hdnsbgrptest "Y") expands to every query
                            ' row under its TSC_MAIN_PDCODESUB with the same main code and bill
                            ' count. A plain line matches only its own sub code. Either way the
                            ' sub code and bill count come from the query row.
                            If CType(.Items(i).FindControl("hdnsbgrptest"), HtmlInputHidden).Value = "Y" Then
                                For Each dr In dtTemp1.Select("[TSC_MAIN_PDCODESUB]='" + CType(.Items(i).FindControl("hidpdcodemn"), HtmlInputHidden).Value + "' and [PD_CODE]='" + CType(.Items(i).FindControl("hidMainpdcode"), HtmlInputHidden).Value + "' and [BMC_CNT]='" + CType(.Items(i).FindControl("hidbmccount"), HtmlInputHidden).Value + "'")
                                    sampleDto = New SampleCollectionDto
                                    sampleDto.BillNo = CType(.Items(i).FindControl("hidbmno"), HtmlInputHidden).Value
                                    sampleDto.BillSlno = CType(.Items(i).FindControl("hidbmc_slno"), HtmlInputHidden).Value
                                    sampleDto.MainPdCode = CType(.Items(i).FindControl("hidMainpdcode"), HtmlInputHidden).Value
                                    sampleDto.SubPdCode = dr("TSC_PDCODESUB")
                                    sampleDto.UserCode = Session("UserCode").ToString.Trim()
                                    sampleDto.MultiHospitalCode = Session("HoCode").ToString.Trim()
                                    sampleDto.OriginalOuCode = CType(.Items(i).FindControl("hidOuCode"), HtmlInputHidden).Value
                                    sampleDto.BillCnt = dr("BMC_CNT")
                                    If CType(.Items(i).FindControl("chkoutTest"), HtmlInputCheckBox).Checked Then
                                        sampleDto.OutsideTest = "Y"
                                        sampleDto.OutsideTestRemarks = CType(.Items(i).FindControl("txtRemarks"), HtmlTextArea).Value
                                    Else
                                        sampleDto.OutsideTest = "N"
                                        sampleDto.OutsideTestRemarks = ""
                                    End If
                                    sampleDto.DestinationOutlet = CType(.Items(i).FindControl("hidLocation"), HtmlInputHidden).Value.Trim
                                    sampleDto.UserDomainName = Environment.UserDomainName
                                    sampleDto.MachineName = _genFun.GetClientIPAddress()
                                    sampleDto.AppName = "LR"
                                    Select Case SampNoGenType
                                        Case "T"
                                            Dim barcodechar As String = ""
                                            Dim sampletypechar As String = ""
                                            ' Here the barcode, sample-type and group characters
                                            ' come from the query row, with DBNull treated as
                                            ' blank, rather than from the repeater's hidden
                                            ' fields.
                                            If Not IsDBNull(dr("PDC_BARCODECHAR")) Then
                                                barcodechar = dr("PDC_BARCODECHAR")
                                            End If
                                            If Not IsDBNull(dr("SMC_SAMPLECHAR")) Then
                                                sampletypechar = dr("SMC_SAMPLECHAR")
                                            End If
                                            If barcodechar.Trim.Length > 0 Then
                                                sampleDto.SampleNogenerationChar = barcodechar.Trim
                                            ElseIf sampletypechar.Trim.Length > 0 Then
                                                sampleDto.SampleNogenerationChar = sampletypechar.Trim
                                            End If
                                        Case "N"
                                            Dim barcodechar As String = ""
                                            Dim progroupchar As String = ""
                                            If Not IsDBNull(dr("PDC_BARCODECHAR")) Then
                                                barcodechar = dr("PDC_BARCODECHAR")
                                            End If
                                            If Not IsDBNull(dr("PG_SAMPCH")) Then
                                                progroupchar = dr("PG_SAMPCH")
                                            End If
                                            If barcodechar.Trim.Length > 0 Then
                                                sampleDto.SampleNogenerationChar = barcodechar.Trim
                                            ElseIf progroupchar.Trim.Length > 0 Then
                                                sampleDto.SampleNogenerationChar = progroupchar.Trim
                                            End If
                                        Case Else
                                            Dim barcodechar As String = ""
                                            If Not IsDBNull(dr("PDC_BARCODECHAR")) Then
                                                barcodechar = dr("PDC_BARCODECHAR")
                                            End If
                                            If barcodechar.Trim.Length > 0 Then
                                                sampleDto.SampleNogenerationChar = dr("PDC_BARCODECHAR").Trim
                                            End If
                                    End Select
                                    GenerateList.Add(sampleDto)
                                Next
                            Else
                                For Each dr In dtTemp1.Select("[TSC_PDCODESUB]='" + CType(.Items(i).FindControl("hidsubpdcode"), HtmlInputHidden).Value + "' and [PD_CODE]='" + CType(.Items(i).FindControl("hidMainpdcode"), HtmlInputHidden).Value + "' and [BMC_CNT]='" + CType(.Items(i).FindControl("hidbmccount"), HtmlInputHidden).Value + "'")
                                    sampleDto = New SampleCollectionDto
                                    sampleDto.BillNo = CType(.Items(i).FindControl("hidbmno"), HtmlInputHidden).Value
                                    sampleDto.BillSlno = CType(.Items(i).FindControl("hidbmc_slno"), HtmlInputHidden).Value
                                    sampleDto.MainPdCode = CType(.Items(i).FindControl("hidMainpdcode"), HtmlInputHidden).Value
                                    sampleDto.SubPdCode = dr("TSC_PDCODESUB")
                                    sampleDto.UserCode = Session("UserCode").ToString.Trim()
                                    sampleDto.MultiHospitalCode = Session("HoCode").ToString.Trim()
                                    sampleDto.OriginalOuCode = CType(.Items(i).FindControl("hidOuCode"), HtmlInputHidden).Value
                                    sampleDto.BillCnt = dr("BMC_CNT")
                                    If CType(.Items(i).FindControl("chkoutTest"), HtmlInputCheckBox).Checked Then
                                        sampleDto.OutsideTest = "Y"
                                        sampleDto.OutsideTestRemarks = CType(.Items(i).FindControl("txtRemarks"), HtmlTextArea).Value
                                    Else
                                        sampleDto.OutsideTest = "N"
                                        sampleDto.OutsideTestRemarks = ""
                                    End If

                                    sampleDto.DestinationOutlet = CType(.Items(i).FindControl("hidLocation"), HtmlInputHidden).Value.Trim
                                    sampleDto.UserDomainName = Environment.UserDomainName
                                    sampleDto.MachineName = _genFun.GetClientIPAddress()
                                    sampleDto.AppName = "LR"
                                    Select Case SampNoGenType
                                        Case "T"
                                            Dim barcodechar As String = ""
                                            Dim sampletypechar As String = ""
                                            If Not IsDBNull(dr("PDC_BARCODECHAR")) Then
                                                barcodechar = dr("PDC_BARCODECHAR")
                                            End If
                                            If Not IsDBNull(dr("SMC_SAMPLECHAR")) Then
                                                sampletypechar = dr("SMC_SAMPLECHAR")
                                            End If
                                            If barcodechar.Trim.Length > 0 Then
                                                sampleDto.SampleNogenerationChar = barcodechar.Trim
                                            ElseIf sampletypechar.Trim.Length > 0 Then
                                                sampleDto.SampleNogenerationChar = sampletypechar.Trim
                                            End If
                                        Case "N"
                                            Dim barcodechar As String = ""
                                            Dim progroupchar As String = ""
                                            If Not IsDBNull(dr("PDC_BARCODECHAR")) Then
                                                barcodechar = dr("PDC_BARCODECHAR")
                                            End If
                                            If Not IsDBNull(dr("PG_SAMPCH")) Then
                                                progroupchar = dr("PG_SAMPCH")
                                            End If
                                            If barcodechar.Trim.Length > 0 Then
                                                sampleDto.SampleNogenerationChar = barcodechar.Trim
                                            ElseIf progroupchar.Trim.Length > 0 Then
                                                sampleDto.SampleNogenerationChar = progroupchar.Trim
                                            End If
                                        Case Else
                                            Dim barcodechar As String = ""
                                            If Not IsDBNull(dr("PDC_BARCODECHAR")) Then
                                                barcodechar = dr("PDC_BARCODECHAR")
                                            End If
                                            If barcodechar.Trim.Length > 0 Then
                                                sampleDto.SampleNogenerationChar = dr("PDC_BARCODECHAR").Trim
                                            End If
                                    End Select
                                    GenerateList.Add(sampleDto)
                                Next
                            End If
                        End If
                    End With
                Next

            Else
                Dim dtNew As New DataTable
                ' In group-wise mode a line stands for a whole main procedure. The bill is
                ' therefore re-read in sample-wise "N" mode, and every row with the line's PD_CODE
                ' and BMC_CNT becomes a DTO. For example, a ticked line for main code P1, count 1,
                ' whose rows hold sub codes S1 and S2 yields two DTOs.
                dtNew = _SampleCollectionBLL.GetBillDetailsByBillNo(Request("BillNo"), hidbmcslno.Value, Session("HoCode").ToString.Trim, hdnNSCode.Value.TrimEnd(","c), "N")
                For i = 0 To RptBillDetails.Items.Count - 1
                    With RptBillDetails
                        Dim Selchkbox As HtmlInputCheckBox
                        Selchkbox = CType((.Items(i).FindControl("ChkGenSlno")), HtmlInputCheckBox)
                        If Selchkbox.Checked Then
                            Dim dr As DataRow
                            For Each dr In dtNew.Select("[PD_CODE]='" + CType(.Items(i).FindControl("hidMainpdcode"), HtmlInputHidden).Value + "' and [BMC_CNT]='" + CType(.Items(i).FindControl("hidbmccount"), HtmlInputHidden).Value + "'")
                                sampleDto = New SampleCollectionDto
                                sampleDto.BillNo = CType(.Items(i).FindControl("hidbmno"), HtmlInputHidden).Value
                                sampleDto.BillSlno = CType(.Items(i).FindControl("hidbmc_slno"), HtmlInputHidden).Value
                                sampleDto.MainPdCode = CType(.Items(i).FindControl("hidMainpdcode"), HtmlInputHidden).Value
                                sampleDto.SubPdCode = dr("TSC_PDCODESUB")
                                sampleDto.UserCode = Session("UserCode").ToString.Trim()
                                sampleDto.MultiHospitalCode = Session("HoCode").ToString.Trim()
                                sampleDto.OriginalOuCode = CType(.Items(i).FindControl("hidOuCode"), HtmlInputHidden).Value
                                sampleDto.BillCnt = dr("BMC_CNT")
                                If CType(.Items(i).FindControl("chkoutTest"), HtmlInputCheckBox).Checked Then
                                    sampleDto.OutsideTest = "Y"
                                    sampleDto.OutsideTestRemarks = CType(.Items(i).FindControl("txtRemarks"), HtmlTextArea).Value
                                Else
                                    sampleDto.OutsideTest = "N"
                                    sampleDto.OutsideTestRemarks = ""
                                End If
                                ' The destination outlet comes from each query row's LABOUTLET,
                                ' not from the location box the sample-wise branch requires.
                                sampleDto.DestinationOutlet = dr("LABOUTLET")
                                sampleDto.UserDomainName = Environment.UserDomainName
                                sampleDto.MachineName = _genFun.GetClientIPAddress()
                                sampleDto.AppName = "LR"
                                Select Case SampNoGenType
                                    Case "T"
                                        Dim barcodechar As String = ""
                                        Dim sampletypechar As String = ""
                                        If Not IsDBNull(dr("PDC_BARCODECHAR")) Then
                                            barcodechar = dr("PDC_BARCODECHAR")
                                        End If
                                        If Not IsDBNull(dr("SMC_SAMPLECHAR")) Then
                                            sampletypechar = dr("SMC_SAMPLECHAR")
                                        End If
                                        If barcodechar.Trim.Length > 0 Then
                                            sampleDto.SampleNogenerationChar = barcodechar.Trim
                                        ElseIf sampletypechar.Trim.Length > 0 Then
                                            sampleDto.SampleNogenerationChar = sampletypechar.Trim
                                        End If
                                    Case "N"
                                        Dim barcodechar As String = ""
                                        Dim progroupchar As String = ""
                                        If Not IsDBNull(dr("PDC_BARCODECHAR")) Then
                                            barcodechar = dr("PDC_BARCODECHAR")
                                        End If
                                        If Not IsDBNull(dr("PG_SAMPCH")) Then
                                            progroupchar = dr("PG_SAMPCH")
                                        End If
                                        If barcodechar.Trim.Length > 0 Then
                                            sampleDto.SampleNogenerationChar = barcodechar.Trim
                                        ElseIf progroupchar.Trim.Length > 0 Then
                                            sampleDto.SampleNogenerationChar = progroupchar.Trim
                                        End If
                                    Case Else
                                        Dim barcodechar As String = ""
                                        If Not IsDBNull(dr("PDC_BARCODECHAR")) Then
                                            barcodechar = dr("PDC_BARCODECHAR")
                                        End If
                                        If barcodechar.Trim.Length > 0 Then
                                            sampleDto.SampleNogenerationChar = dr("PDC_BARCODECHAR").Trim
                                        End If
                                End Select
                                GenerateList.Add(sampleDto)
                            Next
                        End If
                    End With
                Next
            End If
            ' Groups the batch by SubPdCode. Any code present more than once blocks the whole
            ' save; for example, two ticked lines that both expand to sub code S1. Nothing reaches
            ' the business layer in that case, and the generate button is re-enabled so the user
            ' can untick.
            flg = GenerateList.GroupBy(Function(x) x.SubPdCode).Any(Function(x) (x.Count() > 1))
            If (flg = True) Then
                _genFun.RunScript(Me, "ShowError('Warning','Cannot generate sample number. There are duplicate procedures selected for sample generation')", False)
                _genFun.RunScript(Me, "$('#divExpTime').hide();", True)
                btnTempButton.Disabled = False
            Else
                Dim saveStatus As Boolean
                ' The whole list is submitted in one call, and only its Boolean result decides
                ' which path follows.
                saveStatus = _SampleCollectionBLL.GenerateSampleNumber(GenerateList)
                If saveStatus Then
                    _genFun.RunScript(Me, "ShowError('Info','Sample number generated successfully')", False)
                    btnAccept.Disabled = False
                    ' GetBillDetailsByBillNo runs first so the repeater shows the new numbers and
                    ' hidbmcslno is current before the sample and acceptance grids reload. The
                    ' expected delivery time is computed afterwards, and hdnSlno is set to "T".
                    GetBillDetailsByBillNo(Request("BillNo"), hidbmcslno.Value, Session("PgCode"))

                    LoadSampleCollectionGrid(hidbmcslno.Value)
                    LoadDataForAcceptance(hidbmcslno.Value, LabOutlet)
                    displayExpDeliveryTime()
                    hdnSlno.Value = "T"
                    btnAccept.Disabled = False
                Else
                    _genFun.RunScript(Me, "ShowError('Warning','Sample number not generated')", False)
                    _genFun.RunScript(Me, "$('#divExpTime').hide();", True)
                    btnTempButton.Disabled = False
                End If

            End If

        Catch ex As Exception
            ' Any exception during building or saving is logged and reported as "not generated",
            ' and the generate button is re-enabled.
            _genFun.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            _genFun.RunScript(Me, "ShowError('Warning','Sample number not generated')", False)
            _genFun.RunScript(Me, "$('#divExpTime').hide();", True)
            btnTempButton.Disabled = False
        End Try
    End Sub
    ''' <summary>
    ''' Shows an expected delivery time: now plus the minutes in hdnmaxduration, then pushed past
    ''' Sundays and hospital holidays. Sundays and holidays inside the test window each add a day.
    ''' The landing day is then moved forward while it falls on a Sunday or holiday, for at most 31
    ''' passes. A zero, blank or "-Infinity" duration hides the panel instead.
    ''' </summary>
    Private Sub displayExpDeliveryTime()
        Dim objsample As New SampleCollectionBLL
        Dim dtholiday As DataTable
        Dim testDuration As Integer = 0
        dtholiday = New DataTable
        Dim sundaycount As Integer = 0
        Dim j As Integer = 0
        Dim ExpDelTime As DateTime
        Dim datestr As String = ""
        Dim newdate As DateTime
        Dim newdateold As New DateTime()
        Dim newdateint As Integer = 0
        Dim holidayCount As Integer = 0
        Dim holidaystr As String = ""
        Dim numberOfDays As Integer = 0
        Dim holidayDateCount As Integer = 0
        If (Not IsDBNull(hdnmaxduration.Value.Trim()) And hdnmaxduration.Value.Trim() <> "-Infinity" And hdnmaxduration.Value.Trim() <> "0") Then
            ' Val reads the leading number from the hidden text, so non-numeric text gives 0
            ' minutes and the time starts from now.
            testDuration = CInt(Val(hdnmaxduration.Value))
            newdateold = DateTime.Now
            newdate = newdateold.AddMinutes(testDuration)
            ' DateDiff with DateInterval.Day gives the day difference between now and the raw end
            ' time; the loop below walks from today through that many days ahead.
            datestr = DateDiff(DateInterval.Day, newdateold, newdate)
            Dim CurrentDaysdefault As DayOfWeek
            Dim CurrentDay As DayOfWeek
            If datestr > 0 Then
                ' Each day from today through the end day is inspected. Sundays are counted
                ' directly; other days are added to a comma list in dd/MM/yyyy form, which is then
                ' checked against the holiday table. The loop is inclusive, so for a two-day
                ' window today, tomorrow and the end day are all checked.
                For j = 0 To datestr
                    CurrentDaysdefault = newdateold.AddDays(j).DayOfWeek
                    If CurrentDaysdefault <> DayOfWeek.Sunday Then
                        If Trim(holidaystr) <> "" Then
                            holidaystr = holidaystr & "," & _genFun.GetDateString(newdateold.AddDays(j).Date, "dd/MM/yyyy")
                        Else
                            holidaystr = holidaystr & _genFun.GetDateString(newdateold.AddDays(j).Date, "dd/MM/yyyy")
                        End If
                    Else
                        sundaycount += 1
                    End If
                Next
            End If
            numberOfDays = sundaycount
            ' Turns a,b into a','b, so wrapping it in IN('...') gives one quoted literal per date.
            holidaystr = holidaystr.Replace(",", "','")
            dtholiday = objsample.GetHospitalHolidays(Session("HoCode"))
            If dtholiday.Rows.Count > 0 Then
                holidayDateCount = dtholiday.Select("hod_date IN('" + holidaystr + "')").Count
                numberOfDays = numberOfDays + holidayDateCount
            End If
            ' Each Sunday or holiday in the window adds 24 hours. For example, a 2880-minute test
            ' started on a Friday lands on Sunday, the Sunday is counted, and the time moves to
            ' Monday at the same clock time.
            newdateint = numberOfDays * 24 * 60
            ExpDelTime = newdate.AddMinutes(newdateint)
            ' Repeats at most 31 times. A landing day that is a Sunday moves one day. A non-Sunday
            ' landing day moves by the number of holiday rows matching that date. The loop stops
            ' on the first pass that moves nothing. The holiday check uses the weekday read at the
            ' start of the pass, so a day reached from a Sunday is checked on the next pass.
            For i As Integer = 0 To 30

                holidayCount = 0
                CurrentDay = ExpDelTime.DayOfWeek
                If CurrentDay = DayOfWeek.Sunday Then
                    holidayCount = holidayCount + 1
                    newdateint = holidayCount * 24 * 60
                    ExpDelTime = ExpDelTime.AddMinutes(newdateint)
                End If
                If dtholiday.Rows.Count > 0 And (CurrentDay <> DayOfWeek.Sunday) Then
                    holidayDateCount = dtholiday.Select("hod_date IN('" & _genFun.GetDateString(ExpDelTime, "dd/MM/yyyy") & "')").Count
                    holidayCount = holidayCount + holidayDateCount
                    newdateint = holidayCount * 24 * 60
                    ExpDelTime = ExpDelTime.AddMinutes(newdateint)

                End If
                If holidayCount = 0 Then
                    Exit For
                End If
            Next
            ' The panel is shown and the label uses a weekday, day, month-name, year and 12-hour
            ' time with AM/PM.
            _genFun.RunScript(Me, "$('#divExpTime').show().delay(50000000).fadeIn('400');", True)
            lblExpTime.InnerText = _genFun.GetDateString(ExpDelTime, "ddd, dd-MMM-yyyy hh:mm tt")
        Else
            _genFun.RunScript(Me, "$('#divExpTime').hide();", True)
        End If
    End Sub
    ''' <summary>
    ''' Returns False and warns when no repeater row is ticked, disabling the accept button. An
    ''' empty repeater also returns False, because zero unticked rows equals zero items.
    ''' </summary>
    Private Function ValidatePage() As Boolean
        Dim lst As New ArrayList
        For i = 0 To RptBillDetails.Items.Count - 1
            With RptBillDetails
                Dim Selchkbox As HtmlInputCheckBox
                Selchkbox = CType((.Items(i).FindControl("ChkGenSlno")), HtmlInputCheckBox)
                If Not Selchkbox.Checked Then
                    lst.Add(1)
                End If
            End With
        Next
        If lst.Count = RptBillDetails.Items.Count Then
            _genFun.RunScript(Me, "ShowError('Warning','Please select a procedure')", False)
            btnAccept.Disabled = True
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Loads the sample numbers already generated for a bill serial and stores them in view state
    ''' for the delete, print and DOS-print handlers. It builds the barcode quantity table and binds
    ''' RptSample. The delete, barcode and print buttons are revealed only when rows exist.
    ''' </summary>
    Private Sub LoadSampleCollectionGrid(ByVal BmcSlno As String)
        Dim dtSample As DataTable = Nothing
        Dim _DtSamplecol As DataTable
        _DtSamplecol = _SampleCollectionBLL.GetSampleCollectionData(BmcSlno, "", "")
        If Not IsNothing(_DtSamplecol) And _DtSamplecol.Rows.Count > 0 Then
            ' When any row has TSC_ENTERED "N", only those rows are kept. If none do, all rows are
            ' kept.
            If _DtSamplecol.Select("TSC_ENTERED='N'").Count > 0 Then
                _DtSamplecol = _DtSamplecol.Select("TSC_ENTERED='N'").CopyToDataTable
            End If
        End If
        ' Stored before the emptiness check, so the print handlers see whatever the last load
        ' returned, including an empty table.
        ViewState("Sample") = _DtSamplecol
        If Not IsNothing(_DtSamplecol) And _DtSamplecol.Rows.Count > 0 Then
            btndel.Style.Remove("display")
            btnbarCode.Style.Remove("display")

            Dim strval As String = ""
            Dim c As Integer = 0
            Dim printWithSubProcedures As Integer = 0
            ' When the sampleprintwithsubprocedures setting is 1, the barcode table lists only
            ' rows for the highest SMC_SLNO; otherwise it lists every row.
            printWithSubProcedures = CInt(ConfigurationManager.AppSettings("sampleprintwithsubprocedures"))
            If IsNothing(printWithSubProcedures) Then
                printWithSubProcedures = 0
            End If
            If printWithSubProcedures = 1 Then
                If _DtSamplecol.Rows.Count > 0 AndAlso _DtSamplecol.Select("SMC_SLNO='" & _DtSamplecol.Compute("MAX(SMC_SLNO)", "") & "'").Count > 0 Then
                    dtSample = _DtSamplecol.Select("SMC_SLNO='" & _DtSamplecol.Compute("MAX(SMC_SLNO)", "") & "'").CopyToDataTable
                End If
            Else
                dtSample = _DtSamplecol
            End If
            ' Writes one barcode row per distinct sample number and sample type pair. The input
            ' ids are suffixed with a running index, the print quantity defaults to 1, and values
            ' are HTML-encoded because they go into attribute text.
            For Each row As DataRow In New DataView(dtSample).ToTable(True, "SMC_SLNO", "SAMPLE").Rows
                strval = strval & "<tr><td><input type='text' id='txtsampleNo_" & c & "' value='" & HttpUtility.HtmlEncode(row("SMC_SLNO").ToString()) & "' style='border: none;width: 80%;' /> </td><td><input type='text' id='txtprintqty_" & c & "'style='width: 25%;' value='1' /></td><td style='display:none;'><input type='hiddden' id='hdnSampleType_" & c & "' value='" & HttpUtility.HtmlEncode(row("SAMPLE").ToString()) & "' /></td></tr>"
                c += 1
            Next
            tbdybarcode.InnerHtml = strval
            RptSample.DataSource = _DtSamplecol
            RptSample.DataBind()
            btnPrint.Style.Add("display", "inline-block")
            btnDosPrint.Style.Add("display", "inline-block")
        End If
    End Sub
    ''' <summary>
    ''' Binds the samples awaiting acceptance and gives each row a work-group dropdown for its
    ''' sub-procedure. The accept button is enabled only when there are rows; a Nothing result
    ''' leaves it as it was.
    ''' </summary>
    Private Sub LoadDataForAcceptance(ByVal bmcslno As String, ByVal Outlet As String)
        Dim _DtList As DataTable
        Dim _DtWorkGroup As DataTable

        _DtList = New SampleCollectionBLL().GetSampleCollectionDataForAcceptance(bmcslno, LabOutlet, Session("HoCode"))

        If Not IsNothing(_DtList) Then
            If _DtList.Rows.Count > 0 Then
                RptAccept.DataSource = _DtList
                RptAccept.DataBind()
                btnAccept.Attributes.Remove("disabled")
                btnAccept.Disabled = False
            Else
                btnAccept.Attributes.Add("disabled", "disabled")
            End If
        End If

        ' Loads the work groups for the outlet once. Each accept row's dropdown is then filled
        ' from the groups whose PD_CODE matches that row's sub-procedure; rows with no match keep
        ' an empty dropdown.
        _DtWorkGroup = New SampleCollectionBLL().GetWorkGroupDetails(Session("HoCode"), LabOutlet)
        For i = 0 To RptAccept.Items.Count - 1
            Dim dr As DataRow() = _DtWorkGroup.Select("[PD_CODE]='" + CType(RptAccept.Items(i).FindControl("hidsubpdcode"), HtmlInputHidden).Value + "'")
            If Not IsNothing(dr) AndAlso dr.Count > 0 Then
                CType(RptAccept.Items(i).FindControl("selWorkGroup"), HtmlSelect).DataSource = dr.CopyToDataTable
                CType(RptAccept.Items(i).FindControl("selWorkGroup"), HtmlSelect).DataTextField = "WGC_DESC"
                CType(RptAccept.Items(i).FindControl("selWorkGroup"), HtmlSelect).DataValueField = "WG_CODE"
                CType(RptAccept.Items(i).FindControl("selWorkGroup"), HtmlSelect).DataBind()
            End If
        Next

    End Sub
    ''' <summary>
    ''' Builds the procedure-group picker HTML from the user's LR groups, sorted by description, and
    ''' ticks the groups named in Session("PgCode"). If no selection exists, every group is ticked.
    ''' With the default CalFrm "N", it writes the ticked codes back to Session("PgCode") and
    ''' hdnNSCode as a quoted list, which GetBillDetailsByBillNo uses as its filter.
    ''' </summary>
    Public Sub FillProcedures(Optional ByVal CalFrm As Char = "N"c)
        Dim cmnApp As LabResultBLL
        Dim dtpg As New DataTable
        Dim cnt As Integer
        Dim pgcode As String
        Dim Nursedata As String = ""
        Dim active As String = ""
        Dim checked As String = ""
        Nursedata = ""
        active = ""
        dtpg.Clear()
        cnt = 0
        pgcode = ""
        cmnApp = New LabResultBLL

        dtpg = cmnApp.GetProcedureGroups("LR", Session("UserCode"))

        If Not IsNothing(Session("PgCode")) Then
            ' Doubled quotes collapse to single ones, so the stored list can be split on commas
            ' after the quotes are removed.
            hdnNSCode.Value = Session("PgCode").ToString.Replace("''", "'")
        End If
        If dtpg.Rows.Count > 0 Then
            Nursedata = "<ul style=""overflow-x: hidden;""><span style=""line-height: 10px;margin-top: -10px;"" class='DocSelTitle'><input type='checkbox' id='ChkAll' runat='server' style='float: left;margin-right: 19px;'/>Change Procedure Groups</span> <img id='imgNurseClose' src='../Img/whiteclose.png' title='Close' class='BoxClose' style='opacity: 1.4;background: rgb(239, 7, 7);width: 14px;height: 14px;margin-right: 6px;margin-top:-2px;'>"
            Nursedata = Nursedata & "</ul>"
            Nursedata = Nursedata & "<ul style=""margin-top: -20px;padding:0px;overflow-x: hidden;"">"
            Dim dr As DataRow

            For Each dr In dtpg.Select("", "PGC_DESC")
                If hdnNSCode.Value <> "" Then
                    ' A group is ticked and marked Active only if its code is in the stored list.
                    ' An empty stored list ticks every group, so the first load shows all groups.
                    If hdnNSCode.Value.Replace("'", "").Split(","c).Contains(dr("PG_CODE").ToString) Then
                        active = " class='Active' "
                        checked = " checked='checked' "
                        pgcode = pgcode & dr("PG_CODE") & ","
                    Else
                        active = ""
                        checked = ""
                    End If
                Else
                    active = " class='Active' "
                    checked = " checked='checked' "
                    pgcode = pgcode & dr("PG_CODE") & ","
                End If
                cnt = cnt + 1
                Nursedata = Nursedata & "<li data-Nscode=" & dr("PG_CODE") & "><a href='#' " & active & "><input type='checkbox' " & checked & " id=chkProcedure" & cnt.ToString & " style='float: left;margin-right: 19px;top: 3px;'/>" & Trim(StrConv(Trim(dr("PGC_DESC")), VbStrConv.ProperCase)) & "</a></li>"
            Next
            Nursedata += "</ul>"
            Nursedata += "<input type='button' class='NewButton' id='btnNurseOk' value='OK' runat='server' style='width: 55px;margin-left: 147px;margin-top: 5px;margin-bottom: 5px;'/>"
            Nursedata += "<input type='button' class='NewButton' id='btnNurseClose' value='Cancel' runat='server' style='width: 55px;margin-left: 4px' />"
            divNurseStationSel.InnerHtml = Nursedata
        Else
            divNurseStationSel.InnerHtml = ""
            _genFun.RunScript(Me, "$('#divNurseStationSel').hide();", True)
        End If
        If CalFrm = "N" Then
            pgcode = pgcode.TrimEnd(","c)
            ' Ticked codes 01 and 05 become '01','05'. When nothing is ticked the stored value
            ' becomes '', which GetBillDetailsByBillNo passes through unchanged because it already
            ' contains a quote.
            Session("PgCode") = "'" & pgcode.Trim.Replace(",", "','").TrimEnd(","c) & "'"
            hdnNSCode.Value = Session("PgCode")
        End If
    End Sub
    ''' <summary>
    ''' Client-callable delete. Each dictionary becomes one delete DTO, and the whole list goes to
    ''' DeleteSampleNumber in one call, which decides "Success" or "Failure". A missing key, an
    ''' unparsable value or any other exception is logged and also returns "Failure", with nothing
    ''' submitted.
    ''' </summary>
    <WebMethod()>
    Public Shared Function DeleteEntry(ByVal Data As List(Of Dictionary(Of String, String))) As String

        Dim sampleList As New List(Of SampleCollectionDto)
        Dim genFun As New GenFunction
        Dim sampleDeleteProcess As New SampleCollectionBLL
        Try
            For Each dictData As Dictionary(Of String, String) In Data

                Dim sampleDelete As New SampleCollectionDto
                sampleDelete.BillSlno = dictData("BillSlno").Trim
                sampleDelete.MainPdCode = dictData("MainPdCode").Trim
                sampleDelete.SubPdCode = dictData("SubPdCode").Trim
                sampleDelete.UserCode = HttpContext.Current.Session("UserCode").ToString().Trim()
                sampleDelete.MultiHospitalCode = HttpContext.Current.Session("HoCode").ToString().Trim()
                sampleDelete.BillCnt = dictData("BillCnt").Trim
                sampleDelete.SampleNo = dictData("SampleNo").Trim
                sampleDelete.UserName = HttpContext.Current.Session("UserName").ToString().Trim()
                sampleDelete.UserDomainName = Environment.UserDomainName
                sampleDelete.MachineName = genFun.GetClientIPAddress()
                ' Single quotes in the remark are doubled before it is handed on, unlike the other
                ' string fields.
                sampleDelete.Remarks = dictData("Remarks").Trim.Replace("'", "''")
                sampleDelete.PatientName = dictData("PatientName").Trim
                sampleDelete.PatientID = dictData("PatientID").Trim
                ' The sample date must match dd/MM/yyyy hh:mm:ss tt. ConvertToDate writes the
                ' parsed value into the DTO's Sampledate.
                genFun.ConvertToDate(dictData("Sampledate").Trim, sampleDelete.Sampledate, "dd/MM/yyyy hh:mm:ss tt")
                sampleDelete.SampleName = dictData("SampleName").Trim
                sampleDelete.AppName = "Lab Result " + AssemblyInfo.GetVersionNumber() + " SCI"
                sampleDelete.SampCollRequired = dictData("SampCollRequired").Trim

                sampleList.Add(sampleDelete)

            Next
            Dim flg As Boolean
            flg = sampleDeleteProcess.DeleteSampleNumber(sampleList)
            If flg Then
                Return "Success"
            Else
                Return "Failure"
            End If
        Catch ex As Exception
            genFun.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            Return "Failure"
        End Try

    End Function
    ''' <summary>
    ''' Client-callable preview of the next work numbers. For each distinct WorkGroupCode in the
    ''' input that exists in the GetWorkNo table, it returns the start characters joined to the last
    ''' number plus one. It only reads and computes. Codes with no row are left out, and an
    ''' exception returns Nothing.
    ''' </summary>
    <WebMethod()>
    Public Shared Function GenerateWorkNo(ByVal Data As List(Of Dictionary(Of String, String))) As List(Of Dictionary(Of String, String))


        Dim genFun As New GenFunction
        Try
            Dim LabOutlet As String = New LabResultBLL().GetLabOutLet(HttpContext.Current.Session("HoCode").ToString().Trim()).Trim
            Dim dtSampGenNo As DataTable
            Dim dictFinal As New List(Of Dictionary(Of String, String))
            Dim distcWGList As List(Of String) = Data.Where(Function(dict) dict.ContainsKey("WorkGroupCode")).Select(Function(dict) dict("WorkGroupCode")).Distinct.ToList
            dtSampGenNo = New SampleCollectionBLL().GetWorkNo(HttpContext.Current.Session("HoCode"), LabOutlet)
            For i = 0 To distcWGList.Count - 1
                If Not IsNothing(dtSampGenNo) AndAlso dtSampGenNo.Rows.Count > 0 Then
                    Dim filterWorkGroup As DataRow() = dtSampGenNo.Select("[WG_CODE]='" + distcWGList(i).ToString + "'")
                    If Not IsNothing(filterWorkGroup) AndAlso filterWorkGroup.Length > 0 Then
                        Dim dictWorkNo As New Dictionary(Of String, String)
                        Dim wggenstring = filterWorkGroup(0)("WGC_STARTCHAR")
                        Dim Lcode = filterWorkGroup(0)("WGN_LASTNO")
                        ' With start characters "H" and last number 41, LastNo is "H42", LastInt
                        ' is 42 and Code is the work-group code. Only the first matching row is
                        ' used.
                        Dim LastCode As Object = wggenstring & (Lcode + 1)
                        dictWorkNo.Add("LastNo", LastCode)
                        dictWorkNo.Add("Code", distcWGList(i))
                        dictWorkNo.Add("LastInt", Lcode + 1)
                        dictFinal.Add(dictWorkNo)
                    End If
                End If
            Next

            Return dictFinal
        Catch ex As Exception
            genFun.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Client-callable acceptance. It settles which user is accepting, checks that user's
    ''' SAMPLEACCEPTFROM_SAMPCOLL right, turns each dictionary into an accept DTO and submits them
    ''' together. It returns "Success" or "Error" from a Boolean result, a message string on
    ''' validation or login failure, and an empty string when the result is not Boolean.
    ''' </summary>
    <WebMethod()>
    Public Shared Function UpdateAccept(ByVal Data As List(Of Dictionary(Of String, String)), ByVal Worklist As String) As String
        Dim genFun As New GenFunction
        Dim userpf1 As New UserProfileBLL()
        Dim userRgt As New UserRightsDto()
        Dim resStr As String = ""
        Try
            Dim UserCode As String = ""
            Dim UserPass As String = ""
            Dim UserName As String = ""
            Dim AuthorisationReq As String
            AuthorisationReq = New SampleCollectionBLL().GetSampleAcceptAutorization(HttpContext.Current.Session("HoCode").ToString())
            Dim Acceptlst As New List(Of SampleCollectionDto)
            ' When authorization is required, the first distinct UserName in the payload is used
            ' with the first distinct Password, and ValidateUser's exception message goes straight
            ' back to the caller. Otherwise the session user accepts. An input with no UserName
            ' entry fails on the list index and is reported as "Error".
            If (AuthorisationReq = "Y") Then
                Dim userNameList As List(Of String) = Data.Where(Function(dict) dict.ContainsKey("UserName")).Select(Function(dict) dict("UserName")).Distinct.ToList
                If (userNameList(0) <> "") Then
                    UserName = userNameList(0)
                    UserPass = Data.Where(Function(dict) dict.ContainsKey("Password")).Select(Function(dict) dict("Password")).Distinct.ElementAtOrDefault(0)
                    Try
                        UserCode = userpf1.ValidateUser(UserName, UserPass, True)
                    Catch ex As Exception
                        Return ex.Message
                    End Try
                End If
            Else
                UserCode = HttpContext.Current.Session("UserCode")
                UserName = HttpContext.Current.Session("UserName").ToUpper()
            End If
            ' The rights check runs before any DTO is built, so a user without the Process right
            ' gets "You have no Right" and nothing is submitted.
            userRgt = userpf1.GetUserRightsByUniqueid(UserCode, "LR", "SAMPLEACCEPTFROM_SAMPCOLL", HttpContext.Current.Session("HoCode"))
            If Not (userRgt.Process) Then
                Return "You have no Right"
            End If
            For Each dictData As Dictionary(Of String, String) In Data
                Dim sampleAccept As New SampleCollectionDto
                sampleAccept.BillSlno = dictData("BmcSlno").ToString()
                sampleAccept.BillCnt = dictData("Bmccnt").ToString()
                ' With work lists on, a row carrying both WorkListNo and LastNo passes them
                ' through. A row whose WorkListNo is missing or blank returns the prompt at once,
                ' and nothing from the batch is submitted. With work lists off, both fields are
                ' blank.
                If (Worklist = "Y") Then
                    If (dictData.Keys.Contains("WorkListNo") And dictData.Keys.Contains("LastNo")) Then
                        sampleAccept.LastNo = dictData("LastNo").ToString()
                        sampleAccept.WorkListNo = dictData("WorkListNo").ToString()
                    Else
                        If (Not dictData.ContainsKey("WorkListNo") OrElse dictData("WorkListNo") = "") Then
                            Return "Please generate work order number."
                        End If
                    End If

                Else
                    sampleAccept.LastNo = ""
                    sampleAccept.WorkListNo = ""
                End If

                sampleAccept.MainPdCode = dictData("Pdcode").ToString()
                sampleAccept.SubPdCode = dictData("Pdsubcode").ToString()
                sampleAccept.SampleNo = dictData("SmcSlno").ToString()
                sampleAccept.WorkGroupCode = dictData("WorkGroupCode").ToString()
                sampleAccept.UserCode = UserCode
                sampleAccept.UserName = UserName
                sampleAccept.MultiHospitalCode = HttpContext.Current.Session("HoCode").ToString()
                Acceptlst.Add(sampleAccept)
            Next
            ' AcceptSample returns Object; only a Boolean result is mapped to "Success" or
            ' "Error".
            Dim status As Object = New SampleCollectionBLL().AcceptSample(Acceptlst)
            If (TypeOf status Is Boolean) Then
                If (CBool(status)) Then
                    resStr = "Success"
                Else
                    resStr = "Error"
                End If
            End If
            Return resStr
        Catch ex As Exception
            genFun.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            resStr = "Error"
            Return resStr
        End Try
    End Function


    Private Shared Function Encript(ByVal sPassword As String, Optional ByVal sMode As String = "E") As String
        Dim i As Integer
        Dim sTempPwd As String = ""
        For i = 1 To Len(sPassword)
            If sMode = "E" Then
                sTempPwd = sTempPwd & Chr(Asc(Mid(sPassword, i, 1)) + 10)
            Else
                sTempPwd = sTempPwd & Chr(Asc(Mid(sPassword, i, 1)) - 10)
            End If
        Next
        Encript = sTempPwd

    End Function

    ''' <summary>
    ''' Client-callable barcode queueing for selected samples. It builds one print DTO per selected
    ''' sample with the patient, bill, doctor and sample details, then saves them through
    ''' SaveBarCodeData. The returned string is passed back trimmed, and empty means nothing was
    ''' queued. Only the first distinct BmcSlno in the input is read, so all entries are expected to
    ''' belong to one bill.
    ''' </summary>
    <WebMethod()>
    Public Shared Function BarCodePrint(ByVal SubData As List(Of Dictionary(Of String, String))) As String
        Dim PrintResult As String = ""
        Dim genFun As New GenFunction
        Dim LabOutlet As String = ""
        Dim GroupWiseView As String = ""
        Dim objQueue_Collection_dtos As List(Of SampleCollectionPrintDto)
        Dim objLab As Object
        Dim strAppSlno As String
        Try
            If IsNothing(HttpContext.Current.Session("LbCode")) Then
                LabOutlet = New LabResultBLL().GetLabOutLet(HttpContext.Current.Session("HoCode").ToString().Trim()).Trim
            Else
                LabOutlet = HttpContext.Current.Session("LbCode").ToString()
            End If
            objLab = New LabResultBLL().GetLabParameter(CStr(HttpContext.Current.Session("HoCode")), LabOutlet)
            With objLab
                GroupWiseView = .GroupwiseView
            End With
            Dim BarcodeBasedonSample As Integer = 0
            ' The LabResultBarcodeBasedonSample setting picks the layout. 0 prints one label per
            ' requested sample number, labelled with the first row's group alias and barcode
            ' character. Any other integer reads the group-wise rows and labels each sample with
            ' the aliases of its sample code.
            BarcodeBasedonSample = CInt(ConfigurationManager.AppSettings("LabResultBarcodeBasedonSample"))
            If IsNothing(BarcodeBasedonSample) Then
                BarcodeBasedonSample = 0
            End If
            objQueue_Collection_dtos = New List(Of SampleCollectionPrintDto)
            If BarcodeBasedonSample = 0 Then
                Dim BillSlnoList As List(Of String) = SubData.Where(Function(dict) dict.ContainsKey("BmcSlno")).Select(Function(dict) dict("BmcSlno")).Distinct.ToList
                Dim dtbill As New DataTable
                dtbill = New SampleCollectionBLL().GetBillDetailsByBillNo("", BillSlnoList(0).ToString, HttpContext.Current.Session("HoCode").ToString().Trim(), "", GroupWiseView)
                If dtbill.Rows.Count > 0 Then
                    Dim dvbill As New DataView(dtbill)
                    Dim dtGrouping As DataTable = dvbill.ToTable(True, "PT_NO", "PTC_NAME", "BMD_DATE", "PTN_YEARAGE", "PTN_MONTHAGE", "PTN_DAYAGE", "PTC_SEX", "BMC_SLNO", "BM_NO", "BMC_CACR", "Prefix", "BMC_IPOP", "PGC_ALIAS", "SMC_DATE", "SMC_SLNO", "PDC_BARCODECHAR")
                    Dim patGender As String = ""
                    Dim patAge As String = ""
                    Dim billType As String = ""
                    Dim patType As String = ""
                    Dim serviceno As String = ""
                    Dim docname As String = ""
                    Dim dtdocName As DataTable = New LabResultBLL().GetDocNameForBill(dtGrouping.Rows(0)("BMC_SLNO"))
                    If (Not IsNothing(dtdocName) AndAlso dtdocName.Rows.Count > 0) Then
                        docname = dtdocName.Rows(0)("DOC_NAME")
                        serviceno = If(Not IsDBNull(dtdocName.Rows(0)("PTC_SERVNO")), dtdocName.Rows(0)("PTC_SERVNO"), "")
                    End If
                    If Not IsDBNull(dtGrouping.Rows(0)("PTC_SEX")) Then
                        Select Case dtGrouping.Rows(0)("PTC_SEX")
                            Case "M"
                                patGender = "Male"
                            Case "F"
                                patGender = "Female"
                            Case Else
                                patGender = "Others"
                        End Select
                    End If

                    If Not IsDBNull(dtGrouping.Rows(0)("BMC_CACR")) Then
                        Select Case dtGrouping.Rows(0)("BMC_CACR")
                            Case "C"
                                billType = "Cash"
                            Case "R"
                                billType = "Credit"
                            Case "M"
                                billType = "Complimentary"
                            Case "I"
                                billType = "IP"
                            Case "O"
                                billType = "OP Credit"
                        End Select
                    End If
                    ' Unlike the page header, months and days are used only when the year part is
                    ' 0. For example, 5 years 3 months prints "5Y", while 0 years, 3 months and 10
                    ' days prints "3M 10D".
                    If dtGrouping.Rows(0)("PTN_YEARAGE") > 0 Then
                        If patAge <> "" Then
                            patAge = patAge & " / "
                        End If
                        patAge = patAge & dtGrouping.Rows(0)("PTN_YEARAGE") & "Y"
                    Else
                        If dtGrouping.Rows(0)("PTN_MONTHAGE") > 0 Then
                            If patAge <> "" Then
                                patAge = patAge & " "
                            End If
                            patAge = patAge & dtGrouping.Rows(0)("PTN_MONTHAGE") & "M"
                        End If
                        If dtGrouping.Rows(0)("PTN_DAYAGE") > 0 Then
                            If patAge <> "" Then
                                patAge = patAge & " "
                            End If
                            patAge = patAge & dtGrouping.Rows(0)("PTN_DAYAGE") & "D"
                        End If
                    End If
                    If dtGrouping.Rows(0)("BMC_IPOP") = "I" Then
                        patType = "IP"
                    Else
                        patType = "OP"
                    End If
                    ' The barcode character from the first grouped row is appended in brackets to
                    ' the group alias. For example, alias CB and character E give "CB(E)".
                    Dim ActSampChar As String = ""
                    If Not IsDBNull(dtGrouping.Rows(0)("PDC_BARCODECHAR")) Then
                        ActSampChar = "(" & dtGrouping.Rows(0)("PDC_BARCODECHAR") & ")"
                    Else
                        ActSampChar = ""
                    End If
                    For Each dictSample As Dictionary(Of String, String) In SubData
                        Dim objQueue_Collection_dto As New SampleCollectionPrintDto
                        objQueue_Collection_dto.Age = patAge
                        objQueue_Collection_dto.BillType = billType
                        objQueue_Collection_dto.Gender = patGender
                        objQueue_Collection_dto.NoCopy = CInt(dictSample("PrintQty").Trim())
                        objQueue_Collection_dto.Ptno = If(IsDBNull(dtGrouping.Rows(0)("PT_NO").ToString()), "", dtGrouping.Rows(0)("PT_NO").ToString())
                        objQueue_Collection_dto.Ptname = dtGrouping.Rows(0)("Prefix").ToString + "." + dtGrouping.Rows(0)("PTC_NAME").ToString
                        objQueue_Collection_dto.SampleNo = dictSample("SampleNo").Trim()
                        objQueue_Collection_dto.Bilno = dtGrouping.Rows(0)("BM_NO").ToString()
                        objQueue_Collection_dto.UserCode = HttpContext.Current.Session("UserCode").ToString.Trim
                        objQueue_Collection_dto.PType = patType
                        objQueue_Collection_dto.SampleChar = dtGrouping.Rows(0)("PGC_ALIAS").ToString + ActSampChar
                        ' The sample date comes from the grouped row whose SMC_SLNO equals the
                        ' requested number. When none matches, Date.MinValue is used.
                        If dtGrouping.Select("SMC_SLNO='" + dictSample("SampleNo").Trim() + "'").Count > 0 Then
                            Dim samplebill As DataTable = dtGrouping.Select("SMC_SLNO='" + dictSample("SampleNo").Trim() + "'").CopyToDataTable
                            genFun.ConvertToDate(genFun.GetDateString(CDate(samplebill.Rows(0)("SMC_DATE").ToString()), "dd/MM/yyyy hh:mm tt"), objQueue_Collection_dto.SampleDate, "dd/MM/yyyy hh:mm tt")
                        Else
                            objQueue_Collection_dto.SampleDate = Date.MinValue
                        End If
                        objQueue_Collection_dto.ServiceNo = serviceno
                        objQueue_Collection_dto.DocName = docname
                        objQueue_Collection_dto.bmcslno = dtGrouping.Rows(0)("BMC_SLNO").ToString()
                        objQueue_Collection_dto.SampleType = dictSample("sampletype")
                        objQueue_Collection_dtos.Add(objQueue_Collection_dto)
                    Next
                End If
                ' Runs even when the bill query returned no rows, in which case the saved list is
                ' empty.
                strAppSlno = New SampleCollectionBLL().SaveBarCodeData(objQueue_Collection_dtos)
                If strAppSlno.Trim.Length > 0 Then
                    PrintResult = strAppSlno.Trim
                Else
                    PrintResult = ""
                End If
            Else
                Dim BillSlnoList As List(Of String) = SubData.Where(Function(dict) dict.ContainsKey("BmcSlno")).Select(Function(dict) dict("BmcSlno")).Distinct.ToList
                Dim dtbill As New DataTable
                dtbill = New SampleCollectionBLL().GetBillDetailsByBillNo("", BillSlnoList(0).ToString, HttpContext.Current.Session("HoCode").ToString().Trim(), "", "Y")
                If dtbill.Rows.Count > 0 Then
                    Dim dvbill As New DataView(dtbill)
                    Dim dtGrouping As DataTable = dvbill.ToTable(True, "PT_NO", "PTC_NAME", "BMD_DATE", "PTN_YEARAGE", "PTN_MONTHAGE", "PTN_DAYAGE", "PTC_SEX", "BMC_SLNO", "BM_NO", "BMC_CACR", "Prefix", "BMC_IPOP", "PGC_ALIAS", "SMC_DATE", "SMC_SLNO", "PDC_BARCODECHAR")
                    Dim dtSampleCode As DataTable = dvbill.ToTable(True, "SM_CODE")
                    Dim patGender As String = ""
                    Dim patAge As String = ""
                    Dim billType As String = ""
                    Dim patType As String = ""
                    Dim serviceno As String = ""
                    Dim docname As String = ""
                    Dim dtdocName As DataTable = New LabResultBLL().GetDocNameForBill(dtGrouping.Rows(0)("BMC_SLNO"))
                    If (Not IsNothing(dtdocName) AndAlso dtdocName.Rows.Count > 0) Then
                        docname = dtdocName.Rows(0)("DOC_NAME")
                        serviceno = If(Not IsDBNull(dtdocName.Rows(0)("PTC_SERVNO")), dtdocName.Rows(0)("PTC_SERVNO"), "")
                    End If
                    If Not IsDBNull(dtGrouping.Rows(0)("PTC_SEX")) Then
                        Select Case dtGrouping.Rows(0)("PTC_SEX")
                            Case "M"
                                patGender = "Male"
                            Case "F"
                                patGender = "Female"
                            Case Else
                                patGender = "Others"
                        End Select
                    End If

                    If Not IsDBNull(dtGrouping.Rows(0)("BMC_CACR")) Then
                        Select Case dtGrouping.Rows(0)("BMC_CACR")
                            Case "C"
                                billType = "Cash"
                            Case "R"
                                billType = "Credit"
                            Case "M"
                                billType = "Complimentary"
                            Case "I"
                                billType = "IP"
                            Case "O"
                                billType = "OP Credit"
                        End Select
                    End If
                    If dtGrouping.Rows(0)("PTN_YEARAGE") > 0 Then
                        If patAge <> "" Then
                            patAge = patAge & " / "
                        End If
                        patAge = patAge & dtGrouping.Rows(0)("PTN_YEARAGE") & "Y"
                    Else
                        If dtGrouping.Rows(0)("PTN_MONTHAGE") > 0 Then
                            If patAge <> "" Then
                                patAge = patAge & " "
                            End If
                            patAge = patAge & dtGrouping.Rows(0)("PTN_MONTHAGE") & "M"
                        End If
                        If dtGrouping.Rows(0)("PTN_DAYAGE") > 0 Then
                            If patAge <> "" Then
                                patAge = patAge & " "
                            End If
                            patAge = patAge & dtGrouping.Rows(0)("PTN_DAYAGE") & "D"
                        End If
                    End If
                    If dtGrouping.Rows(0)("BMC_IPOP") = "I" Then
                        patType = "IP"
                    Else
                        patType = "OP"
                    End If
                    Dim ActSampChar As String = ""
                    If Not IsDBNull(dtGrouping.Rows(0)("PDC_BARCODECHAR")) Then
                        ActSampChar = "(" & dtGrouping.Rows(0)("PDC_BARCODECHAR") & ")"
                    Else
                        ActSampChar = ""
                    End If
                    ' For each distinct sample code, the MAINALIAS values and sample numbers of
                    ' its rows are joined with commas. A requested sample gets a label for every
                    ' sample code whose list contains its number. For example, code S1 with rows
                    ' CBC/101 and ESR/101 gives the label text "CBC,ESR" for sample 101.
                    For Each drSampleCode As DataRow In dtSampleCode.Rows
                        Dim mainAlias As String = ""
                        Dim sampleNos As String = ""
                        For Each drBill As DataRow In dtbill.Select("[SM_CODE]='" & drSampleCode("SM_CODE") & "'")
                            mainAlias = mainAlias & drBill("MAINALIAS") & ","
                            sampleNos = sampleNos & drBill("SMC_SLNO") & ","
                        Next
                        mainAlias = mainAlias.TrimEnd(","c)
                        sampleNos = sampleNos.TrimEnd(","c)
                        For Each dictSample As Dictionary(Of String, String) In SubData
                            If sampleNos.Split(","c).Contains(dictSample("SampleNo").Trim()) Then
                                Dim objQueue_Collection_dto As New SampleCollectionPrintDto
                                objQueue_Collection_dto.Age = patAge
                                objQueue_Collection_dto.BillType = billType
                                objQueue_Collection_dto.Gender = patGender
                                objQueue_Collection_dto.NoCopy = CInt(dictSample("PrintQty").Trim())
                                objQueue_Collection_dto.Ptno = If(IsDBNull(dtGrouping.Rows(0)("PT_NO").ToString()), "", dtGrouping.Rows(0)("PT_NO").ToString())
                                objQueue_Collection_dto.Ptname = dtGrouping.Rows(0)("Prefix").ToString + "." + dtGrouping.Rows(0)("PTC_NAME").ToString
                                objQueue_Collection_dto.SampleNo = dictSample("SampleNo").Trim()
                                objQueue_Collection_dto.Bilno = dtGrouping.Rows(0)("BM_NO").ToString()
                                objQueue_Collection_dto.UserCode = HttpContext.Current.Session("UserCode").ToString.Trim
                                objQueue_Collection_dto.PType = patType
                                objQueue_Collection_dto.SampleChar = mainAlias
                                If dtGrouping.Select("SMC_SLNO='" + dictSample("SampleNo").Trim() + "'").Count > 0 Then
                                    Dim samplebill As DataTable = dtGrouping.Select("SMC_SLNO='" + dictSample("SampleNo").Trim() + "'").CopyToDataTable
                                    genFun.ConvertToDate(genFun.GetDateString(CDate(samplebill.Rows(0)("SMC_DATE").ToString()), "dd/MM/yyyy hh:mm tt"), objQueue_Collection_dto.SampleDate, "dd/MM/yyyy hh:mm tt")
                                Else
                                    objQueue_Collection_dto.SampleDate = Date.MinValue
                                End If
                                objQueue_Collection_dto.ServiceNo = serviceno
                                objQueue_Collection_dto.DocName = docname
                                objQueue_Collection_dto.bmcslno = dtGrouping.Rows(0)("BMC_SLNO").ToString()
                                objQueue_Collection_dto.SampleType = dictSample("sampletype")
                                objQueue_Collection_dtos.Add(objQueue_Collection_dto)
                            End If
                        Next
                    Next
                End If
                strAppSlno = New SampleCollectionBLL().SaveBarCodeData(objQueue_Collection_dtos)
                If strAppSlno.Trim.Length > 0 Then
                    PrintResult = strAppSlno.Trim
                Else
                    PrintResult = ""
                End If
            End If
            Return PrintResult
        Catch ex As Exception
            genFun.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Hands the view-state sample table to the preview page through Session("SampleData") and
    ''' opens a ResultPrintPreview URL keyed by the bill serial. Nothing opens when the table has no
    ''' rows.
    ''' </summary>
    Protected Sub btnPrint_ServerClick(sender As Object, e As EventArgs) Handles btnPrint.ServerClick
        Dim dosprint As Integer
        dosprint = 0
        dosprint = CInt(ConfigurationManager.AppSettings("DosPrintInSample"))
        If IsNothing(dosprint) Then
            dosprint = 0
        End If
        Dim Url As String = ""
        dosprint = 0
        If dosprint = 0 Then
            Url = "ResultPrintPreview.aspx?Page=SamplePrint&PrintStat=Y&BillNo=" & hidbmcslno.Value
        Else
            Url = "ResultPrintPreview.aspx?Page=SampleDosPrint&PrintStat=Y&BillNo=" & hidbmcslno.Value
        End If

        Dim dtsampdata As DataTable
        dtsampdata = ViewState("Sample")
        Session("SampleData") = dtsampdata
        If dtsampdata.Rows.Count > 0 Then
            _genFun.RunScript(Me, "PrintPreview('" & Url & "');", True)
        End If
    End Sub

    ''' <summary>
    ''' Re-reads the bill using the raw Bsno from the query string and re-enables accept. It then
    ''' hides the print and barcode buttons and closes the sample dialog, which
    ''' LoadSampleCollectionGrid would reveal again on its next load.
    ''' </summary>
    Protected Sub btnRefresh_ServerClick(sender As Object, e As EventArgs) Handles btnRefresh.ServerClick
        GetBillDetailsByBillNo(Request("BillNo").Trim(), Request("Bsno"), Session("PgCode"))
        btnAccept.Disabled = False
        _genFun.RunScript(Me, "$('#btnPrint').hide();$('#btnDosPrint').hide();$('#btnbarCode').hide();$('#divSample').dialog('close');", True)
    End Sub

    Protected Sub btndummy_ServerClick(sender As Object, e As EventArgs) Handles btndummy.ServerClick
        ' billSlno was set from Bsno earlier in this request's Page_Load, so this reloads the same
        ' bill serial the page opened with.
        GetBillDetailsByBillNo(Request("BillNo").Trim(), billSlno, Session("PgCode"))
    End Sub

    ''' <summary>
    ''' Returns an empty string for DBNull. When the trimmed text is longer than 30 characters, it
    ''' returns the first 30 characters of the untrimmed text plus "..."; otherwise it returns the
    ''' value unchanged. For example, a 40-character remark becomes 30 characters followed by "...".
    ''' </summary>
    Public Function TrimData(ByVal Val As Object) As String
        If IsDBNull(Val) Then
            Return ""
        Else
            If Val.ToString.Trim.Length > 30 Then
                Return Val.ToString.Substring(0, 30) + "..."
            Else
                Return Val
            End If
        End If
    End Function

    ''' <summary>
    ''' Client-callable queueing for a whole bill serial, passed as SubData. It reads the
    ''' sample-wise rows and queues each row that has a sample number PGN_DEFABARCODEQTY times, each
    ''' entry with NoCopy 1. For example, a default quantity of 3 adds three identical entries. It
    ''' returns SaveBarCodeData's trimmed string, or an empty string when the bill has no rows.
    ''' </summary>
    <WebMethod()>
    Public Shared Function BarCodePrintGroup(ByVal SubData As String) As String
        Dim PrintResult As String = ""
        Dim genFun As New GenFunction
        Dim objLab As Object
        Dim LabOutlet As String = ""
        Dim GroupWiseView As String = ""
        If IsNothing(HttpContext.Current.Session("LbCode")) Then
            LabOutlet = New LabResultBLL().GetLabOutLet(HttpContext.Current.Session("HoCode").ToString().Trim()).Trim
        Else
            LabOutlet = HttpContext.Current.Session("LbCode").ToString()
        End If
        objLab = New LabResultBLL().GetLabParameter(CStr(HttpContext.Current.Session("HoCode")), LabOutlet)
        With objLab
            GroupWiseView = .GroupwiseView
        End With
        Dim objQueue_Collection_dtos As List(Of SampleCollectionPrintDto)
        Dim strAppSlno As String
        Try
            Dim dt As New DataTable
            dt = New SampleCollectionBLL().GetBillDetailsByBillNo("", SubData, HttpContext.Current.Session("HoCode").ToString().Trim(), "", "N")
            If dt.Rows.Count > 0 Then
                Dim dvGrouping = New DataView(dt)
                Dim dtGrouping = dvGrouping.ToTable(True, "PT_NO", "PTC_NAME", "BMD_DATE", "PTN_YEARAGE", "PTN_MONTHAGE", "PTN_DAYAGE", "PTC_SEX", "BMC_SLNO", "BM_NO", "BMC_CACR", "Prefix", "BMC_IPOP", "PGC_ALIAS", "PGN_DEFABARCODEQTY", "SMC_SLNO", "PDC_BARCODECHAR", "SMC_DATE", "SAMPLE")
                Dim serviceno As String = ""
                Dim docname As String = ""
                Dim dtdocName As DataTable = New LabResultBLL().GetDocNameForBill(dtGrouping.Rows(0)("BMC_SLNO"))
                If (Not IsNothing(dtdocName) AndAlso dtdocName.Rows.Count > 0) Then
                    docname = dtdocName.Rows(0)("DOC_NAME")
                    serviceno = If(Not IsDBNull(dtdocName.Rows(0)("PTC_SERVNO")), dtdocName.Rows(0)("PTC_SERVNO"), "")
                End If
                objQueue_Collection_dtos = New List(Of SampleCollectionPrintDto)
                For i1 = 0 To dtGrouping.Rows.Count - 1
                    ' Rows without a sample number are still iterated but add nothing, so only
                    ' numbered samples are queued.
                    For i = 0 To dtGrouping.Rows(i1)("PGN_DEFABARCODEQTY") - 1
                        If Not IsDBNull(dtGrouping.Rows(i1)("SMC_SLNO")) Then
                            Dim patGender As String = ""
                            Dim patAge As String = ""
                            Dim billType As String = ""
                            Dim patType As String = ""
                            If Not IsDBNull(dtGrouping.Rows(i1)("PTC_SEX")) Then
                                Select Case dtGrouping.Rows(i1)("PTC_SEX")
                                    Case "M"
                                        patGender = "Male"
                                    Case "F"
                                        patGender = "Female"
                                    Case Else
                                        patGender = "Others"
                                End Select
                            End If

                            If Not IsDBNull(dtGrouping.Rows(i1)("BMC_CACR")) Then
                                Select Case dtGrouping.Rows(i1)("BMC_CACR")
                                    Case "C"
                                        billType = "Cash"
                                    Case "R"
                                        billType = "Credit"
                                    Case "M"
                                        billType = "Complimentary"
                                    Case "I"
                                        billType = "IP"
                                    Case "O"
                                        billType = "OP Credit"
                                End Select
                            End If
                            If dtGrouping.Rows(i1)("PTN_YEARAGE") > 0 Then
                                If patAge <> "" Then
                                    patAge = patAge & " / "
                                End If
                                patAge = patAge & dtGrouping.Rows(i1)("PTN_YEARAGE") & "Y"
                            Else
                                If dtGrouping.Rows(i1)("PTN_MONTHAGE") > 0 Then
                                    If patAge <> "" Then
                                        patAge = patAge & " "
                                    End If
                                    patAge = patAge & dtGrouping.Rows(i1)("PTN_MONTHAGE") & "M"
                                End If
                                If dtGrouping.Rows(i1)("PTN_DAYAGE") > 0 Then
                                    If patAge <> "" Then
                                        patAge = patAge & " "
                                    End If
                                    patAge = patAge & dtGrouping.Rows(i1)("PTN_DAYAGE") & "D"
                                End If
                            End If
                            If dtGrouping.Rows(i1)("BMC_IPOP") = "I" Then
                                patType = "IP"
                            Else
                                patType = "OP"
                            End If
                            Dim objQueue_Collection_dto As New SampleCollectionPrintDto
                            Dim ActSampChar As String = ""
                            If Not IsDBNull(dtGrouping.Rows(i1)("PDC_BARCODECHAR")) Then
                                ActSampChar = "(" & dtGrouping.Rows(i1)("PDC_BARCODECHAR") & ")"
                            Else
                                ActSampChar = ""
                            End If
                            objQueue_Collection_dto.Age = patAge
                            objQueue_Collection_dto.BillType = billType
                            objQueue_Collection_dto.Gender = patGender
                            objQueue_Collection_dto.NoCopy = 1
                            objQueue_Collection_dto.Ptno = If(IsDBNull(dtGrouping.Rows(i1)("PT_NO").ToString()), "", dtGrouping.Rows(i1)("PT_NO").ToString())
                            objQueue_Collection_dto.Ptname = dtGrouping.Rows(i1)("Prefix").ToString + "." + dtGrouping.Rows(0)("PTC_NAME").ToString
                            objQueue_Collection_dto.SampleNo = dtGrouping.Rows(i1)("SMC_SLNO").ToString().Trim()
                            objQueue_Collection_dto.Bilno = dtGrouping.Rows(i1)("BM_NO").ToString()
                            objQueue_Collection_dto.UserCode = HttpContext.Current.Session("UserCode").ToString.Trim
                            objQueue_Collection_dto.PType = patType
                            objQueue_Collection_dto.SampleChar = dtGrouping.Rows(i1)("PGC_ALIAS").ToString + ActSampChar
                            genFun.ConvertToDate(genFun.GetDateString(CDate(dtGrouping.Rows(i1)("SMC_DATE").ToString()), "dd/MM/yyyy hh:mm tt"), objQueue_Collection_dto.SampleDate, "dd/MM/yyyy hh:mm tt")
                            objQueue_Collection_dto.ServiceNo = serviceno
                            objQueue_Collection_dto.DocName = docname
                            objQueue_Collection_dto.bmcslno = dtGrouping.Rows(i1)("BMC_SLNO").ToString()
                            objQueue_Collection_dto.SampleType = dtGrouping.Rows(i1)("SAMPLE").ToString()
                            objQueue_Collection_dtos.Add(objQueue_Collection_dto)
                        End If
                    Next
                Next
                strAppSlno = New SampleCollectionBLL().SaveBarCodeData(objQueue_Collection_dtos)
                If strAppSlno.Trim.Length > 0 Then
                    PrintResult = strAppSlno.Trim
                Else
                    PrintResult = ""
                End If
            End If
            Return PrintResult
        Catch ex As Exception
            genFun.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Reloads the sample and acceptance grids for the current bill serial without re-reading the
    ''' bill. The outlet is resolved the same way as in Page_Load before the acceptance query.
    ''' </summary>
    Protected Sub btnDummyNew_ServerClick(sender As Object, e As EventArgs) Handles btnDummyNew.ServerClick
        If IsNothing(Session("LbCode")) Then
            LabOutlet = New LabResultBLL().GetLabOutLet(Session("HoCode").ToString().Trim()).Trim
        Else
            LabOutlet = Session("LbCode").ToString()
        End If
        LoadSampleCollectionGrid(hidbmcslno.Value)
        LoadDataForAcceptance(hidbmcslno.Value, LabOutlet)
    End Sub

    ''' <summary>
    ''' Shows or hides table cells per row as the repeater binds: outside-test cells depend on the
    ''' SHOW_OUTSIDE_SAMPLECOLLECT user right, and sub-test cells depend on the view mode. Item rows
    ''' also get the remark icon and a pickup-cell colour.
    ''' </summary>
    Protected Sub RptBillDetails_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles RptBillDetails.ItemDataBound
        Dim Outside As Boolean = False
        Dim OutsideCount As Integer
        ' The rights count is queried for every bound item, header included. A positive count also
        ' sets hidOutsideRight to "Y" for the client.
        OutsideCount = New LabResultBLL().GetUserRightsCount(Session("HoCode"), Session("UserCode"), Session("UserName"), "LR", "S", "SHOW_OUTSIDE_SAMPLECOLLECT")
        If OutsideCount > 0 Then
            Outside = True
            hidOutsideRight.Value = "Y"
        End If
        If e.Item.ItemType = ListItemType.Header Then
            If Outside Then
                CType(e.Item.FindControl("thoutside"), HtmlTableCell).Style.Remove("display")
            Else
                CType(e.Item.FindControl("thoutside"), HtmlTableCell).Style.Add("display", "none")
            End If
            ' The sub-test column is hidden in group-wise mode only when no from parameter is
            ' present. With from=Sample the markup's own style stays.
            If IsNothing(Request("from")) Then
                If GroupWiseView = "Y" Then
                    CType(e.Item.FindControl("thsubtest"), HtmlTableCell).Style.Add("display", "none")
                Else
                    CType(e.Item.FindControl("thsubtest"), HtmlTableCell).Style.Remove("display")
                End If
            End If
        End If
        If (e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item) Then
            If Outside Then
                CType(e.Item.FindControl("tdPickup"), HtmlTableCell).Style.Remove("display")
            Else
                CType(e.Item.FindControl("tdoutside"), HtmlTableCell).Style.Add("display", "none")
            End If
            If IsNothing(Request("from")) Then
                If GroupWiseView = "Y" Then
                    CType(e.Item.FindControl("tdsubtest"), HtmlTableCell).Style.Add("display", "none")
                Else
                    CType(e.Item.FindControl("tdsubtest"), HtmlTableCell).Style.Remove("display")
                End If
            End If
            ' The remark icon appears only when the bound bill remark has non-blank text.
            If CType(e.Item.FindControl("hdnBillRemark"), HtmlInputHidden).Value.Trim <> "" Then
                CType(e.Item.FindControl("imgRemarks"), HtmlImage).Visible = True
            Else
                CType(e.Item.FindControl("imgRemarks"), HtmlImage).Visible = False
            End If
            ' A non-blank container colour from the bound row becomes the pickup cell's background
            ' colour.
            If CType(e.Item.FindControl("hidColor"), HtmlInputHidden).Value.Trim <> "" Then
                CType(e.Item.FindControl("tdPickup"), HtmlTableCell).Style.Add("background-color", CType(e.Item.FindControl("hidColor"), HtmlInputHidden).Value.Trim)
            Else
                CType(e.Item.FindControl("tdPickup"), HtmlTableCell).Style.Remove("display")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Passes the view-state sample table to Session("SampleData") and asks the client to confirm
    ''' the DOS print. Nothing happens when the table has no rows.
    ''' </summary>
    Protected Sub btnDosPrint_ServerClick(sender As Object, e As EventArgs) Handles btnDosPrint.ServerClick
        Dim dtsampdata As DataTable
        dtsampdata = ViewState("Sample")
        Session("SampleData") = dtsampdata
        If dtsampdata.Rows.Count > 0 Then
            _genFun.RunScript(Me, "confirmPrint();", True)
        End If
    End Sub

End Class
