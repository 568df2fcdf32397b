Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>One barcode label entry for the label printer's queue.</summary>
    Public Class SampleCollectionPrintDto
        Public Property Age As String
        Public Property BillType As String
        Public Property Gender As String
        ''' <summary>
        ''' Stored in the queue as COPIES.
        ''' </summary>
        Public Property NoCopy As Integer
        Public Property Ptno As String
        Public Property Ptname As String
        Public Property SampleNo As String
        Public Property Bilno As String
        Public Property UserCode As String
        Public Property PType As String
        Public Property SampleChar As String
        ''' <summary>
        ''' Stored as yyyy-MM-dd HH:mm:ss text.
        ''' </summary>
        Public Property SampleDate As Date
        Public Property ServiceNo As String
        Public Property DocName As String
        ''' <summary>
        ''' Goes to BMC_SLNO, while Bilno goes to BM_NO.
        ''' </summary>
        Public Property bmcslno As String
        Public Property SampleType As String
    End Class
End Namespace
