Namespace Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' One image row as SavePatientImages writes it: imageSlno becomes OIN_SLNO, imagePath FILENAME
    ''' and sRemarks DESCRIPTION; strings start empty and imageSlno at 0.
    ''' </summary>
    Public Class OPImageDto
        Public Property imagePath As String = ""
        Public Property PatientFileSize As String = ""
        Public Property PatientFileType As String = ""
        Public Property imageSlno As Integer
        Public Property sRemarks As String = ""
        Public Property DoCode As String = ""
        Public Property VisitNo As String = ""
        Public Property IpNo As String = ""
        Public Property PatientNo As String = ""
    End Class

End Namespace
