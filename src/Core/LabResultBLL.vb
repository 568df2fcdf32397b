Imports Cylaza.Mediware.CAS.Domain

Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>Lab outlets, lab parameters, procedure groups, visits and user rights of the lab.</summary>
    Public Class LabResultBLL
        ''' <summary>
        ''' Picks the lab outlet with the lowest code for the hospital. Answers "" when the hospital
        ''' has no lab outlet.
        ''' </summary>
        Public Function GetLabOutLet(ByVal hoCode As String) As String
            Return If(GetValue("SELECT OU_CODE FROM OUTLET WHERE HO_CODE = @p0 AND OUC_LAB = 'Y' ORDER BY OU_CODE LIMIT 1", hoCode), "").ToString()
        End Function

        ''' <summary>
        ''' Answers Nothing when the outlet has no parameter row. Otherwise only the first row is
        ''' read, and each column is copied as text, so a NULL column becomes "".
        ''' </summary>
        Public Function GetLabParameter(ByVal hoCode As String, ByVal labOutlet As String) As Object
            Dim dt = GetTable("SELECT * FROM LAB_PARAMETER WHERE HO_CODE = @p0 AND OU_CODE = @p1", hoCode, labOutlet)
            If dt.Rows.Count = 0 Then
                Return Nothing
            End If
            Dim row = dt.Rows(0)
            Return New LabParameterDto With {
                .SCRequired = row("LPC_SCREQUIRED").ToString(),
                .WorkListRequired = row("LPC_WORKLISTREQUIRED").ToString(),
                .BacodeQtyFromProgroup = row("LPC_BARCODEQTYFROMPG").ToString(),
                .GroupwiseView = row("LPC_GROUPWISEVIEW").ToString(),
                .SampNoGenType = row("LPC_SAMPNOGENTYPE").ToString(),
                .blcksampleforpendingopbill = row("LPC_BLOCKSAMPLE").ToString()}
        End Function

        ''' <summary>Y when a bill without its consolidated bill may not have samples collected.</summary>
        Public Function GetSampleCollectParam() As String
            ' Answers Nothing when the parameter row is missing or its value is NULL.
            Return GetValue("SELECT SPC_VALUE FROM SYS_PARAMETER WHERE SPC_CODE = 'SAMPLECOLLECT_CONSBILL'")
        End Function

        Public Function GetLastVisitNo(ByVal ptNo As String) As DataTable
            ' Answers at most one row, the latest visit by date. The lower-case aliases are the
            ' column names callers read.
            Return GetTable("SELECT VSC_SLNO AS vsc_slno, VSD_DATE AS vsd_date FROM VISIT WHERE PT_NO = @p0 ORDER BY VSD_DATE DESC LIMIT 1", ptNo)
        End Function

        Public Function GetProcedureGroups(ByVal appCode As String, ByVal userCode As String) As DataTable
            ' Lists only the groups linked to the user through USER_PROCGROUP.
            Return GetTable("SELECT G.PG_CODE, G.PGC_DESC FROM PROCEDURE_GROUP G JOIN USER_PROCGROUP U ON U.PG_CODE = G.PG_CODE WHERE G.APP_CODE = @p0 AND U.USC_CODE = @p1", appCode, userCode)
        End Function

        Public Function GetDocNameForBill(ByVal bmcSlno As String) As DataTable
            ' The inner joins give an empty table when the bill, its patient or its doctor has no
            ' row.
            Return GetTable("SELECT D.DOC_NAME, P.PTC_SERVNO FROM BILL_MAST B JOIN PATIENT P ON P.PT_NO = B.PT_NO JOIN DOCTOR D ON D.DO_CODE = B.DO_CODE WHERE B.BMC_SLNO = @p0", bmcSlno)
        End Function

        ''' <summary>
        ''' COUNT always answers one row, so CInt never receives Nothing. Any count above 0 means
        ''' the right is granted.
        ''' </summary>
        Public Function GetUserRightsCount(ByVal hoCode As String, ByVal userCode As String, ByVal userName As String, ByVal appCode As String, ByVal menuType As String, ByVal uniqueId As String) As Integer
            Return CInt(GetValue("SELECT COUNT(*) FROM USER_RIGHTS WHERE HO_CODE = @p0 AND USC_CODE = @p1 AND APP_CODE = @p2 AND MENU_TYPE = @p3 AND CMENU_UNIQUEID = @p4 AND URC_PROCESS = 'Y'", hoCode, userCode, appCode, menuType, uniqueId))
        End Function
    End Class
End Namespace
