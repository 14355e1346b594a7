Imports MySqlConnector

Namespace Cylaza.Sysatro.CAS.Core

    Public Class OperationNotesBLL

        Public Function GeOpNotesDPCode(ByVal DoCode As String) As DataTable
            ' Gives the doctor's department code; an unknown DoCode gives an empty table.
            Return DataAccess.GetDataTable("SELECT Dp_code FROM Doctor WHERE DoCode = @DoCode", New MySqlParameter("@DoCode", DoCode & ""))
        End Function

        ' The department's templates (patFile 'N') and the patient's own images (patFile 'Y').
        Public Function GetImages(ByVal DpCode As String, ByVal PtNo As String) As DataTable
            ' Department templates are shared by every patient of that department, while patient
            ' images match only their own PT_NO; both sets come out together in OIN_SLNO order.
            Return DataAccess.GetDataTable("SELECT OIN_SLNO, OIC_DESC, OIC_FILENAME, patFile, Phy_DESC FROM OperationImage WHERE (patFile = 'N' AND Dp_code = @DpCode) OR (patFile = 'Y' AND PT_NO = @PtNo) ORDER BY OIN_SLNO", New MySqlParameter("@DpCode", DpCode & ""), New MySqlParameter("@PtNo", PtNo & ""))
        End Function

    End Class

End Namespace
