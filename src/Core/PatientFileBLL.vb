Imports MySqlConnector

Namespace Cylaza.Sysatro.CAS.Core

    Public Class PatientFileBLL

        Public Function GetScannedFilePath(ByVal PtNo As String) As DataTable
            ' Gives the patient's FTP store address and credentials; a patient with no row gives
            ' an empty table.
            Return DataAccess.GetDataTable("SELECT SFC_FTPPATH, SFC_FTPPATHUSNAME, SFC_FTPPATHPWD FROM PatientFileStore WHERE PT_NO = @PtNo", New MySqlParameter("@PtNo", PtNo & ""))
        End Function

    End Class

End Namespace
