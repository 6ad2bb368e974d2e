' Stand-in for the EMR's common library module, which dranoNor imports as pelnodexModCommon.
' It holds only the members that dranoNor calls, doing their work on the EMR database stand-in.
Imports MySql.Data.MySqlClient

Namespace pelnodexModCommon

    Public Structure SetupRecord
        Public DBDir As String
        Public Setup61 As String
        Public DdocdocUsePC As String
        Public ARtest As Boolean
        Public DdocdocUseSaup As Integer
    End Structure

    Public Structure SaupRecord
        Public Yoyangno As String
    End Structure

    Public Module modCommon
        ' The workstation's settings and its business entries, filled by the EMR at its start.
        Public WSREC As SetupRecord
        Public WKSREC(9) As SaupRecord

        Public Function Msg(text As String, Optional buttons As MessageBoxButtons = MessageBoxButtons.OK, Optional icon As Integer = 0, Optional title As String = "") As DialogResult
            Return MessageBox.Show(text, title, buttons)
        End Function

        Public Function My_SELECT(con As MySqlConnection, sql As String, DBDir As String) As DataTable
            Dim dt As New DataTable
            Using da As New MySqlDataAdapter(sql, con)
                da.Fill(dt)
            End Using
            Return dt
        End Function

        Public Sub My_EXECUTE(con As MySqlConnection, sql As String, DBDir As String)
            Using cmd As New MySqlCommand(sql, con)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ' The doctor's department code on the given day, or "" where the doctor has none then.
        Public Function KwamokSeek(con As MySqlConnection, doctorCode As String, ymd As String) As String
            Using cmd As New MySqlCommand(" SELECT doctor_kwamok FROM doctor WHERE doctor_code = @code AND doctor_ymd <= @ymd
                     AND (doctor_jungji = '' OR doctor_jungji >= @ymd) ORDER BY doctor_ymd DESC LIMIT 1 ", con)
                cmd.Parameters.AddWithValue("@code", doctorCode)
                cmd.Parameters.AddWithValue("@ymd", ymd)
                Return If(cmd.ExecuteScalar(), "").ToString()
            End Using
        End Function

        ' The stand-in database keeps the column in plain text.
        Public Function Decryptsql(column As String, [alias] As String) As String
            Return column & " AS " & [alias]
        End Function

        ' Age in full years on ymd (yyyyMMdd). The resident number starts with the birth date as
        ' YYMMDD; its 7th digit gives the century.
        Public Function NaiGaesan2(ymd As String, jumin As String, wjAuto As String) As String
            Dim digits As String = Replace(jumin, "-", "")
            Dim century As Integer
            Select Case Mid(digits, 7, 1)
                Case "1", "2", "5", "6" : century = 1900
                Case "3", "4", "7", "8" : century = 2000
                Case Else : century = 1800
            End Select
            Dim birth As Integer = (century + CInt(Left(digits, 2))) * 10000 + CInt(Mid(digits, 3, 4))
            Return CStr((CInt(ymd) - birth) \ 10000)
        End Function
    End Module
End Namespace
