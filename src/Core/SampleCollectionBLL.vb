Imports System.Globalization
Imports Cylaza.Mediware.CAS.Domain
Imports Mono.Data.Sqlite

Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>Bills' lab tests, their sample numbers, acceptance into work groups and barcode labels.</summary>
    Public Class SampleCollectionBLL
        ''' <summary>
        ''' The column list ends before FROM so that the grouped view can append its SAMPLED column.
        ''' M is the bill line's procedure, M2 the sub test's main procedure and SB the sub test
        ''' itself. SBGrptest is "" when the sub test belongs to the line's own procedure, and Y
        ''' otherwise.
        ''' </summary>
        Private Const BillDetailsSql As String =
            "SELECT B.PT_NO, P.PTC_PTNAME AS PTC_NAME, P.PREFIX, B.BMD_DATE, P.PTN_YEARAGE, P.PTN_MONTHAGE, P.PTN_DAYAGE, P.PTC_SEX," &
            " B.BMC_SLNO, B.BM_NO, T.BMC_CNT, B.BMC_CACR, B.BMC_IPOP, S.SMC_DESC AS Sample, S.SM_CODE," &
            " M.PDC_DESC AS Main, M2.PDC_DESC AS Main2, M.PDC_ALIAS AS MAINALIAS, SB.PDC_DESC AS Sub," &
            " T.PD_CODE, T.TSC_PDCODESUB, T.TSC_MAIN_PDCODESUB, CASE WHEN T.TSC_MAIN_PDCODESUB = T.PD_CODE THEN '' ELSE 'Y' END AS SBGrptest," &
            " T.TSC_TESTOUTSIDE, T.TSC_TESTOUTSIDEREMARKS, T.SMC_SLNO, T.SMC_DATE, S.SMC_SAMPLECHAR," &
            " SB.PDN_DURATION AS Duration, SB.PDC_DURTYPE AS Dur_Type, C.PPC_CONTAINER, C.PPC_COLOR, O.OUC_NAME AS LABOUTNAME, SB.OU_CODE AS LABOUTLET," &
            " SB.PDC_POSTTEST, SB.PDC_BARCODECHAR, G.PG_SAMPCH, G.PGC_ALIAS, G.PGN_DEFABARCODEQTY, SB.TSN_SAMPLEORDER, D.BILLREMARK"
        Private Const BillDetailsFrom As String =
            " FROM BILL_MAST B JOIN PATIENT P ON P.PT_NO = B.PT_NO" &
            " JOIN BILL_DETL D ON D.BMC_SLNO = B.BMC_SLNO" &
            " JOIN LAB_TEST T ON T.BMC_SLNO = D.BMC_SLNO AND T.BMC_CNT = D.BMC_CNT" &
            " JOIN PROCEDURES M ON M.PD_CODE = T.PD_CODE JOIN PROCEDURES M2 ON M2.PD_CODE = T.TSC_MAIN_PDCODESUB JOIN PROCEDURES SB ON SB.PD_CODE = T.TSC_PDCODESUB" &
            " JOIN PROCEDURE_GROUP G ON G.PG_CODE = M.PG_CODE LEFT JOIN SAMPLE_TYPE S ON S.SM_CODE = SB.SM_CODE" &
            " LEFT JOIN CONTAINER C ON C.PPC_CODE = SB.PPC_CODE LEFT JOIN OUTLET O ON O.OU_CODE = SB.OU_CODE" &
            " WHERE B.HO_CODE = @p0 AND (@p1 = '' OR B.BM_NO = @p1) AND (@p2 = '' OR B.BMC_SLNO = @p2)"

        ''' <summary>Makes the lab test rows of a bill from its procedures and their sub tests, where they are not there yet.</summary>
        Public Function ExecuteLabProcedure(ByVal ptNo As String, ByVal bsno As String) As Boolean
            ' Adds one LAB_TEST row for each PROCEDURE_SUB entry of each bill line. NOT EXISTS
            ' skips sub tests that are already present, so a second run inserts nothing. An empty
            ' ptNo skips the patient check.
            Using connection = OpenConnection()
                Execute(connection, Nothing,
                    "INSERT INTO LAB_TEST (BMC_SLNO, BMC_CNT, PD_CODE, TSC_MAIN_PDCODESUB, TSC_PDCODESUB)" &
                    " SELECT D.BMC_SLNO, D.BMC_CNT, D.PD_CODE, S.TSC_MAIN_PDCODESUB, S.TSC_PDCODESUB" &
                    " FROM BILL_MAST B JOIN BILL_DETL D ON D.BMC_SLNO = B.BMC_SLNO JOIN PROCEDURE_SUB S ON S.PD_CODE = D.PD_CODE" &
                    " WHERE B.BMC_SLNO = @p0 AND (@p1 = '' OR B.PT_NO = @p1) AND NOT EXISTS (SELECT 1 FROM LAB_TEST T" &
                    " WHERE T.BMC_SLNO = D.BMC_SLNO AND T.BMC_CNT = D.BMC_CNT AND T.TSC_PDCODESUB = S.TSC_PDCODESUB)", bsno, ptNo)
            End Using
            ' Answers True whether or not any row was inserted.
            Return True
        End Function

        ''' <summary>The lab tests of a bill, one row a sub test; groupWiseView Y gives one row a bill line, whose sample number stays empty while one of its sub tests has none.</summary>
        Public Function GetBillDetailsByBillNo(ByVal billNo As String, ByVal billSlno As String, ByVal hoCode As String, ByVal pgCodes As String, ByVal groupWiseView As String) As DataTable
            ' The order of these values must match @p0 (hospital), @p1 (bill number) and @p2 (bill
            ' serial) in BillDetailsFrom.
            Dim values As New List(Of Object) From {hoCode, billNo, billSlno}
            Dim filter = ""
            ' A list such as "'BIO','HEM'" adds " AND M.PG_CODE IN (@p3, @p4)". A blank list
            ' applies no group filter.
            If pgCodes.Trim().Length > 0 Then
                filter = " AND M.PG_CODE " & InList(pgCodes, values)
            End If
            ' Any value other than Y gives the one-row-per-sub-test view. In the grouped view
            ' SAMPLED is 1 only when every sub test of the line is numbered. For example, with GLU
            ' numbered and TBIL not, the row is taken from TBIL and SMC_SLNO is empty.
            If groupWiseView = "Y" Then
                ' With a single MIN(), SQLite takes the other columns from the row it picked: a sub test without a sample number when there is one.
                Return GetTable(BillDetailsSql & ", MIN(T.SMC_SLNO IS NOT NULL) AS SAMPLED" & BillDetailsFrom & filter & " GROUP BY T.BMC_SLNO, T.BMC_CNT ORDER BY T.BMC_CNT", values.ToArray())
            End If
            ' The order keeps the sub tests of each bill line together, grouped under their main
            ' procedure.
            Return GetTable(BillDetailsSql & BillDetailsFrom & filter & " ORDER BY T.BMC_CNT, T.TSC_MAIN_PDCODESUB, T.TSC_PDCODESUB", values.ToArray())
        End Function

        Public Function GetBillDetailsParam(ByVal quotedBsno As String, ByVal hoCode As String) As DataTable
            Dim values As New List(Of Object) From {hoCode}
            ' quotedBsno may list several bill serials, giving one row for each matching bill of
            ' the hospital.
            Dim sql = "SELECT OPC_SLNO, BMC_CACR, BMC_ER FROM BILL_MAST WHERE HO_CODE = @p0 AND BMC_SLNO " & InList(quotedBsno, values)
            Return GetTable(sql, values.ToArray())
        End Function

        ''' <summary>The tests of a bill that have a sample number and no result yet.</summary>
        Public Function GetSampleCollectionData(ByVal bmcSlno As String, ByVal sampleNo As String, ByVal outlet As String) As DataTable
            ' Returns only numbered tests whose TSC_ENTERED is N. Empty sampleNo or outlet skips
            ' that filter. Sorting by sample number keeps the tests of one sample next to each
            ' other.
            Return GetTable("SELECT T.TSC_ENTERED, T.SMC_SLNO, S.SMC_DESC AS SAMPLE, SB.PDC_DESC AS SUB, T.SMC_MARKED, T.SMC_DATE, T.BMC_SLNO, T.PD_CODE, T.TSC_PDCODESUB AS SMC_TSCPDCODE, T.BMC_CNT" &
                " FROM LAB_TEST T JOIN PROCEDURES SB ON SB.PD_CODE = T.TSC_PDCODESUB LEFT JOIN SAMPLE_TYPE S ON S.SM_CODE = SB.SM_CODE" &
                " WHERE T.BMC_SLNO = @p0 AND T.SMC_SLNO IS NOT NULL AND T.TSC_ENTERED = 'N' AND (@p1 = '' OR T.SMC_SLNO = @p1) AND (@p2 = '' OR T.SMC_OUTLET = @p2)" &
                " ORDER BY T.SMC_SLNO, T.BMC_CNT, T.TSC_PDCODESUB", bmcSlno, sampleNo, outlet)
        End Function

        ''' <summary>The samples of a bill sent to the lab outlet and not accepted yet.</summary>
        Public Function GetSampleCollectionDataForAcceptance(ByVal bmcSlno As String, ByVal labOutlet As String, ByVal hoCode As String) As DataTable
            ' Each row carries the same key columns that AcceptSample matches on, so it can be
            ' handed back to AcceptSample as it is.
            Return GetTable("SELECT SB.PDC_DESC AS SUB, T.BMC_SLNO, T.PD_CODE, T.TSC_PDCODESUB AS SMC_TSCPDCODE, T.BMC_CNT, T.SMC_SLNO" &
                " FROM LAB_TEST T JOIN BILL_MAST B ON B.BMC_SLNO = T.BMC_SLNO JOIN PROCEDURES SB ON SB.PD_CODE = T.TSC_PDCODESUB" &
                " WHERE T.BMC_SLNO = @p0 AND T.SMC_OUTLET = @p1 AND B.HO_CODE = @p2 AND T.SMC_SLNO IS NOT NULL AND T.SMC_ACCEPTED = 'N'" &
                " ORDER BY T.SMC_SLNO, T.BMC_CNT, T.TSC_PDCODESUB", bmcSlno, labOutlet, hoCode)
        End Function

        Public Function GetWorkGroupDetails(ByVal hoCode As String, ByVal labOutlet As String) As DataTable
            ' Gives one row for each procedure of each work group of the outlet. A procedure
            ' listed in two groups appears twice.
            Return GetTable("SELECT P.PD_CODE, W.WG_CODE, W.WGC_DESC FROM WORK_GROUP W JOIN WORK_GROUP_PROC P ON P.WG_CODE = W.WG_CODE WHERE W.HO_CODE = @p0 AND W.OU_CODE = @p1 ORDER BY W.WGC_DESC", hoCode, labOutlet)
        End Function

        Public Function GetWorkNo(ByVal hoCode As String, ByVal labOutlet As String) As DataTable
            ' WGN_LASTNO is the counter that AcceptSample moves forward.
            Return GetTable("SELECT WG_CODE, WGC_STARTCHAR, WGN_LASTNO FROM WORK_GROUP WHERE HO_CODE = @p0 AND OU_CODE = @p1", hoCode, labOutlet)
        End Function

        ''' <summary>Y when accepting samples asks for a user name and password.</summary>
        Public Function GetSampleAcceptAutorization(ByVal hoCode As String) As String
            ' Reads only the first parameter row of the hospital. Answers "" when there is no row
            ' or the value is NULL.
            Return If(GetValue("SELECT LPC_ACCEPTAUTH FROM LAB_PARAMETER WHERE HO_CODE = @p0 LIMIT 1", hoCode), "").ToString()
        End Function

        Public Function GetHospitalHolidays(ByVal hoCode As String) As DataTable
            ' strftime turns each stored date into dd/mm/yyyy text. It yields NULL for a value
            ' SQLite cannot read as a date.
            Return GetTable("SELECT strftime('%d/%m/%Y', HOD_DATE) AS hod_date FROM HOLIDAY WHERE HO_CODE = @p0", hoCode)
        End Function

        ''' <summary>Gives each test a sample number: the tests of a bill with the same prefix, sample type and destination share one,
        ''' which is the prefix and the next of the last number given with that prefix.</summary>
        Public Function GenerateSampleNumber(ByVal samples As List(Of SampleCollectionDto)) As Boolean
            ' Every test in this call gets the same timestamp.
            Dim now = Stamp(DateTime.Now)
            ' Maps each grouping key to the number already given in this call, so tests that share
            ' a key share a number.
            Dim numbers As New Dictionary(Of String, String)
            ' Counters and test updates commit together. Returning before Commit disposes the
            ' transaction uncommitted, which undoes the counter increments as well.
            Using connection = OpenConnection(), transaction = connection.BeginTransaction()
                For Each sample In samples
                    Dim prefix = If(sample.SampleNogenerationChar, "")
                    Dim sampleType = GetTable(connection, transaction, "SELECT SM_CODE FROM PROCEDURES WHERE PD_CODE = @p0", sample.SubPdCode)
                    ' For example "B1|BC|SER|LAB1": bill serial, prefix, sample type and
                    ' destination. A sub test whose procedure is missing contributes "" as its
                    ' sample type.
                    Dim key = String.Join("|", sample.BillSlno, prefix, If(sampleType.Rows.Count > 0, sampleType.Rows(0)(0).ToString(), ""), sample.DestinationOutlet)
                    If Not numbers.ContainsKey(key) Then
                        ' With prefix "BC" and a stored last number of 41, this gives "BC42". The
                        ' counter belongs to the hospital and prefix, not the bill, so numbers
                        ' keep rising across bills.
                        numbers(key) = prefix & NextNumber(connection, transaction, sample.MultiHospitalCode, prefix)
                    End If
                    ' Only tests that still have no number are updated. Marked Nothing becomes Y
                    ' and OutsideTest Nothing becomes N. If no row matches, because the test is
                    ' already numbered or not found, the whole call fails and rolls back.
                    If Execute(connection, transaction, "UPDATE LAB_TEST SET SMC_SLNO = @p0, SMC_DATE = @p1, SMC_MARKED = COALESCE(@p2, 'Y'), SMC_OUTLET = @p3, SMC_USER = @p4," &
                            " TSC_TESTOUTSIDE = @p5, TSC_TESTOUTSIDEREMARKS = @p6 WHERE BMC_SLNO = @p7 AND BMC_CNT = @p8 AND PD_CODE = @p9 AND TSC_PDCODESUB = @p10 AND SMC_SLNO IS NULL",
                            numbers(key), now, sample.Marked, sample.DestinationOutlet, sample.UserCode, If(sample.OutsideTest, "N"), sample.OutsideTestRemarks,
                            sample.BillSlno, sample.BillCnt, sample.MainPdCode, sample.SubPdCode) = 0 Then
                        Return False
                    End If
                Next
                transaction.Commit()
            End Using
            ' Answers False for an empty list even though nothing failed.
            Return samples.Count > 0
        End Function

        ''' <summary>
        ''' The first use of a hospital and prefix stores 1 and returns 1. Later uses return last +
        ''' 1, so 41 becomes 42. Reading and writing inside the caller's transaction keeps them
        ''' together.
        ''' </summary>
        Private Function NextNumber(ByVal connection As SqliteConnection, ByVal transaction As SqliteTransaction, ByVal hoCode As String, ByVal prefix As String) As Long
            Dim last = GetTable(connection, transaction, "SELECT SNN_LASTNO FROM SAMPLE_NUMBER WHERE HO_CODE = @p0 AND SNC_PREFIX = @p1", hoCode, prefix)
            If last.Rows.Count = 0 Then
                Execute(connection, transaction, "INSERT INTO SAMPLE_NUMBER (HO_CODE, SNC_PREFIX, SNN_LASTNO) VALUES (@p0, @p1, 1)", hoCode, prefix)
                Return 1
            End If
            Dim number = CLng(last.Rows(0)(0)) + 1
            Execute(connection, transaction, "UPDATE SAMPLE_NUMBER SET SNN_LASTNO = @p2 WHERE HO_CODE = @p0 AND SNC_PREFIX = @p1", hoCode, prefix, number)
            Return number
        End Function

        ''' <summary>Takes the sample numbers off their tests and keeps who deleted each, when and why; fails whole when one is not found.</summary>
        Public Function DeleteSampleNumber(ByVal samples As List(Of SampleCollectionDto)) As Boolean
            ' All or nothing: the first test that cannot be cleared leaves the transaction
            ' uncommitted, so no number is removed and no audit row is kept.
            Using connection = OpenConnection(), transaction = connection.BeginTransaction()
                For Each sample In samples
                    ' Clears a test only when it still carries this sample number and its
                    ' TSC_ENTERED is N. A test with results entered makes the whole batch fail.
                    If Execute(connection, transaction, "UPDATE LAB_TEST SET SMC_SLNO = NULL, SMC_DATE = NULL, SMC_MARKED = NULL, SMC_OUTLET = NULL, SMC_USER = NULL" &
                            " WHERE BMC_SLNO = @p0 AND BMC_CNT = @p1 AND PD_CODE = @p2 AND TSC_PDCODESUB = @p3 AND SMC_SLNO = @p4 AND TSC_ENTERED = 'N'",
                            sample.BillSlno, sample.BillCnt, sample.MainPdCode, sample.SubPdCode, sample.SampleNo) = 0 Then
                        Return False
                    End If
                    ' The audit row is written only after its test is cleared. It keeps the
                    ' original sample date and the deletion time in Stamp format.
                    Execute(connection, transaction, "INSERT INTO SAMPLE_DELETED (SMC_SLNO, SMC_DATE, BMC_SLNO, BMC_CNT, PD_CODE, TSC_PDCODESUB, PT_NO, SDC_USER, SDD_DATE, SDC_REASON, SDC_MACHINE)" &
                        " VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10)",
                        sample.SampleNo, Stamp(sample.Sampledate), sample.BillSlno, sample.BillCnt, sample.MainPdCode, sample.SubPdCode, sample.PatientID,
                        sample.UserCode, Stamp(DateTime.Now), sample.Remarks, sample.MachineName)
                Next
                transaction.Commit()
            End Using
            Return samples.Count > 0
        End Function

        ''' <summary>Accepts samples into their work groups with their work numbers and moves each work group's last number on.</summary>
        Public Function AcceptSample(ByVal samples As List(Of SampleCollectionDto)) As Object
            ' Every acceptance in this call gets the same timestamp.
            Dim now = Stamp(DateTime.Now)
            Using connection = OpenConnection(), transaction = connection.BeginTransaction()
                For Each sample In samples
                    ' SMC_ACCEPTED = 'N' stops a sample from being accepted twice. No matching row
                    ' returns False, and the uncommitted transaction rolls back.
                    If Execute(connection, transaction, "UPDATE LAB_TEST SET SMC_ACCEPTED = 'Y', SMC_ACCEPTUSER = @p0, SMC_ACCEPTDATE = @p1, WG_CODE = @p2, SMC_WORKNO = @p3" &
                            " WHERE BMC_SLNO = @p4 AND BMC_CNT = @p5 AND PD_CODE = @p6 AND TSC_PDCODESUB = @p7 AND SMC_SLNO = @p8 AND SMC_ACCEPTED = 'N'",
                            sample.UserCode, now, sample.WorkGroupCode, sample.WorkListNo, sample.BillSlno, sample.BillCnt, sample.MainPdCode, sample.SubPdCode, sample.SampleNo) = 0 Then
                        Return False
                    End If
                    ' An empty LastNo leaves the counter alone. The counter is raised only when it
                    ' grows, so with the group at 100, two rows with LastNo 101 give 101 once. A
                    ' non-numeric LastNo makes CLng throw, and disposing the open transaction
                    ' undoes the batch.
                    If Not String.IsNullOrEmpty(sample.LastNo) Then
                        Execute(connection, transaction, "UPDATE WORK_GROUP SET WGN_LASTNO = @p1 WHERE WG_CODE = @p0 AND WGN_LASTNO < @p1", sample.WorkGroupCode, CLng(sample.LastNo))
                    End If
                Next
                transaction.Commit()
            End Using
            ' The Boolean result is answered boxed as Object.
            Return samples.Count > 0
        End Function

        ''' <summary>Queues the labels for the label printer under one new queue number, which it answers; empty when there was nothing to queue.</summary>
        Public Function SaveBarCodeData(ByVal labels As List(Of SampleCollectionPrintDto)) As String
            ' Nothing or an empty list opens no connection.
            If labels Is Nothing OrElse labels.Count = 0 Then
                Return ""
            End If
            Using connection = OpenConnection(), transaction = connection.BeginTransaction()
                ' Reads MAX + 1 over the whole queue inside the transaction, and every label of
                ' this call shares it. A highest number of 7 gives 8; an empty queue gives 1.
                Dim queueNo = CLng(GetTable(connection, transaction, "SELECT COALESCE(MAX(BQN_NO), 0) + 1 FROM BARCODE_QUEUE").Rows(0)(0))
                For Each label In labels
                    Execute(connection, transaction, "INSERT INTO BARCODE_QUEUE (BQN_NO, PT_NO, PTC_NAME, SMC_SLNO, BM_NO, BMC_SLNO, SAMPLETYPE, SAMPLECHAR, AGE, GENDER, BILLTYPE, PTYPE, DOC_NAME, PTC_SERVNO, SAMPLEDATE, COPIES, USC_CODE)" &
                        " VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, @p16)",
                        queueNo, label.Ptno, label.Ptname, label.SampleNo, label.Bilno, label.bmcslno, label.SampleType, label.SampleChar, label.Age, label.Gender,
                        label.BillType, label.PType, label.DocName, label.ServiceNo, Stamp(label.SampleDate), label.NoCopy, label.UserCode)
                Next
                transaction.Commit()
                Return queueNo.ToString()
            End Using
        End Function

        ''' <summary>
        ''' Invariant-culture, 24-hour text in year-first order, so stored dates sort as text and
        ''' SQLite date functions can read them.
        ''' </summary>
        Private Shared Function Stamp(ByVal value As Date) As String
            Return value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace
