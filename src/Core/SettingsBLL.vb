Imports Cylaza.Sysatro.CAS.Domain

Namespace Cylaza.Sysatro.CAS.Core

    Public Class SettingsBLL

        Public Function GetHospitalSettings() As HospitalSettingsDto
            Dim _HospitalSettingsDto As New HospitalSettingsDto
            ' LIMIT 1 takes a single row; with no row, or a failed query (GetDataTable then
            ' returns an empty table), every field keeps its empty default.
            Dim dt As DataTable = DataAccess.GetDataTable("SELECT WebImagePath, FtpImagePath, FtpUserName, FtpPassword FROM HospitalSettings LIMIT 1")
            If dt.Rows.Count > 0 Then
                ' & "" turns a DBNull column into an empty string rather than failing.
                _HospitalSettingsDto.WebImagePath = dt.Rows(0).Item("WebImagePath") & ""
                _HospitalSettingsDto.FtpImagePath = dt.Rows(0).Item("FtpImagePath") & ""
                _HospitalSettingsDto.FtpUserName = dt.Rows(0).Item("FtpUserName") & ""
                _HospitalSettingsDto.FtpPassword = dt.Rows(0).Item("FtpPassword") & ""
            End If
            Return _HospitalSettingsDto
        End Function

    End Class

End Namespace
