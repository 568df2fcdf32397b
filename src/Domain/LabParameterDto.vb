Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>The lab parameters of one lab outlet.</summary>
    Public Class LabParameterDto
        ''' <summary>
        ''' Each property is the text of one LAB_PARAMETER column as GetLabParameter copies it. A
        ''' NULL column arrives as an empty string.
        ''' </summary>
        Public Property SCRequired As String
        Public Property WorkListRequired As String
        Public Property BacodeQtyFromProgroup As String
        Public Property GroupwiseView As String
        Public Property SampNoGenType As String
        Public Property blcksampleforpendingopbill As String
    End Class
End Namespace
