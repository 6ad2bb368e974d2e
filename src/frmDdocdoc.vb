Imports System.IO
Imports System.Net
Imports Newtonsoft.Json.Linq
Imports pelnodexModCommon.modCommon
Imports MySql.Data.MySqlClient

Public Class frmDdocdoc

    ''' <summary>
    ''' Holds a user record created with the form; nothing in this class reads or changes it.
    ''' </summary>
    Friend cUsrR As pelnodexVarSetup.clsVarSetup.userRecord = New pelnodexVarSetup.clsVarSetup.userRecord
    ''' <summary>
    ''' Connection object that every My_SELECT and My_EXECUTE call here receives. It must be set
    ''' before the timer's first tick, because each poll runs database work through it.
    ''' </summary>
    Public myCon
    ''' <summary>
    ''' Sent as a bearer token on each jobs poll. It is read again at every tick, so a replaced
    ''' token takes effect on the next poll.
    ''' </summary>
    Public AccessToken As String
    ''' <summary>
    ''' Base address for the jobs list and for each per-job delete. Paths such as "/api/v1/jobs" are
    ''' appended directly, so it should not end with a slash.
    ''' </summary>
    Public APIUrl As String
    ''' <summary>
    ''' Late-bound helper object. JobsEndAPI uses its OpenAPI method, and jupsuRoute uses its
    ''' JupsuSangtaeChg method, so it must be assigned before the first poll.
    ''' </summary>
    Public clsDdocdoc

    ''' <summary>
    ''' A right-click on the tray icon brings the form forward and opens the context menu at the
    ''' pointer. Other buttons do nothing.
    ''' </summary>
    Private Sub NotifyIcon1_MouseUp(sender As Object, e As MouseEventArgs) Handles NotifyIcon1.MouseUp
        If e.Button = Windows.Forms.MouseButtons.Right Then
            Me.Show()
            Me.Activate()
            MenuStrip.Show(Cursor.Position)
        End If
    End Sub

    Private Sub 종료ToolStripMenuItem_Click_1(sender As Object, e As EventArgs) Handles 종료ToolStripMenuItem.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Starting the timer here begins the polling loop in Timer1_Tick. The timer's interval is not
    ''' set in this class.
    ''' </summary>
    Private Sub frmDdocdoc_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        NotifyIcon1.Icon = My.Resources.ddocdocLogo
        Timer1.Start()
    End Sub

    ''' <summary>
    ''' Fetches pending jobs and handles them one at a time in array order. NEW_RECEIPT creates a
    ''' registration, and RETRACT_RECEIPT or CANCEL_RECEIPT undoes one. After handling, each job is
    ''' deleted on the server. Any exception stops the loop and shows its message, so jobs after the
    ''' failing one are not deleted in this pass.
    ''' </summary>
    Public Function JobsAPI()
        Dim request As WebRequest
        Dim response As WebResponse

        Dim displayString As String
        Dim dataStream As Stream
        Dim reader As StreamReader

        Dim jinchal As String
        Dim name As String
        Dim phoneNum As String
        Dim gender As String
        Dim birthdate As String
        Dim sayu As String
        Dim newPatient As Boolean
        Dim ddocdocID As String
        Dim jupsuID As String
        Dim createdAt As String
        Dim operation As String
        Dim userId As String
        Dim familyID As String
        Dim visitType As String
        Try
            request = WebRequest.Create(APIUrl & "/api/v1/jobs")
            request.Headers.Add("Authorization", "bearer " + AccessToken)
            response = request.GetResponse()
            dataStream = response.GetResponseStream()
            reader = New StreamReader(dataStream)
            displayString = reader.ReadToEnd()
            reader.Close()
            response.Close()
            ' The server sends the literal "[]" when there are no jobs, so parsing is skipped. Any
            ' other body must be a JSON array of objects, or the parse throws into the Catch.
            If displayString <> "[]" Then
                Dim array As JArray = JArray.Parse(displayString)

                For Each jtok As JObject In array
                    ddocdocID = jtok("_id")
                    jupsuID = jtok("payload").SelectToken("_id")
                    ' The payload's userId, not the job id, is what JupsuRequest and JupsuCancel
                    ' receive in their DdocdocID parameter. That means wj_etc16 and tw_ddocdocid
                    ' end up holding this user id.
                    userId = jtok("payload").SelectToken("userId")
                    familyID = jtok("payload").SelectToken("familyID")
                    name = jtok("payload").SelectToken("userName")
                    phoneNum = jtok("payload").SelectToken("userPhone")
                    gender = jtok("payload").SelectToken("gender")
                    birthdate = jtok("payload").SelectToken("birthDate")
                    jinchal = jtok("payload").SelectToken("unitKey")
                    sayu = jtok("payload").SelectToken("symptomText")
                    createdAt = jtok("payload").SelectToken("createdAt")
                    newPatient = jtok("payload").SelectToken("newPatient")
                    operation = jtok("operation")
                    visitType = jtok("payload").SelectToken("visitType")
                    ' An operation outside these cases is not handled. The job is still passed to
                    ' JobsEndAPI, so it is removed without effect.
                    Select Case operation
                        Case "NEW_RECEIPT"
                            If newPatient = False Then
                                JupsuRequest(jupsuID, userId, name, phoneNum, gender, birthdate, jinchal, sayu, createdAt, visitType, False)
                            Else
                                JupsuRequest(jupsuID, userId, name, phoneNum, gender, birthdate, jinchal, sayu, createdAt, visitType, True)
                            End If
                        Case "RETRACT_RECEIPT", "CANCEL_RECEIPT"
                            If newPatient = False Then
                                JupsuCancel(userId, name, phoneNum, gender, birthdate, jinchal, False)
                            Else
                                JupsuCancel(userId, name, phoneNum, gender, birthdate, jinchal, True)
                            End If
                    End Select
                    ' Runs for every job reached, whether or not its operation matched, so each
                    ' job is deleted on the server once it has been processed.
                    JobsEndAPI(ddocdocID)
                Next

            End If
        Catch ex As Exception
            Msg(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Escapes a value with MySqlHelper.EscapeString for use inside a quoted SQL literal. Nothing
    ''' stays Nothing, which String.Format then writes as an empty string.
    ''' </summary>
    Private Function SqlText(value As String) As String
        If value Is Nothing Then Return Nothing
        Return MySqlHelper.EscapeString(value)
    End Function

    ''' <summary>
    ''' Undoes a registration. For a known patient, it finds the chart linked to the user id and
    ''' marks today's open registrations as status '4'. For a patient who is still only staged, it
    ''' deletes the staging row instead.
    ''' </summary>
    Sub JupsuCancel(DdocdocID As String, userName As String, userPhone As String, userGender As String, userBirth As String, Jinryo As String, newPatient As Boolean)
        Dim sql As String
        Dim dt As DataTable

        Dim WjChart As String = ""

        DdocdocID = SqlText(DdocdocID)

        If newPatient = False Then
            sql = String.Format(" SELECT wj_chart FROM wj WHERE wj_etc16 = '{0}' ORDER BY wj_lymd DESC ", DdocdocID)
            dt = My_SELECT(myCon, sql, WSREC.DBDir)
            ' When no wj row carries this id, WjChart stays "". The following queries then look
            ' for chart '' rather than exiting.
            If dt.Rows.Count <> 0 Then
                WjChart = dt.Rows(0)("wj_chart")
            End If
            sql = Nothing
            dt = Nothing
            sql = String.Format(" SELECT * FROM jd 
                 WHERE jd_chart = '{0}'
                 AND jd_check < '4' 
                 AND jd_ymd = DATE_FORMAT(now(), '%Y%m%d') ", WjChart)
            dt = My_SELECT(myCon, sql, WSREC.DBDir)
            ' The SELECT only decides whether any row is still below status '4'. The UPDATE then
            ' sets every row of the chart for today to '4', including rows that already have a
            ' status of '4' or higher.
            If dt.Rows.Count <> 0 Then
                sql = String.Format(" UPDATE jd SET jd_check = '4' 
                         WHERE jd_ymd = DATE_FORMAT(now(), '%Y%m%d')
                         AND jd_chart = '{0}' ", WjChart)
                My_EXECUTE(myCon, sql, WSREC.DBDir)
            End If
        Else
            sql = String.Format(" DELETE FROM tempwj WHERE tw_ddocdocid = '{0}' ", DdocdocID)
            My_EXECUTE(myCon, sql, WSREC.DBDir)
        End If
    End Sub

    ''' <summary>
    ''' Turns a receipt into a registration. It first looks for an existing patient chart. If one is
    ''' found, it links the chart to the user id and registers the visit through jupsuRoute. If none
    ''' is found, it stages the applicant in tempwj.
    ''' </summary>
    Sub JupsuRequest(JupsuID As String, DdocdocID As String, userName As String, userPhone As String, userGender As String, userBirth As String, Jinryo As String, Sayu As String, JupsuTime As String, visitType As String, newPatient As Boolean)
        Dim sql As String
        Dim dt As DataTable

        Dim Chart As String
        Dim cSuname As String
        Dim Jumin As String
        Dim Ymd As String = DateTime.Now.ToString("yyyyMMdd")
        Dim Time As String = DateTime.Now.ToString("HHmmss")
        Dim Kwamok As String
        Dim saup As String
        Dim singyu As String

        JupsuID = SqlText(JupsuID)
        DdocdocID = SqlText(DdocdocID)
        userName = SqlText(userName)
        userPhone = SqlText(userPhone)
        userGender = SqlText(userGender)
        userBirth = SqlText(userBirth)
        Jinryo = SqlText(Jinryo)
        Sayu = SqlText(Sayu)
        visitType = SqlText(visitType)

        ' The department code comes from KwamokSeek for the chosen doctor and today's date. It is
        ' computed before the lookup because both branches pass it on.
        Kwamok = KwamokSeek(myCon, Jinryo, Ymd)

        If newPatient = False Then
            ' A returning patient is matched only by the user id stored in wj_etc16 by an earlier
            ' wjUpdate. When there are several matches, the one with the newest wj_lymd wins. The
            ' bhinfo subquery joins the newest bh row's type, class and insured name with '|'.
            sql = String.Format(" SELECT wj_chart, wj_cSuname, {0},
                    (SELECT CONCAT(bh_yuhyung, '|', IFNULL(bh_jongbl, ''), '|', IFNULL(bh_piboname, '')) FROM cs2002.bh
                    WHERE bh_wjauto = wj_auto AND bh_chart = wj_chart ORDER BY bh_chymd DESC LIMIT 1) bhinfo FROM wj WHERE wj_etc16 = '{1}' ORDER BY wj_lymd DESC ", Decryptsql("wj_jumin", "wjjumin"), DdocdocID)
        Else
            ' A new patient is matched by name, sex and birthday with dashes removed. The stored
            ' phone must be empty, or equal the received phone after removing one kind of
            ' separator. For example, "010-1234-5678" with '-' removed matches "01012345678".
            ' Mixed separators in one stored number never match.
            sql = String.Format(" SELECT wj_chart, wj_cSuname, {0}, 
                    (SELECT CONCAT(bh_yuhyung, '|', IFNULL(bh_jongbl, ''), '|', IFNULL(bh_piboname, '')) FROM cs2002.bh
                    WHERE bh_wjauto = wj_auto AND bh_chart = wj_chart ORDER BY bh_chymd DESC LIMIT 1) bhinfo FROM wj WHERE wj_suname = '{1}' and wj_sex = '{2}' 
                    and wj_birthday = '{3}' and 
                    (wj_hptel = '' or wj_hptel = '{4}' or replace(wj_hptel, '-', '') = '{5}' or replace(wj_hptel, '.', '') = '{6}' or
                    replace(wj_hptel, '/', '') = '{7}' or replace(wj_hptel, '^', '') = '{8}' ) ORDER BY wj_lymd DESC ", Decryptsql("wj_jumin", "wjjumin"), userName, userGender, Replace(userBirth, "-", ""), userPhone, userPhone, userPhone, userPhone, userPhone)
        End If

        dt = My_SELECT(myCon, sql, WSREC.DBDir)
        If dt.Rows.Count <> 0 Then
            Chart = dt.Rows(0)("wj_chart")
            cSuname = dt.Rows(0)("wj_cSuname")
            ' The column is read under the alias "wjjumin", which the Decryptsql expression in
            ' both queries must produce.
            Jumin = dt.Rows(0)("wjjumin")
            ' Keeps the first two characters of bhinfo, which hold the insurance type. For
            ' example, "05|x|y" gives "05". With no bh row, the value is empty.
            saup = Strings.Left(dt.Rows(0)("bhinfo") & "", 2)
            singyu = "0"
            ' The id is written onto the chart before registering, so a later cancel or repeat
            ' receipt finds this chart through wj_etc16.
            wjUpdate(Chart, DdocdocID)
            jupsuRoute(JupsuID, Chart, cSuname, Jinryo, Jumin, JupsuTime, userName, Kwamok, saup, Sayu, singyu, visitType)
            Exit Sub
        Else
            ' No chart matched, so the applicant is staged with dashes removed from phone and
            ' birthday and the current local date and time. REPLACE overwrites any row with the
            ' same unique key instead of failing.
            sql = String.Format(" REPLACE INTO tempwj(
                     tw_name, tw_hp, tw_sex, tw_birth, tw_ymd, tw_time, tw_jinryo, tw_sayu, tw_jupsuid, tw_ddocdocid, tw_etc1, tw_etc2, tw_etc3, tw_etc4, tw_etc5) 
                     VALUES
                     ('{0}', '{1}', '{2}', '{3}', '{4}', '{5}', 
                     '{6}', '{7}', '{8}', '{9}', '{10}','', '', '', '') ", userName, Replace(userPhone, "-", ""), userGender, Replace(userBirth, "-", ""), Ymd,
                     Time, Jinryo, Sayu, JupsuID, DdocdocID, visitType)
            My_EXECUTE(myCon, sql, WSREC.DBDir)
        End If

    End Sub

    ''' <summary>
    ''' Stores the user id in wj_etc16 on every wj row of the chart. JupsuRequest and JupsuCancel
    ''' later search that column.
    ''' </summary>
    Private Sub wjUpdate(chart As String, DdocdocID As String)
        Dim sql As String
        sql = String.Format(" UPDATE wj SET wj_etc16 = '{0}'
                 WHERE wj_chart = '{1}' ", DdocdocID, chart)
        My_EXECUTE(myCon, sql, WSREC.DBDir)
    End Sub

    ''' <summary>
    ''' Registers the patient in today's jd queue unless an equivalent open registration already
    ''' exists. It clears a matching same-day appointment, inserts the jd row, computes the queue
    ''' position and reports it back through JupsuSangtaeChg. The return value is never assigned, so
    ''' callers always get False.
    ''' </summary>
    Private Function jupsuRoute(JupsuID As String, Chart As String, cSuname As String, Jinchal As String, Jumin As String, JupsuTime As String, Suname As String, Kwamok As String, Yuhyung As String, Sayu As String, singyu As String, visitType As String) As Boolean
        Dim sql As String
        Dim dt As DataTable

        Dim dt2 As DataTable
        Dim dcYk As Boolean
        Dim WjAuto As String = ""
        Dim JinchalSaup As String
        Dim ChYmd As String
        Dim Ymd As String
        Dim Nai As String
        Dim RevisitHold As Boolean

        Ymd = Format(DateTime.Now, "yyyyMMdd")
        ' The newest bh_chymd for the chart, or "" when the chart has no bh row.
        ChYmd = BHSearch(Chart)

        JinchalSaup = JinchalSaupSeek(Jinchal, Ymd, Kwamok)
        ' Convert.ToDateTime throws on text it cannot parse. Nine hours are then added before
        ' formatting. For example, a receipt time of 01:30 becomes 10:30, giving a 14-digit string
        ' that is split into jd_ymd and jd_time.
        Dim JupsuDate As DateTime = Convert.ToDateTime(JupsuTime)
        JupsuDate = JupsuDate.AddHours(9)
        Dim JupsuYmdTime As String = JupsuDate.ToString("yyyyMMddHHmmss")

        sql = String.Format(" SELECT wj_etc14 FROM wj WHERE wj_chart = '{0}'", Chart)
        dt = My_SELECT(myCon, sql, WSREC.DBDir)
        If dt.Rows.Count <> 0 Then
            ' RevisitHold stays False when no wj row exists or when wj_etc14 is anything other
            ' than "1". Only the first row is examined.
            If dt.Rows(0)("wj_etc14") = "1" Then
                RevisitHold = True
            Else
                RevisitHold = False
            End If
        End If
        dt = Nothing
        sql = String.Format(" SELECT * FROM jd 
                 WHERE jd_chart = '{0}'
                 AND jd_etc1 = '{1}' 
                 AND jd_yuhyung = '{2}'
                 AND (jd_check = '0' or jd_check = '1' or jd_check = '3') 
                 AND jd_ymd = DATE_FORMAT(now(), '%Y%m%d') ", Chart, Kwamok, Yuhyung)
        dt = My_SELECT(myCon, sql, WSREC.DBDir)
        ' A registration for this chart, department and insurance type that is still at status 0,
        ' 1 or 3 today means a repeat job. In that case nothing is inserted and no CONFIRM is
        ' sent.
        If dt.Rows.Count = 0 Then
            'yk 확인
            sql = String.Format(" SELECT * FROM yk 
                     WHERE yk_ykymd = DATE_FORMAT(now(), '%Y%m%d') 
                     AND yk_chart = '{0}' 
                     AND yk_dc <> '1' 
                     AND yk_check <> '1' ", Chart)
            dt2 = My_SELECT(myCon, sql, WSREC.DBDir)

            If dt2.Rows.Count > 0 Then
                For i As Integer = 0 To dt2.Rows.Count - 1
                    ' The flag is set once any open appointment for today has the same doctor
                    ' code. The UPDATE then closes every such appointment for the chart today.
                    If Jinchal = dt2.Rows(i)("yk_jinchal") = True Then
                        dcYk = True
                        Exit For
                    End If
                Next
                If dcYk = True Then
                    sql = String.Format(" UPDATE yk SET yk_check = '1', yk_dc = '1' 
                             WHERE yk_chart = '{0}' AND yk_ykymd = DATE_FORMAT(now(), '%Y%m%d') 
                             AND yk_jinchal = '{1}' ", Chart, Jinchal)
                    My_EXECUTE(myCon, sql, WSREC.DBDir)
                End If
            End If

            ' WjAuto is still "" here, so NaiGaesan2 receives an empty value alongside the jumin.
            ' All spaces are stripped from its result.
            Nai = Replace(NaiGaesan2(Format(DateTime.Now, "yyyyMMdd"), Jumin, WjAuto), " ", "")

            ' This builds the first 19 of the 28 values. The appended parts then supply
            ' jd_qualify, jd_revisit, jd_etc1 (department), jd_etc2 to jd_etc4 (empty), jd_etc14
            ' ('1'), jd_etc15 (receipt id) and jd_ddnonftf, in that order. Any new column must be
            ' added in the same position in both lists.
            sql = String.Format(" REPLACE INTO jd
                    (jd_ymd, jd_time, jd_chart, jd_jinchal, jd_saup, jd_check, jd_suname, jd_jumin, jd_sex, jd_nai, jd_boryu, jd_yuhyung, 
                     jd_chymd, jd_sayu, jd_username, jd_er, jd_chojae, jd_gongsang, jd_yewe, jd_qualify, jd_revisit, jd_etc1, jd_etc2, 
                     jd_etc3, jd_etc4, jd_etc14, jd_etc15, jd_ddnonftf) 
                    VALUES (
                    '{0}', '{1}', '{2}', '{3}', '{4}', '0', '{5}', '',
                    '{6}', '{7}', '0', '{8}', '{9}', '{10}', 'DdocDoc', '', '', '0',  '',  ", Strings.Left(JupsuYmdTime, 8), Mid(JupsuYmdTime, 9, 6), Chart, Jinchal, JinchalSaup, Suname, WjAuto, Nai, Yuhyung, ChYmd, Sayu)
            ' When Setup61 is "Y", the qualify value is 'N' for type "05" or a revisit hold and
            ' 'Y' otherwise. When the setting is off, it is always 'Y'.
            If UCase(WSREC.Setup61) = "Y" Then
                If Yuhyung = "05" Or RevisitHold = True Then
                    sql += " 'N', "
                ElseIf Yuhyung <> "05" And RevisitHold = False Then
                    sql += " 'Y', "
                End If
            Else
                sql += " 'Y', "
            End If
            ' JupsuRequest always passes "0", so jd_revisit is 'Y' for every registration made
            ' from this class.
            If singyu = "0" Then
                sql += " 'Y', "
            Else
                sql += " 'N', "
            End If
            sql += String.Format(" '{0}', '', '', '', '1', ", Kwamok)
            sql += String.Format(" '{0}', ", JupsuID)
            ' The visit type becomes a code: CONTACT and VISIT give '1', PHONE gives '2', VIDEO
            ' gives '3', and anything else gives an empty value. This branch also closes the
            ' VALUES list.
            Select Case visitType
                Case "CONTACT", "VISIT"
                    sql += " '1')"
                Case "PHONE"
                    sql += " '2')"
                Case "VIDEO"
                    sql += " '3')"
                Case Else
                    sql += " '')"
            End Select
            My_EXECUTE(myCon, sql, WSREC.DBDir)

            ' Counts today's waiting rows (status 0 or 3) that sort ahead of this chart's first
            ' row by time. For example, with waiting charts A, B, C and this chart C, the count is
            ' 2. If the chart is not found among them, the count equals the number of waiting
            ' rows.
            Dim WaitCount As Integer = 0
            sql = " SELECT * FROM jd 
                 WHERE (jd_check = '0' or jd_check = '3') 
                 AND jd_ymd = DATE_FORMAT(now(), '%Y%m%d') 
                 ORDER BY jd_time ASC "
            dt = My_SELECT(myCon, sql, WSREC.DBDir)
            If dt.Rows.Count > 0 Then
                For i As Integer = 0 To dt.Rows.Count - 1
                    If Chart = dt.Rows(i)("jd_chart") Then
                        Exit For
                    End If
                    WaitCount = WaitCount + 1
                Next
            End If

            ' The position is written only to the row created for this receipt id, which is found
            ' through jd_etc15. It is written there before the same number is reported to the
            ' service as CONFIRM.
            sql = String.Format(" UPDATE jd SET jd_etc17 = '{0}'
                         WHERE jd_chart = '{1}'
                         AND jd_etc15 = '{2}'
                         AND (jd_check = '0' or jd_check = '3') 
                         AND jd_ymd = DATE_FORMAT(now(), '%Y%m%d') ", WaitCount, Chart, JupsuID)
            My_EXECUTE(myCon, sql, WSREC.DBDir)

            clsDdocdoc.JupsuSangtaeChg("CONFIRM", WaitCount, False, JupsuID, "")

        End If

    End Function

    ''' <summary>
    ''' Asks the service to drop the job with a DELETE to its own path, sending {"jobs": id} as the
    ''' body.
    ''' </summary>
    Sub JobsEndAPI(jobid As String)
        Dim data As JObject = New JObject()
        data.Add("jobs", jobid)

        clsDdocdoc.OpenAPI(APIUrl & "/api/v1/jobs/" & jobid, data.ToString, "DELETE", "")
    End Sub

    ''' <summary>
    ''' Each tick polls only while the DdocdocUsePC setting is "Y". Changing the setting pauses or
    ''' resumes polling without stopping the timer.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        If WSREC.DdocdocUsePC = "Y" Then
            JobsAPI()
        End If
    End Sub

    ''' <summary>
    ''' Returns the saup code of the doctor's active record. A record is active when it started on
    ''' or before today and has either no stop date or a stop date on or after today. Among active
    ''' records, the newest start wins, and "01" is returned when there is none.
    ''' </summary>
    Function JinchalSaupSeek(Jinchal As String, Ymd As String, Optional Kwamok As String = "") As String

        Dim sql As String, dt As DataTable

        sql = " SELECT doctor_saup, doctor_kwamok FROM doctor "
        sql += " WHERE doctor_code = '" & Jinchal & "' "
        sql += " AND (( doctor_jungji = '' AND doctor_ymd <=  DATE_FORMAT(now(), '%Y%m%d') ) "
        sql += " OR ( doctor_jungji <> '' AND doctor_ymd <=  DATE_FORMAT(now(), '%Y%m%d') AND doctor_jungji >=  DATE_FORMAT(now(), '%Y%m%d'))) "
        sql += " ORDER BY doctor_ymd DESC "

        dt = My_SELECT(myCon, sql, WSREC.DBDir)

        If dt.Rows.Count = 0 Then
            JinchalSaupSeek = "01"
            Kwamok = ""
        Else
            Dim rows As DataRow() = dt.Select
            JinchalSaupSeek = Trim(rows(0)("doctor_saup") & "")
            Kwamok = Trim(rows(0)("doctor_kwamok") & "")
        End If
    End Function

    ''' <summary>
    ''' Returns the newest bh_chymd recorded for the chart, or "" when the chart has none.
    ''' </summary>
    Private Function BHSearch(chart As String)
        Dim Bh_Ymd As String = ""
        Dim sql As String = " SELECT bh_chymd FROM bh WHERE bh_chart = '" & chart & "' ORDER BY bh_chymd desc "
        Dim dt As DataTable = My_SELECT(myCon, sql, WSREC.DBDir)
        If dt.Rows.Count > 0 Then
            Bh_Ymd = dt.Rows(0)("bh_chymd")
        End If
        dt = Nothing
        BHSearch = Bh_Ymd

    End Function

End Class
