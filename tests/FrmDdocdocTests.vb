Imports pelnodexModCommon

''' <summary>The tray form that DdocdocShow opens, and the jobs that its timer polls.</summary>
Public Class FrmDdocdocTests
    Inherits JobTest

    <Fact>
    Public Sub DdocdocShow_OpensTheTrayForm_WhoseMenuClosesIt()
        ' ShowForm opens a new tray form through DdocdocShow; JobTest.Dispose closes every one
        ' that is still open.
        Dim form = ShowForm()
        Assert.True(form.Visible)
        Assert.NotNull(CType(FormMember(form, "NotifyIcon1"), NotifyIcon).Icon)
        Assert.True(CType(FormMember(form, "Timer1"), Timer).Enabled)

        ' A right-button MouseUp on the tray icon is expected to show the context menu, whose
        ' first item closes and disposes the form.
        FormEvent(form, "NotifyIcon1_MouseUp", New MouseEventArgs(MouseButtons.Right, 1, 0, 0, 0))
        Dim menu = CType(FormMember(form, "MenuStrip"), ContextMenuStrip)
        Assert.True(menu.Visible)
        menu.Items(0).PerformClick()
        Assert.True(form.IsDisposed)
    End Sub

    ''' <summary>Runs the form's timer tick, which polls the jobs; no message box may come up.</summary>
    Private Sub PollJobs()
        ' Each poll opens another form; only the timer tick of that form is raised, by reflection.
        Dim form = ShowForm()
        Assert.Null(MessageShown(Sub() FormEvent(form, "Timer1_Tick", EventArgs.Empty)))
    End Sub

    <Fact>
    Public Sub TimerTick_PollsOnlyOnAPCThatTakesReceptions()
        ' The job stays queued while DdocdocUsePC is "N" and is taken off the queue once it is
        ' "Y".
        QueueJob("NEW_RECEIPT", "r0", "user-0", "D1", True)
        WSREC.DdocdocUsePC = "N"
        PollJobs()
        Assert.Single(Service("GET", "/api/v1/jobs"))
        WSREC.DdocdocUsePC = "Y"
        PollJobs()
        Assert.Empty(Service("GET", "/api/v1/jobs"))
    End Sub

    ''' <summary>
    ''' Nothing where no jd row carries the receipt id, which the duplicate test relies on.
    ''' </summary>
    Private Function Reception(receiptId As String) As DataRow
        Dim table = Rows("SELECT * FROM jd WHERE jd_etc15 = @0", receiptId)
        Return If(table.Rows.Count = 0, Nothing, table.Rows(0))
    End Function

    <Fact>
    Public Sub NewReceipt_OfAKnownPatient_WritesAReceptionAndConfirmsWithTheWaitingCount()
        ' D1 is in department 03 of business entry 02. The waiting row of chart 099 (jd_check '0')
        ' is why treatWaiting is expected to be 1.
        AddDoctor("D1", "김의사", kwamok:="03", saup:="02")
        AddPatient("100", "user-1")
        Execute("INSERT INTO jd (jd_ymd, jd_time, jd_chart, jd_check) VALUES (@0, '000000', '099', '0')", Today)
        QueueJob("NEW_RECEIPT", "r1", "user-1", "D1", False)

        PollJobs()
        Dim row = Reception("r1")
        Assert.Equal(Today, row("jd_ymd"))
        Assert.Equal({"100", "D1", "02", "0", "홍길동", "11", "20260101", "기침", "03", "1", "1"},
                     {row("jd_chart"), row("jd_jinchal"), row("jd_saup"), row("jd_check"), row("jd_suname"), row("jd_yuhyung"),
                      row("jd_chymd"), row("jd_sayu"), row("jd_etc1"), row("jd_etc17"), row("jd_ddnonftf")})
        ' The resident number 850101… has 7th digit 1, so the stub's NaiGaesan2 takes 1900 and
        ' gives (today - 19850101) \ 10000, the current year minus 1985 for a January 1 birthday.
        Assert.Equal(CStr(DateTime.Now.Year - 1985), row("jd_nai"))
        Dim receipt = Service("GET", "/api/v1/receipts/r1")
        Assert.Equal("CONFIRM", CStr(receipt("state")))
        Assert.Equal(1, CInt(receipt("treatWaiting")))
        Assert.Empty(Service("GET", "/api/v1/jobs"))
    End Sub

    <Fact>
    Public Sub NewReceipt_OfAnUnknownNewPatient_WaitsInTempwj_UntilItIsCancelled()
        ' user-2 has no wj row, so the new patient waits in tempwj. The phone is expected without
        ' dashes, the birth date as yyyyMMdd and the visit type in tw_etc1.
        QueueJob("NEW_RECEIPT", "r2", "user-2", "D1", True, visitType:="PHONE", userName:="김새환")
        PollJobs()
        Dim row = Rows("SELECT * FROM tempwj WHERE tw_jupsuid = 'r2'").Rows(0)
        Assert.Equal({"김새환", "01012345678", "M", "19850101", Today, "D1", "기침", "user-2", "PHONE"},
                     {row("tw_name"), row("tw_hp"), row("tw_sex"), row("tw_birth"), row("tw_ymd"), row("tw_jinryo"), row("tw_sayu"),
                      row("tw_ddocdocid"), row("tw_etc1")})

        ' The cancel job is expected to remove the waiting tempwj row.
        QueueJob("CANCEL_RECEIPT", "r2", "user-2", "D1", True)
        PollJobs()
        Assert.Empty(Rows("SELECT * FROM tempwj").Rows)
    End Sub

    <Fact>
    Public Sub CancelReceipt_OfAKnownPatient_CancelsTodaysReception()
        AddDoctor("D1", "김의사")
        AddPatient("100", "user-1")
        QueueJob("NEW_RECEIPT", "r3", "user-1", "D1", False)
        PollJobs()
        ' A RETRACT_RECEIPT job is expected to set the reception's jd_check to '4'.
        QueueJob("RETRACT_RECEIPT", "r3", "user-1", "D1", False)
        PollJobs()
        Assert.Equal("4", Reception("r3")("jd_check"))
    End Sub

    <Fact>
    Public Sub NewReceipt_OfANewPatientWhoIsOnFile_LinksThePatientAndWritesAReception()
        AddDoctor("D1", "김의사")
        ' The only wj row has an empty wj_etc16. The new-patient job is expected to put the app
        ' user id there and to write a reception instead of a tempwj row.
        AddPatient("100", "")
        QueueJob("NEW_RECEIPT", "r4", "user-4", "D1", True)
        PollJobs()
        Assert.Equal("100", Reception("r4")("jd_chart"))
        Assert.Equal("user-4", Rows("SELECT wj_etc16 FROM wj WHERE wj_chart = '100'").Rows(0)(0))
        Assert.Empty(Rows("SELECT * FROM tempwj").Rows)
    End Sub

    <Fact>
    Public Sub NewReceipt_OfAKnownPatientWithNoInsuranceEntry_WritesAReception()
        AddDoctor("D1", "김의사")
        AddPatient("100", "user-1")
        ' With no bh row, the reception is still written and jd_yuhyung is left empty.
        Execute("DELETE FROM bh")
        QueueJob("NEW_RECEIPT", "r13", "user-1", "D1", False)
        PollJobs()
        Assert.Equal("", Reception("r13")("jd_yuhyung"))
    End Sub

    <Theory>
    <InlineData("VIDEO", "3")>
    <InlineData("PHONE", "2")>
    <InlineData(Nothing, "")>
    Public Sub NewReceipt_MarksTheVisitType(visitType As String, ddnonftf As String)
        AddDoctor("D1", "김의사")
        AddPatient("100", "user-1")
        QueueJob("NEW_RECEIPT", "r5", "user-1", "D1", False, visitType:=visitType)
        PollJobs()
        Assert.Equal(ddnonftf, Reception("r5")("jd_ddnonftf"))
    End Sub

    <Theory>
    <InlineData("Y", "05", "", "N")>
    <InlineData("Y", "11", "1", "N")>
    <InlineData("y", "11", "", "Y")>
    <InlineData("N", "05", "1", "Y")>
    Public Sub NewReceipt_QualifiesByTheInsuranceTypeAndRevisitHold_WhenSetup61IsOn(setup61 As String, yuhyung As String, etc14 As String, qualify As String)
        ' With Setup61 "Y", insurance type 05 or wj_etc14 "1" gives "N". With "N", even both
        ' together give "Y".
        WSREC.Setup61 = setup61
        AddDoctor("D1", "김의사")
        AddPatient("100", "user-1", yuhyung, etc14)
        QueueJob("NEW_RECEIPT", "r6", "user-1", "D1", False)
        PollJobs()
        Assert.Equal(qualify, Reception("r6")("jd_qualify"))
    End Sub

    <Fact>
    Public Sub NewReceipt_ForADoctorNotOnFile_TakesBusinessEntry01()
        AddPatient("100", "user-1")
        ' D9 has no doctor row, so the business entry falls back to "01" and the department to "".
        QueueJob("NEW_RECEIPT", "r7", "user-1", "D9", False)
        PollJobs()
        Assert.Equal({"01", ""}, {Reception("r7")("jd_saup"), Reception("r7")("jd_etc1")})
    End Sub

    <Fact>
    Public Sub NewReceipt_WhileTheSameReceptionWaits_WritesNoSecondOne()
        AddDoctor("D1", "김의사")
        AddPatient("100", "user-1")
        ' A row for chart 100 today in department 01, type 11, jd_check '1', is already there, so
        ' no reception for r8 is written.
        Execute("INSERT INTO jd (jd_ymd, jd_time, jd_chart, jd_check, jd_etc1, jd_yuhyung, jd_etc15) VALUES (@0, '000000', '100', '1', '01', '11', 'r0')", Today)
        QueueJob("NEW_RECEIPT", "r8", "user-1", "D1", False)
        PollJobs()
        Assert.Null(Reception("r8"))
    End Sub

    <Fact>
    Public Sub NewReceipt_WithAReservationForTheDoctorToday_ClosesTheReservation()
        AddDoctor("D1", "김의사")
        AddPatient("100", "user-1")
        ' Only the reservation for the doctor of the receipt, D1, is expected to get yk_check and
        ' yk_dc "1". The one for D2 stays as it was.
        Execute("INSERT INTO yk (yk_ykymd, yk_chart, yk_jinchal) VALUES (@0, '100', 'D2'), (@0, '100', 'D1')", Today)
        QueueJob("NEW_RECEIPT", "r9", "user-1", "D1", False)
        PollJobs()
        Assert.Equal({"D1|1|1", "D2||"}, Rows("SELECT CONCAT(yk_jinchal, '|', yk_check, '|', yk_dc) FROM yk ORDER BY yk_jinchal").
                     Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))))
    End Sub
End Class
