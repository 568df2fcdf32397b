Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>One test of a bill as the sample collection page hands it to the business layer.</summary>
    Public Class SampleCollectionDto
        Public Property BillNo As String
        ''' <summary>
        ''' BillSlno, BillCnt, MainPdCode and SubPdCode together pick one LAB_TEST row in every
        ''' update.
        ''' </summary>
        Public Property BillSlno As String
        Public Property BillCnt As String
        Public Property MainPdCode As String
        Public Property SubPdCode As String
        Public Property UserCode As String
        Public Property UserName As String
        ''' <summary>
        ''' Selects the sample number counter, together with the prefix.
        ''' </summary>
        Public Property MultiHospitalCode As String
        Public Property OriginalOuCode As String
        Public Property DestinationOutlet As String
        Public Property Marked As String
        Public Property OutsideTest As String
        Public Property OutsideTestRemarks As String
        Public Property UserDomainName As String
        Public Property MachineName As String
        Public Property AppName As String
        ''' <summary>
        ''' The prefix of the sample number; Nothing counts as "".
        ''' </summary>
        Public Property SampleNogenerationChar As String
        ''' <summary>
        ''' Deleting or accepting must match the test's current sample number.
        ''' </summary>
        Public Property SampleNo As String
        Public Property Remarks As String
        Public Property PatientName As String
        Public Property PatientID As String
        Public Property Sampledate As Date
        Public Property SampleName As String
        Public Property SampCollRequired As String
        ''' <summary>
        ''' Numeric text that the work group's WGN_LASTNO is raised to; empty leaves the counter
        ''' alone.
        ''' </summary>
        Public Property LastNo As String
        Public Property WorkListNo As String
        Public Property WorkGroupCode As String
    End Class
End Namespace
