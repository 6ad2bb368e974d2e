' Connects the desktop program to a remote reception and treatment HTTP API. Auth exchanges
' hospital credentials for a bearer token and keeps it in AccessToken, and most later calls send
' that token; APIUrl must be set before any call. JinryoTreatCheck reads the remote treatment
' entries as "key,title" strings, and JinryoTreatments and JinryoDel use them to bring the remote
' list in line with the local doctor rows. Other methods post and complete payments, change
' reception states and open web views in Chrome. Writes go through SendAPI, which rethrows
' failures, or OpenAPI, which shows a message and returns False.
Imports System.IO
Imports System.Net
Imports System.Data
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports pelnodexModCommon
Imports MySql.Data.MySqlClient

Public Class clsDdocdoc
    ''' <summary>
    ''' Untyped shared handle, passed to the form and to My_SELECT and My_EXECUTE; it must be
    ''' assigned before JinryoTreatments or PayRequest runs a query.
    ''' </summary>
    Public con
    ''' <summary>
    ''' Filled by Auth, or by OpenAPI when it is empty, and sent as the bearer token by every method
    ''' that reads this field.
    ''' </summary>
    Public AccessToken As String
    Public APIUrl As String

    ''' <summary>
    ''' Opens a new modeless form and hands it the user record, the shared con field and the given
    ''' values. The token and URL come from the parameters, not from this instance's fields.
    ''' </summary>
    Public Sub DdocdocShow(tUsrR As pelnodexVarSetup.clsVarSetup.userRecord, ByVal AccessToken As String, APIUrl As String, clsDdocdoc As Object)


        Dim trayForm As New frmDdocdoc

        With trayForm
            .cUsrR = tUsrR
            .myCon = con

            .AccessToken = AccessToken
            .APIUrl = APIUrl
            .clsDdocdoc = clsDdocdoc
            .Show()
        End With

    End Sub

    ''' <summary>
    ''' Sends the credentials as JSON with withRefreshToken false and the key in a header, then
    ''' stores the returned accessToken in the AccessToken field, so later calls on this instance
    ''' send it. Any failure, including a rejection, returns Nothing and leaves the field unchanged.
    ''' </summary>
    Function Auth(ByVal hosID As String, ByVal hosPW As String, ByVal EMRAuthKey As String) As String

        Dim rtnData As New JObject

        rtnData.Add("hospitalId", hosID)
        rtnData.Add("hospitalPassword", hosPW)
        rtnData.Add("withRefreshToken", False)


        'RESTFul 처리
        Dim request As WebRequest
        request = WebRequest.Create(APIUrl & "/api/v1/auth")

        Try
            With request
                .Method = "POST"
                'byte 배열로 변환
                Dim bytes As Byte() = Encoding.UTF8.GetBytes(rtnData.ToString())

                'Content-Type 지정
                .ContentType = "application/json;charset=UTF-8"
                'Content-Length 지정
                .ContentLength = bytes.Length

                'Header 설정
                request.Headers.Add("DD-EMR-Key", EMRAuthKey)

                ' 요청 스트림에 데이터 입력
                Dim reqStream As Stream = .GetRequestStream()
                reqStream.Write(bytes, 0, bytes.Length)
                reqStream.Close()

                ' 응답
                Using resStream As Stream = .GetResponse.GetResponseStream()
                    Dim reader As StreamReader = New StreamReader(resStream)

                    Dim jsonOutput As JObject = JObject.Parse(reader.ReadToEnd())


                    Dim token = jsonOutput.SelectToken("accessToken")

                    AccessToken = CStr(token)
                    request.Abort()

                    Return AccessToken
                End Using

            End With
        Catch ex As Exception
            If Regex.Replace(ex.Message, "\D", "") = "401" Then
                Dim request2 As WebRequest
                request2 = WebRequest.Create(APIUrl & "/api/v1/refresh")
            End If
            request.Abort()
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Untyped parameters: this APIUrl shadows the field. The request uses the default GET method,
    ''' and errors are not caught, so they reach the caller.
    ''' </summary>
    Function AgreeCheck(ByVal APIUrl, ByVal EMRAuthKey) As String
        Dim yoyangCode As String
        ' When the test flag is set, a fixed code replaces the one read from WKSREC at index
        ' WSREC.DdocdocUseSaup.
        If WSREC.ARtest = True Then
            yoyangCode = "click001"
        Else
            yoyangCode = WKSREC(WSREC.DdocdocUseSaup).Yoyangno
        End If


        Dim request As WebRequest
        request = WebRequest.Create(APIUrl + "/api/v1/agreements/" + yoyangCode + "/check-v2")
        request.Headers.Add("DD-EMR-Key", EMRAuthKey)

        ' 응답
        Using resStream As Stream = request.GetResponse.GetResponseStream()
            Dim reader As StreamReader = New StreamReader(resStream)

            Dim jsonOutput As JObject = JObject.Parse(reader.ReadToEnd())


            Dim check = jsonOutput.SelectToken("check")
            request.Abort()

            ' The "check" token is converted to String on return.
            Return check
        End Using
    End Function


    ''' <summary>
    ''' Posts fixed feature flags, with only receipt use enabled. The parameter shadows the
    ''' AccessToken field, so the caller chooses which token is sent.
    ''' </summary>
    Function hospitalSetting(AccessToken As String) As Boolean

        Dim rtnData As New JObject
        rtnData.Add("useReceipt", True)
        rtnData.Add("useReservation", False)
        rtnData.Add("useSelfDesk", False)
        rtnData.Add("useKiosk", False)
        Dim request As WebRequest
        request = WebRequest.Create(APIUrl & "/api/v1/settings")
        request.Headers.Add("Authorization", "bearer " & AccessToken)
        Try
            With request
                .Method = "POST"
                'byte 배열로 변환
                Dim bytes As Byte() = Encoding.UTF8.GetBytes(rtnData.ToString())

                'Content-Type 지정
                .ContentType = "application/json;charset=UTF-8"
                'Content-Length 지정
                .ContentLength = bytes.Length
                ' 요청 스트림에 데이터 입력
                Dim reqStream As Stream = .GetRequestStream()
                reqStream.Write(bytes, 0, bytes.Length)
                reqStream.Close()
                ' True once the service has answered; a rejection throws and gives False.
                .GetResponse().Close()
                request.Abort()
                Return True
            End With
        Catch ex As Exception

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads the remote treatment list and returns one "key,title" string per item, setting Tkeys
    ''' to the item count. Callers pass both to JinryoDel or JinryoTreatments.
    ''' </summary>
    Public Function JinryoTreatCheck(ByRef Tkeys As Integer) As String()
        Dim request As WebRequest
        request = WebRequest.Create(APIUrl & "/api/v1/treatments")
        request.Headers.Add("Authorization", "bearer " & AccessToken)
        ' 응답
        Using resStream As Stream = request.GetResponse.GetResponseStream()
            Dim reader As StreamReader = New StreamReader(resStream)

            Dim jsonOutput As JObject = JObject.Parse(reader.ReadToEnd())

            Dim totalCnt As String = jsonOutput.SelectToken("totalCount")

            ' Val of a missing or non-numeric count is 0, so each array gets an upper bound of -1,
            ' which gives an empty array. The loop is then skipped, and an empty array and Tkeys =
            ' 0 come back.
            Dim JinCdAry(Val(totalCnt) - 1), jinNmary(Val(totalCnt) - 1), TotJin(Val(totalCnt) - 1) As String

            ' Items are read by index through a JSON path. For example, totalCount "2" reads
            ' items[0] and items[1] into indices 0 and 1.
            For tcnt As Double = 0 To Val(totalCnt) - 1
                JinCdAry(tcnt) = jsonOutput.SelectToken("$.items[" & tcnt & "].key")
                jinNmary(tcnt) = jsonOutput.SelectToken("$.items[" & tcnt & "].title")
                TotJin(tcnt) = JinCdAry(tcnt) & "," & jinNmary(tcnt)
            Next
            Tkeys = Val(totalCnt)

            request.Abort()

            Return TotJin
        End Using

    End Function

    ''' <summary>
    ''' Returns an untyped value holding True or False. It stops at the first failed delete, and
    ''' deletes already sent stay done.
    ''' </summary>
    Public Function JinryoDel(ByVal JinryoKeys() As String, tkeys As Integer)
        Try
            For i As Integer = 0 To tkeys - 1
                Dim rtnData As New JObject

                Dim request As WebRequest
                request = WebRequest.Create(APIUrl & "/api/v1/treatments/" & JinryoKeys(i))
                request.Headers.Add("Authorization", "bearer " & AccessToken)

                rtnData.Add("unitKey", JinryoKeys(i))

                Try
                    ' Each entry is appended to the URL as given and also sent as unitKey in the
                    ' body of the DELETE.
                    SendAPI(APIUrl & "/api/v1/treatments/" & JinryoKeys(i), rtnData.ToString, "DELETE")
                    request.Abort()
                Catch ex As WebException

                    Msg(ex.Message, MessageBoxButtons.OK, 1, "")
                    request.Abort()
                    Return False
                End Try
            Next
            Return True
        Catch ex As Exception
            Msg(ex.Message, MessageBoxButtons.OK, 1, "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Brings the remote treatment list in line with the local active doctor rows by comparing the
    ''' two counts. It returns False after the first failed call, and calls already made stay
    ''' applied. With no local rows it changes nothing and returns True.
    ''' </summary>
    Public Function JinryoTreatments(ByVal JinryoKeys() As String, tkeys As Integer, ByRef recheck As Boolean)
        Dim request As WebRequest
        request = WebRequest.Create(APIUrl & "/api/v1/treatments")
        request.Headers.Add("Authorization", "bearer " & AccessToken)

        Dim questionArray = New JArray

        questionArray.Add("RECEIPT")

        Dim todayStr As String = Date.Now.ToString()
        Dim jinryoCheck As Boolean = True


        Dim jrQuery As String
        ' Selects doctors whose subject equals characters 3 and 4 of a kt_code starting with '16'.
        ' A doctor is active today when the start date is not after today and either there is no
        ' stop date or the stop date is not before today; doctor_etc3 must not be '1'. Dates are
        ' compared as yyyyMMdd strings.
        jrQuery = " SELECT a.doctor_code, a.doctor_myung, a.doctor_name, b.kt_code, b.kt_myung FROM doctor a, kt b "
        jrQuery &= " where a.doctor_kwamok = substr(b.kt_code, 3, 2) And left(kt_code, 2) = '16'  "
        jrQuery &= " AND (( doctor_jungji = '' AND doctor_ymd <= DATE_FORMAT(now(), '%Y%m%d') ) OR ( doctor_jungji <> '' "
        jrQuery &= " AND doctor_ymd <= DATE_FORMAT(now(), '%Y%m%d') AND doctor_jungji >= DATE_FORMAT(now(), '%Y%m%d'))) "
        jrQuery &= " AND doctor_etc3 <> '1' ORDER BY doctor_code ASC, doctor_ymd DESC "


        Dim dt As DataTable = My_SELECT(con, jrQuery, WSREC.DBDir)
        If dt.Rows.Count <> 0 Then
            Dim doname As String
            Dim doCode As String
            Dim doSubject As String

            ' More local rows than remote entries: every row is posted as a new treatment,
            ' including rows already present remotely, and recheck is set so the caller can read
            ' the list again.
            If dt.Rows.Count > JinryoKeys.Count Then
                For i As Integer = 0 To dt.Rows.Count - 1
                    Dim rtnData As New JObject
                    doname = dt.Rows(i).Item("doctor_myung")
                    doSubject = dt.Rows(i).Item("kt_myung")
                    doCode = dt.Rows(i).Item("doctor_code")
                    rtnData.Add("key", doCode)
                    rtnData.Add("title", doname)
                    rtnData.Add("subject", doSubject)
                    rtnData.Add("useReceipt", True)
                    rtnData.Add("useReservation", False)
                    rtnData.Add("useSelfDesk", False)
                    rtnData.Add("useKiosk", False)
                    rtnData.Add("useMedicalQuestionnaire", questionArray)
                    Try
                        SendAPI(APIUrl & "/api/v1/treatments", rtnData.ToString, "POST")
                    Catch ex As Exception

                        Msg(ex.Message, MessageBoxButtons.OK, 1, "")
                        Return False

                    End Try

                Next
                recheck = True
            ElseIf dt.Rows.Count < JinryoKeys.Count Then
                ' Fewer local rows: entries are matched by position, so both lists must be in the
                ' same order. For example, with rows [A, B] and keys ["A,x", "C,y", "D,z"], A is
                ' kept, C is deleted, and D is deleted because it has no row at its position.
                For j As Integer = 0 To JinryoKeys.Count - 1
                    Dim KeyAry() As String = Split(JinryoKeys(j), ",")
                    Dim rtnData As New JObject
                    If j < dt.Rows.Count Then
                        doCode = dt.Rows(j).Item("doctor_code")

                        If KeyAry(0) <> doCode Then
                            jinryoCheck = False
                        Else
                            jinryoCheck = True
                        End If

                        If jinryoCheck = True Then
                            Continue For
                        End If

                    End If
                    rtnData.Add("unitKey", KeyAry(0))

                    Try

                        SendAPI(APIUrl & "/api/v1/treatments/" & KeyAry(0), rtnData.ToString, "DELETE")

                    Catch ex As Exception

                        Msg(ex.Message, MessageBoxButtons.OK, 1, "")
                        Return False
                    End Try
                Next

                recheck = True

            Else
                ' Equal counts: each position is compared on both code and name, and a mismatch is
                ' PUT to the remote entry's key with the row's data. This branch leaves recheck
                ' unchanged. Each entry must contain a comma, or KeyAry(1) is out of range.
                For i As Integer = 0 To dt.Rows.Count - 1
                    Dim rtnData As New JObject
                    Dim KeyAry() As String = Split(JinryoKeys(i), ",")


                    doCode = dt.Rows(i).Item("doctor_code")

                    Dim doname2 As String
                    doname2 = dt.Rows(i).Item("doctor_myung")

                    If Not (KeyAry(0) = doCode And KeyAry(1) = doname2) Then
                        jinryoCheck = False
                    Else
                        jinryoCheck = True
                    End If

                    If jinryoCheck = False Then
                        doname = dt.Rows(i).Item("doctor_myung")
                        doSubject = dt.Rows(i).Item("kt_myung")
                        rtnData.Add("key", doCode)
                        rtnData.Add("title", doname)
                        rtnData.Add("subject", doSubject)
                        rtnData.Add("useReceipt", True)
                        rtnData.Add("useReservation", False)
                        rtnData.Add("useSelfDesk", False)
                        rtnData.Add("useKiosk", False)
                        rtnData.Add("useMedicalQuestionnaire", questionArray)
                        Try
                            SendAPI(APIUrl & "/api/v1/treatments/" & KeyAry(0), rtnData.ToString, "PUT")
                        Catch ex As Exception
                            Msg(ex.Message, MessageBoxButtons.OK, 1, "")
                            Return False
                        End Try
                    End If
                Next

            End If
        End If
        ' Also reached when no row differs.
        Return True

    End Function

    ''' <summary>
    ''' Looks for Chrome first under the system Program Files folder, then at two fixed paths, and
    ''' opens the first one found. It returns False only when none exists.
    ''' </summary>
    Public Function NonFTFJinryoView(ilgamID As String, Optional gubun As Integer = 0) As Boolean
        Dim url As String
        ' The trailing space lets the URL be appended as the command-line argument.
        Dim chromePath As String = My.Computer.FileSystem.SpecialDirectories.ProgramFiles & "\Google\Chrome\Application\chrome.exe "
        If File.Exists(chromePath) = True Then
            ' gubun 0 opens the receipt view for ilgamID and waits at most 1 ms. Any other value
            ' opens the login page without waiting. The test flag picks the test or production
            ' host.
            If gubun = 0 Then
                If WSREC.ARtest = True Then
                    url = "https://testtm.ddocdoc.com/"
                Else
                    url = "https://tm.ddocdoc.com/"
                End If

                Shell(chromePath & url & "?receiptId=" & ilgamID &
                            "&accessToken=" & AccessToken, AppWinStyle.NormalFocus, True, 1)
                Return True
            Else
                If WSREC.ARtest = True Then
                    url = "https://testhospital.ddocdoc.com"
                Else
                    url = "https://hospital.ddocdoc.com/"
                End If


                Shell(chromePath & url & "/#/login-page?emr_authtoken=" & AccessToken, AppWinStyle.NormalFocus, False, -1)
                Return True
            End If
        ElseIf File.Exists("C:\Program Files (x86)\Google\Chrome\Application\chrome.exe") = True Then
            chromePath = "C:\Program Files (x86)\Google\Chrome\Application\chrome.exe "
            If gubun = 0 Then
                If WSREC.ARtest = True Then
                    url = "https://testtm.ddocdoc.com/"
                Else
                    url = "https://tm.ddocdoc.com/"
                End If
                Shell(chromePath & url & "?receiptId=" & ilgamID &
                                "&accessToken=" & AccessToken, AppWinStyle.NormalFocus, True, 1)
                Return True
            Else
                If WSREC.ARtest = True Then
                    url = "https://testhospital.ddocdoc.com"
                Else
                    url = "https://hospital.ddocdoc.com/"
                End If
                Shell(chromePath & url & "/#/login-page?emr_authtoken=" & AccessToken, AppWinStyle.NormalFocus, False, -1)
                Return True
            End If
        ElseIf File.Exists("C:\Program Files\Google\Chrome\Application\chrome.exe") = True Then
            chromePath = "C:\Program Files\Google\Chrome\Application\chrome.exe "
            If gubun = 0 Then
                If WSREC.ARtest = True Then
                    url = "https://testtm.ddocdoc.com/"
                Else
                    url = "https://tm.ddocdoc.com/"
                End If
                Shell(chromePath & url & "?receiptId=" & ilgamID &
                                "&accessToken=" & AccessToken, AppWinStyle.NormalFocus, True, 1)
                Return True
            Else
                If WSREC.ARtest = True Then
                    url = "https://testhospital.ddocdoc.com"
                Else
                    url = "https://hospital.ddocdoc.com/"
                End If
                Shell(chromePath & url & "/#/login-page?emr_authtoken=" & AccessToken, AppWinStyle.NormalFocus, False, -1)
                Return True
            End If
        Else
            ' Reached only when no Chrome executable exists at any of the three paths.
            Msg("똑닥 비대면관련 뷰어는 크롬에서만 가능합니다. 크롬을 설치해주세요!!", MessageBoxButtons.OK, 1, "")
            Return False
        End If

    End Function

    ''' <summary>
    ''' Posts a payment for the reception and records the returned transaction id on the matching
    ''' local jd row. It returns False on any failure, including a failed local update after the
    ''' remote payment was already accepted.
    ''' </summary>
    Public Function PayRequest(Sunapgumak As Integer, chart As String, jdYmd As String, jdTime As String, JupsuID As String) As Boolean

        Dim paydata As New JObject

        Dim transactionId As String
        ' Joined without separators, so chart "12", jdYmd "345" and jdTime "6" give "123456", the
        ' same as chart "1", jdYmd "234" and jdTime "56".
        transactionId = chart & jdYmd & jdTime

        paydata.Add("receptionId", JupsuID)
        paydata.Add("transactionId", transactionId)
        ' The full amount is sent as both charge and supply, with tax and installment plan fixed
        ' at 0.
        paydata.Add("chargeAmount", Sunapgumak)
        paydata.Add("supplyAmount", Sunapgumak)
        paydata.Add("tax", 0)
        paydata.Add("installmentPlan", 0)

        Dim strsql As String
        Dim request As WebRequest
        request = WebRequest.Create(APIUrl & "/api/v2/payments")
        request.Headers.Add("Authorization", "bearer " & AccessToken)
        Try
            With request
                .Method = "POST"
                'byte 배열로 변환
                Dim bytes As Byte() = Encoding.UTF8.GetBytes(paydata.ToString())

                'Content-Type 지정
                .ContentType = "application/json;charset=UTF-8"
                'Content-Length 지정
                .ContentLength = bytes.Length
                ' 요청 스트림에 데이터 입력
                Dim reqStream As Stream = .GetRequestStream()
                reqStream.Write(bytes, 0, bytes.Length)
                reqStream.Close()
            End With

            Using resStream As Stream = request.GetResponse.GetResponseStream
                Dim reader As StreamReader = New StreamReader(resStream)

                Dim jsonOutput As JObject = JObject.Parse(reader.ReadToEnd())

                Dim dTransactionId As String = jsonOutput.SelectToken("ddTransactionId")

                ' Every value goes through SqlText before it is placed inside the quoted SQL
                ' literals.
                strsql = String.Format(" UPDATE jd SET jd_etc18 = '{0}'
                     WHERE jd_chart = '{1}' and jd_ymd = '{2}' and jd_etc15 = '{3}' ", SqlText(dTransactionId), SqlText(chart), SqlText(jdYmd), SqlText(JupsuID))

                My_EXECUTE(con, strsql, WSREC.DBDir)

            End Using
            request.Abort()
            Return True
        Catch ex As Exception

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Escapes a value for use inside a MySQL string literal, and turns Nothing into an empty
    ''' string first.
    ''' </summary>
    Private Function SqlText(value As String) As String
        Return MySqlHelper.EscapeString(If(value, ""))
    End Function

    ''' <summary>
    ''' Sends state COMPLETE only when kumakChange is False; otherwise the body is an empty JSON
    ''' object. Errors are shown in a message and not passed on.
    ''' </summary>
    Public Sub PayTransaction(ByVal TransactionID As String, kumakChange As Boolean)
        Dim rtnData As New JObject
        With rtnData

            If kumakChange = False Then
                .Add("state", "COMPLETE")
            End If

            Try
                SendAPI(APIUrl & "/api/v2/payments/" & TransactionID, rtnData.ToString, "PUT")
            Catch ex As Exception

                Msg(ex.Message, MessageBoxButtons.OK, 1, "")
            End Try

        End With

    End Sub

    ''' <summary>
    ''' Any failure while sending or reading the response aborts the request and is rethrown to the caller.
    ''' </summary>
    Public Function SendAPI(URL As String, Body As String, Method As String) As Boolean

        ' Always sends the current AccessToken field, so a token must be obtained first. The
        ' method returns True only when the response arrives, and callers detect failure through
        ' the exception.
        Dim request As WebRequest
        request = WebRequest.Create(URL)
        request.Headers.Add("Authorization", "bearer " & AccessToken)
        request.Credentials = CredentialCache.DefaultCredentials

        'HTTP Method 설정
        request.Method = Method

        'byte 배열로 변환
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(Body)
        'Content-Type 지정
        request.ContentType = "application/json;charset=UTF-8"
        'Content-Length 지정
        request.ContentLength = bytes.Length

        Dim response As WebResponse = Nothing
        Dim reqStream As Stream

        Try
            ' 요청 스트림에 데이터 입력
            reqStream = request.GetRequestStream()
            reqStream.Write(bytes, 0, bytes.Length)
            reqStream.Close()

            '응답받기
            response = request.GetResponse()

            reqStream.Close()
            response.Close()
            request.Abort()

        Catch
            request.Abort()
            Throw

        End Try

        Return True
    End Function

    ''' <summary>
    ''' Sets a reception's state, waiting number and new-patient flag through OpenAPI. The cancel
    ''' message is filled only for "CANCEL" and is an empty string otherwise.
    ''' </summary>
    Public Sub JupsuSangtaeChg(ByVal State As String, ByVal daegiNum As Integer, ByVal newPatient As Boolean, ByVal JupsuID As String, Optional ByVal EMRkey As String = "")

        Dim rtnData As New JObject
        Dim cancelmsg As String = ""
        If State = "CANCEL" Then
            cancelmsg = "병원에서 접수를 취소하였습니다."
        End If
        rtnData.Add("state", State)
        rtnData.Add("cancelMessage", cancelmsg)
        rtnData.Add("treatWaiting", daegiNum)
        rtnData.Add("newPatient", newPatient)

        ' When APIUrl is empty, the test flag chooses the test or production host. The choice is
        ' written to the field and stays for later calls on this instance.
        If APIUrl = "" Then
            If WSREC.ARtest = True Then
                APIUrl = "https://test.reception.ddocdoc.kr"
            Else
                APIUrl = "https://reception.ddocdoc.com"
            End If
        End If
        OpenAPI(APIUrl & "/api/v1/receipts/" & JupsuID, rtnData.ToString, "PUT", EMRkey)


    End Sub

    ''' <summary>
    ''' Works like SendAPI, but shows failures in a message and returns False instead of throwing.
    ''' </summary>
    Public Function OpenAPI(URL As String, Body As String, Method As String, Optional EMRkey As String = "") As Boolean

        Dim request As WebRequest
        request = WebRequest.Create(URL)
        ' Also true when AccessToken is Nothing, since VB compares Nothing as equal to "". EMRkey
        ' then becomes the stored token for every later call on this instance.
        If AccessToken = "" Then
            AccessToken = EMRkey
        End If
        request.Headers.Add("Authorization", "bearer " & AccessToken)
        request.Credentials = CredentialCache.DefaultCredentials

        'HTTP Method 설정
        request.Method = Method

        'byte 배열로 변환
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(Body)
        'Content-Type 지정
        request.ContentType = "application/json;charset=UTF-8"
        'Content-Length 지정
        request.ContentLength = bytes.Length

        Dim response As WebResponse = Nothing
        Dim reqStream As Stream

        Try
            ' 요청 스트림에 데이터 입력
            reqStream = request.GetRequestStream()
            reqStream.Write(bytes, 0, bytes.Length)
            reqStream.Close()

            '응답받기
            response = request.GetResponse()

            reqStream.Close()
            response.Close()
            request.Abort()

        Catch ex As Exception
            Msg(ex.Message, MessageBoxButtons.OK, 1, "")
            request.Abort()
            Return False
        End Try

        Return True
    End Function
End Class
