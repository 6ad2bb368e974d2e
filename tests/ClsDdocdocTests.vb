Imports System.IO
Imports System.Threading
Imports pelnodexModCommon

''' <summary>The calls that the EMR makes on clsDdocdoc, against the stand-ins.</summary>
Public Class ClsDdocdocTests
    Inherits JobTest

    <Fact>
    Public Sub Auth_GivesATokenThatTheServiceTakes_AndNothingForAWrongPassword()
        Dim token As String = Ddocdoc.Auth(Env("HOSPITAL_ID"), Env("HOSPITAL_PW"), Env("EMR_KEY"))
        Assert.False(String.IsNullOrEmpty(token))
        Assert.Equal(token, Ddocdoc.AccessToken)
        Assert.NotNull(Service("GET", "/api/v1/jobs"))

        Assert.Null(Ddocdoc.Auth(Env("HOSPITAL_ID"), "wrong", Env("EMR_KEY")))
        Assert.Equal(token, Ddocdoc.AccessToken)
    End Sub

    <Fact>
    Public Sub AgreeCheck_AsksForTheBusinessEntrysCode_OrTheTestCodeInTestMode()
        Assert.Equal("True", Ddocdoc.AgreeCheck(Url, Env("EMR_KEY")))
        WKSREC(0).Yoyangno = "99999999"
        Assert.Equal("False", Ddocdoc.AgreeCheck(Url, Env("EMR_KEY")))
        WSREC.ARtest = True
        Assert.Equal("True", Ddocdoc.AgreeCheck(Url, Env("EMR_KEY")))
    End Sub

    <Fact>
    Public Sub HospitalSetting_TurnsOnReceiptsOnly()
        Assert.True(Ddocdoc.hospitalSetting(Ddocdoc.AccessToken))
        Dim settings = Service("GET", "/api/v1/settings")
        Assert.True(CBool(settings("useReceipt")))
        Assert.False(CBool(settings("useReservation")))
        Assert.False(Ddocdoc.hospitalSetting("expired"))
    End Sub

    <Fact>
    Public Sub JinryoTreatCheck_GivesKeyAndTitleEntriesAndTheirCount()
        ' count starts at -1, so the test proves that an empty treatment list writes 0 into it
        ' rather than leaving it as it was.
        Dim count As Integer = -1
        Assert.Empty(Ddocdoc.JinryoTreatCheck(count))
        Assert.Equal(0, count)

        Service("POST", "/api/v1/treatments", New JObject From {{"key", "D1"}, {"title", "김의사"}})
        Service("POST", "/api/v1/treatments", New JObject From {{"key", "D2"}, {"title", "이의사"}})
        Assert.Equal({"D1,김의사", "D2,이의사"}, Ddocdoc.JinryoTreatCheck(count))
        Assert.Equal(2, count)
    End Sub

    <Fact>
    Public Sub JinryoDel_DeletesTheFirstKeys()
        For Each key In {"D1", "D2", "D3"}
            Service("POST", "/api/v1/treatments", New JObject From {{"key", key}, {"title", key}})
        Next
        Assert.True(Ddocdoc.JinryoDel({"D1", "D2", "D3"}, 2))
        Assert.Equal({"D3"}, TreatmentKeys())

        ' The service no longer has D1: the rejected delete is shown and reported.
        Dim deleted As Boolean = True
        Assert.NotNull(MessageShown(Sub() deleted = Ddocdoc.JinryoDel({"D1"}, 1)))
        Assert.False(deleted)
    End Sub

    Private Function TreatmentKeys() As String()
        Return Service("GET", "/api/v1/treatments")("items").Select(Function(t) CStr(t("key"))).ToArray()
    End Function

    ''' <summary>
    ''' Runs the same check-then-sync order as Example.vb. It returns the recheck flag, which the
    ''' cases below expect to be True when treatments were added or deleted and False when they were
    ''' only replaced.
    ''' </summary>
    Private Function SyncTreatments() As Boolean
        Dim count As Integer
        Dim treatments As String() = Ddocdoc.JinryoTreatCheck(count)
        Dim recheck As Boolean
        Assert.True(Ddocdoc.JinryoTreatments(treatments, count, recheck))
        Return recheck
    End Function

    <Fact>
    Public Sub JinryoTreatments_WithMoreDoctors_AddsThemWithTheirDepartment()
        ' AddDoctor also writes a kt entry '16' plus the department with the name '과' plus the
        ' department, so D2 in department 02 is expected to show "과02" as its subject.
        AddDoctor("D1", "김의사")
        AddDoctor("D2", "이의사", kwamok:="02")
        Service("POST", "/api/v1/treatments", New JObject From {{"key", "D1"}, {"title", "김의사"}})

        Assert.True(SyncTreatments())
        Dim items = Service("GET", "/api/v1/treatments")("items")
        Assert.Equal({"D1", "D2"}, TreatmentKeys())
        Assert.Equal("이의사", CStr(items(1)("title")))
        Assert.Equal("과02", CStr(items(1)("subject")))
        Assert.True(CBool(items(1)("useReceipt")))

        ' With a token that the service no longer takes, the failed add is shown and reported.
        AddDoctor("D3", "박의사")
        Dim token As String = Ddocdoc.AccessToken
        ' The token is restored before any assertion because Service sends Ddocdoc.AccessToken,
        ' and TreatmentKeys would get a 401 under the expired one.
        Ddocdoc.AccessToken = "expired"
        Dim synced As Boolean = True
        Dim shown As String = MessageShown(Sub() synced = Ddocdoc.JinryoTreatments({"D1,김의사", "D2,이의사"}, 2, False))
        Ddocdoc.AccessToken = token
        Assert.NotNull(shown)
        Assert.False(synced)
        Assert.Equal({"D1", "D2"}, TreatmentKeys())
    End Sub

    <Fact>
    Public Sub JinryoTreatments_WithFewerDoctors_DeletesTheTreatmentsThatDoNotMatch()
        AddDoctor("D1", "김의사")
        For Each key In {"D1", "D2"}
            Service("POST", "/api/v1/treatments", New JObject From {{"key", key}, {"title", key}})
        Next
        Assert.True(SyncTreatments())
        Assert.Equal({"D1"}, TreatmentKeys())
    End Sub

    <Fact>
    Public Sub JinryoTreatments_WithTheSameCount_ReplacesTheChangedOnes()
        AddDoctor("D1", "김의사")
        AddDoctor("D2", "새이름")
        ' D1 keeps its "subject" after the sync, which shows that an unchanged entry is not
        ' rewritten. Only D2, whose title differs from the doctor's name, is replaced.
        Service("POST", "/api/v1/treatments", New JObject From {{"key", "D1"}, {"title", "김의사"}, {"subject", "그대로"}})
        Service("POST", "/api/v1/treatments", New JObject From {{"key", "D2"}, {"title", "옛이름"}})

        Assert.False(SyncTreatments())
        Dim items = Service("GET", "/api/v1/treatments")("items")
        Assert.Equal("그대로", CStr(items(0)("subject")))
        Assert.Equal("새이름", CStr(items(1)("title")))
    End Sub

    <Fact>
    Public Sub JinryoTreatments_LeavesOutStoppedHiddenNotYetStartedAndOtherCodeDoctors()
        ' Each doctor but D1 is kept out by one thing: D2 stopped in the past, D3 has doctor_etc3
        ' "1", D4 starts in the future, and department 09 of D5 has no kt entry under '16'; the
        ' only kt row added is '1709'. D1's stop day is still ahead, so it stays.
        AddDoctor("D1", "김의사", jungji:="20991231")
        AddDoctor("D2", "그만둔의사", jungji:="20210101")
        AddDoctor("D3", "숨은의사", etc3:="1")
        AddDoctor("D4", "올의사", ymd:="20991231")
        Execute("INSERT INTO doctor (doctor_code, doctor_ymd, doctor_myung, doctor_kwamok) VALUES ('D5', '20200101', '코드없는의사', '09')")
        Execute("INSERT INTO kt (kt_code, kt_myung) VALUES ('1709', '다른코드')")

        SyncTreatments()
        Assert.Equal({"D1"}, TreatmentKeys())
    End Sub

    <Fact>
    Public Sub JupsuSangtaeChg_SendsTheStateWithTheCancelMessage()
        Ddocdoc.JupsuSangtaeChg("CANCEL", 3, True, "r9")
        Dim receipt = Service("GET", "/api/v1/receipts/r9")
        Assert.Equal("CANCEL", CStr(receipt("state")))
        Assert.Equal("병원에서 접수를 취소하였습니다.", CStr(receipt("cancelMessage")))
        Assert.Equal(3, CInt(receipt("treatWaiting")))
        Assert.True(CBool(receipt("newPatient")))
    End Sub

    <Fact>
    Public Sub PayRequest_KeepsTheServicesTransactionIdOnTheReception()
        AddPatient("100", "user-1")
        ' The jd row ties receipt r10 to chart 100 at 093000 today. PayRequest is expected to
        ' store the service's ddTransactionId in jd_etc18 of that row.
        Execute("INSERT INTO jd (jd_ymd, jd_time, jd_chart, jd_etc15) VALUES (@0, '093000', '100', 'r10')", Today)

        Assert.True(Ddocdoc.PayRequest(15000, "100", Today, "093000", "r10"))
        Dim ddTransactionId As String = CStr(Rows("SELECT jd_etc18 FROM jd WHERE jd_etc15 = 'r10'").Rows(0)(0))
        Dim payment = Service("GET", "/api/v2/payments/" & ddTransactionId)
        Assert.Equal("r10", CStr(payment("receptionId")))
        ' The transactionId sent is expected to be the chart, the day and the time put together.
        Assert.Equal("100" & Today & "093000", CStr(payment("transactionId")))
        Assert.Equal(15000, CInt(payment("chargeAmount")))
    End Sub

    <Fact>
    Public Sub PayTransaction_CompletesThePayment_UnlessTheAmountChanged()
        Dim ddTransactionId As String = CStr(Service("POST", "/api/v2/payments", New JObject From {{"chargeAmount", 1000}})("ddTransactionId"))
        Ddocdoc.PayTransaction(ddTransactionId, True)
        Assert.Null(Service("GET", "/api/v2/payments/" & ddTransactionId)("state"))
        Ddocdoc.PayTransaction(ddTransactionId, False)
        Assert.Equal("COMPLETE", CStr(Service("GET", "/api/v2/payments/" & ddTransactionId)("state")))
    End Sub

    <Fact>
    Public Sub NonFTFJinryoView_OpensTheViewerInChrome_OrSaysChromeIsNeeded()
        Dim viewed As Boolean
        ' No browser file exists yet, so a message is expected and the result is False.
        Assert.NotNull(MessageShown(Sub() viewed = Ddocdoc.NonFTFJinryoView("r12")))
        Assert.False(viewed)

        ' Under Mono the code checks for "/opt\Google\Chrome\Application\chrome.exe " as it is
        ' written, and Shell runs it as /opt/Google/Chrome/Application/chrome.exe.
        Dim checkedPath As String = My.Computer.FileSystem.SpecialDirectories.ProgramFiles & "\Google\Chrome\Application\chrome.exe "
        Dim chrome As String = "/opt/Google/Chrome/Application/chrome.exe"
        ' GetTempFileName creates the file. It is deleted so that the file's return shows that the
        ' fake browser script has run.
        Dim arguments As String = Path.GetTempFileName()
        File.Delete(arguments)
        Directory.CreateDirectory(Path.GetDirectoryName(chrome))
        File.WriteAllText(chrome, "#!/bin/sh" & vbLf & "echo ""$@"" > " & arguments & vbLf)
        Shell("chmod +x " & chrome, AppWinStyle.Hide, True)
        File.WriteAllText(checkedPath, "")
        Try
            Assert.True(Ddocdoc.NonFTFJinryoView("r12"))
            ' Shell returns without waiting for the script, so the test polls up to 100 times, 100
            ' ms apart (10 s). It also waits for text, since the redirect can create the file
            ' before writing to it.
            For i As Integer = 1 To 100
                If File.Exists(arguments) AndAlso File.ReadAllText(arguments) <> "" Then Exit For
                Thread.Sleep(100)
            Next
            Assert.Equal("https://tm.ddocdoc.com/?receiptId=r12&accessToken=" & Ddocdoc.AccessToken, File.ReadAllText(arguments).Trim())
        Finally
            File.Delete(checkedPath)
            ' This removes the whole fake browser tree, not just the script.
            Directory.Delete("/opt/Google", True)
            File.Delete(arguments)
        End Try
    End Sub
End Class
