Imports System.Web
Imports MySqlConnector
Imports Cylaza.Sysatro.CAS.Domain

Namespace Cylaza.Sysatro.CAS.Core

    Public Class OpConsultBLL

        ' The page keys a saved drawing by the image it was drawn on, so PFID is that image's OIN_SLNO.
        Public Function GetSavedPatientImages(ByVal PtNo As String, ByVal VisitNo As String, ByVal IpNo As String, ByVal DoCode As String, ByVal Slno As Integer) As DataTable
            ' @Slno 0 returns every image of the patient, visit, admission and doctor, while Slno
            ' 3 returns only the row with OIN_SLNO 3. Rows come in SavedOn order with OIN_SLNO
            ' breaking ties, and Nothing arguments match as empty strings.
            Return DataAccess.GetDataTable("SELECT OIN_SLNO AS PFID, FILENAME, DESCRIPTION, Phy_DESC FROM PatientImage WHERE PT_NO = @PtNo AND VisitNo = @VisitNo AND IPNo = @IpNo AND DoCode = @DoCode AND (@Slno = 0 OR OIN_SLNO = @Slno) ORDER BY SavedOn, OIN_SLNO", New MySqlParameter("@PtNo", PtNo & ""), New MySqlParameter("@VisitNo", VisitNo & ""), New MySqlParameter("@IpNo", IpNo & ""), New MySqlParameter("@DoCode", DoCode & ""), New MySqlParameter("@Slno", Slno))
        End Function

        ' The list becomes what is saved for the patient's visit or admission by the doctor: rows not in it go.
        Public Function SavePatientImages(ByVal lst As List(Of OPImageDto), ByVal DoCode As String, ByVal PtNo As String, ByVal VisitNo As String, ByVal IpNo As String) As String
            ' The delete and all inserts share one transaction, so a failure anywhere leaves the
            ' earlier rows in place: the transaction is disposed uncommitted and rolled back.
            Try
                Using con As MySqlConnection = DataAccess.Connection()
                    con.Open()
                    Using tran As MySqlTransaction = con.BeginTransaction()
                        ' The delete is keyed by the arguments, but the inserts take their keys
                        ' from each item, so on the next save only rows whose keys match the
                        ' arguments are replaced.
                        Dim cmd As New MySqlCommand("DELETE FROM PatientImage WHERE PT_NO = @PtNo AND VisitNo = @VisitNo AND IPNo = @IpNo AND DoCode = @DoCode", con, tran)
                        cmd.Parameters.AddWithValue("@PtNo", PtNo & "")
                        cmd.Parameters.AddWithValue("@VisitNo", VisitNo & "")
                        cmd.Parameters.AddWithValue("@IpNo", IpNo & "")
                        cmd.Parameters.AddWithValue("@DoCode", DoCode & "")
                        cmd.ExecuteNonQuery()
                        ' An empty list deletes everything and commits, returning "0"; a Nothing
                        ' list throws here, after the delete, and is rolled back.
                        For Each _OPDto As OPImageDto In lst
                            ' Phy_DESC is fixed to 'PatientImages' for every row written here.
                            cmd = New MySqlCommand("INSERT INTO PatientImage (PT_NO, VisitNo, IPNo, DoCode, OIN_SLNO, FILENAME, DESCRIPTION, Phy_DESC, FileSize, FileType) VALUES (@PtNo, @VisitNo, @IpNo, @DoCode, @Slno, @FileName, @Remarks, 'PatientImages', @FileSize, @FileType)", con, tran)
                            cmd.Parameters.AddWithValue("@PtNo", _OPDto.PatientNo & "")
                            cmd.Parameters.AddWithValue("@VisitNo", _OPDto.VisitNo & "")
                            cmd.Parameters.AddWithValue("@IpNo", _OPDto.IpNo & "")
                            cmd.Parameters.AddWithValue("@DoCode", _OPDto.DoCode & "")
                            ' imageSlno is stored as OIN_SLNO, the key that GetSavedPatientImages
                            ' reads back as PFID.
                            cmd.Parameters.AddWithValue("@Slno", _OPDto.imageSlno)
                            cmd.Parameters.AddWithValue("@FileName", _OPDto.imagePath & "")
                            cmd.Parameters.AddWithValue("@Remarks", _OPDto.sRemarks & "")
                            cmd.Parameters.AddWithValue("@FileSize", _OPDto.PatientFileSize & "")
                            cmd.Parameters.AddWithValue("@FileType", _OPDto.PatientFileType & "")
                            cmd.ExecuteNonQuery()
                        Next
                        tran.Commit()
                    End Using
                End Using
                ' Success gives the number of rows inserted as text, e.g. "2" for two items; a
                ' failure is logged and gives "", which callers can tell apart from any count.
                Return lst.Count.ToString
            Catch ex As Exception
                Dim _GenFn As New GenFunction
                _GenFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            End Try
            Return ""
        End Function

    End Class

End Namespace
