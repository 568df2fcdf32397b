Partial Public Class LabResult_SampleCollectionInterface

    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager

    Protected WithEvents divLoadMessage As Global.System.Web.UI.UpdateProgress

    Protected WithEvents Div_Patient_No As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    Protected WithEvents Div_Patient_Name As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    Protected WithEvents Div_Age As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    Protected WithEvents Div_Gender As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    Protected WithEvents Div_Bill_No As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    Protected WithEvents Div_Bill_Date As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    Protected WithEvents hidbmcslno As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    Protected WithEvents hidAccepeted As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    Protected WithEvents hdnptno As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    Protected WithEvents hdnIPOP As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    Protected WithEvents hdnvisitno As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    Protected WithEvents hdnvisitdate As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    Protected WithEvents hdnDocode As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    Protected WithEvents hidOutsideRight As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    Protected WithEvents hidSampCollRequired As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    Protected WithEvents divNurseStationSel As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    Protected WithEvents hdnNSCode As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    Protected WithEvents ChkMasterCheck As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox

    Protected WithEvents div_allergy As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    Protected WithEvents RptBillDetails As Global.System.Web.UI.WebControls.Repeater

    Protected WithEvents hdnSlno As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    Protected WithEvents RptSample As Global.System.Web.UI.WebControls.Repeater

    Protected WithEvents BtnDelete As Global.System.Web.UI.WebControls.Button

    Protected WithEvents RptAccept As Global.System.Web.UI.WebControls.Repeater

    Protected WithEvents tbdybarcode As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    Protected WithEvents btnAddAlrgy As Global.System.Web.UI.HtmlControls.HtmlImage

    Protected WithEvents btSave As Global.System.Web.UI.WebControls.Button

    Protected WithEvents btnPrint As Global.System.Web.UI.HtmlControls.HtmlInputButton

    Protected WithEvents btnDosPrint As Global.System.Web.UI.HtmlControls.HtmlInputButton

    Protected WithEvents btnbarCode As Global.System.Web.UI.HtmlControls.HtmlInputButton

    Protected WithEvents btnTempButton As Global.System.Web.UI.HtmlControls.HtmlInputButton

    Protected WithEvents btnAccept As Global.System.Web.UI.HtmlControls.HtmlInputButton

    Protected WithEvents btndel As Global.System.Web.UI.HtmlControls.HtmlInputButton

    Protected WithEvents hdndurations As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    Protected WithEvents hdnmaxduration As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    Protected WithEvents btnDummyNew As Global.System.Web.UI.HtmlControls.HtmlInputButton

    Protected WithEvents lblExpTime As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    Protected WithEvents divExpTime As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    Protected WithEvents btnRefresh As Global.System.Web.UI.HtmlControls.HtmlInputButton

    Protected WithEvents btndummy As Global.System.Web.UI.HtmlControls.HtmlInputButton

    Protected WithEvents UpdatePanel1 As Global.System.Web.UI.UpdatePanel

    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

End Class
