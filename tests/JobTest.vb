Imports System.Net
Imports System.Reflection
Imports System.Text
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json.Linq
Imports pelnodexModCommon

' The tests share the database and the reception stand-in, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Does the EMR's part as the example does (the connection to cs2002, the settings, a signed-in
''' clsDdocdoc) on tables and a stand-in that are emptied before and after each test, and sets up
''' and reads back what the jobs use. run.sh hands the stand-in's address and login over in the
''' environment.
''' </summary>
Public MustInherit Class JobTest
    Implements IDisposable

    Protected ReadOnly Url As String = Env("RECEPTION_URL")
    Protected ReadOnly Con As New MySqlConnection(Env("CS2002"))
    Protected ReadOnly Ddocdoc As New dranoNor.clsDdocdoc
    Protected ReadOnly Today As String = DateTime.Now.ToString("yyyyMMdd")

    Sub New()
        Con.Open()
        WSREC.DBDir = Con.Database
        WSREC.DdocdocUsePC = "Y"
        WSREC.ARtest = False
        WSREC.DdocdocUseSaup = 0
        WSREC.Setup61 = "N"
        WKSREC(0).Yoyangno = Env("YOYANGNO")
        Ddocdoc.con = Con
        Ddocdoc.APIUrl = Url
        Ddocdoc.Auth(Env("HOSPITAL_ID"), Env("HOSPITAL_PW"), Env("EMR_KEY"))
        Empty()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each form In Application.OpenForms.OfType(Of dranoNor.frmDdocdoc)().ToArray()
            form.Close()
        Next
        Empty()
        Con.Close()
    End Sub

    Private Sub Empty()
        For Each table In {"wj", "bh", "jd", "tempwj", "yk", "doctor", "kt"}
            Execute("DELETE FROM " & table)
        Next
        For Each treatment In Service("GET", "/api/v1/treatments")("items")
            Service("DELETE", "/api/v1/treatments/" & CStr(treatment("key")))
        Next
        For Each job In Service("GET", "/api/v1/jobs")
            Service("DELETE", "/api/v1/jobs/" & CStr(job("_id")))
        Next
    End Sub

    Protected Shared Function Env(name As String) As String
        Return Environment.GetEnvironmentVariable(name)
    End Function

    Protected Sub Execute(sql As String, ParamArray values As Object())
        Command(sql, values).ExecuteNonQuery()
    End Sub

    Protected Function Rows(sql As String, ParamArray values As Object()) As DataTable
        Dim table As New DataTable
        table.Load(Command(sql, values).ExecuteReader())
        Return table
    End Function

    Private Function Command(sql As String, values As Object()) As MySqlCommand
        Dim cmd As New MySqlCommand(sql, Con)
        For i As Integer = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@" & i, values(i))
        Next
        Return cmd
    End Function

    ''' <summary>A doctor valid from 2020, of department kwamok, whose kt entry is '16' and kwamok.</summary>
    Protected Sub AddDoctor(code As String, myung As String, Optional kwamok As String = "01", Optional saup As String = "02",
                            Optional ymd As String = "20200101", Optional jungji As String = "", Optional etc3 As String = "")
        Execute("REPLACE INTO kt (kt_code, kt_myung) VALUES (CONCAT('16', @0), CONCAT('과', @0))", kwamok)
        Execute("INSERT INTO doctor (doctor_code, doctor_ymd, doctor_myung, doctor_kwamok, doctor_saup, doctor_jungji, doctor_etc3)
                 VALUES (@0, @1, @2, @3, @4, @5, @6)", code, ymd, myung, kwamok, saup, jungji, etc3)
    End Sub

    ''' <summary>A patient born on 1985-01-01 with one insurance entry of type yuhyung.</summary>
    Protected Sub AddPatient(chart As String, userId As String, Optional yuhyung As String = "11", Optional etc14 As String = "")
        Execute("INSERT INTO wj (wj_chart, wj_suname, wj_cSuname, wj_jumin, wj_sex, wj_birthday, wj_hptel, wj_lymd, wj_etc14, wj_etc16)
                 VALUES (@0, '홍길동', '홍길동', '8501011234567', 'M', '19850101', '010-1234-5678', '20260101', @1, @2)", chart, etc14, userId)
        Execute("INSERT INTO bh (bh_wjauto, bh_chart, bh_chymd, bh_yuhyung) SELECT wj_auto, wj_chart, '20260101', @1 FROM wj WHERE wj_chart = @0", chart, yuhyung)
    End Sub

    ''' <summary>Queues a job on the stand-in as the patients' app would, created now.</summary>
    Protected Sub QueueJob(operation As String, receiptId As String, userId As String, unitKey As String, newPatient As Boolean,
                           Optional visitType As String = "VISIT", Optional userName As String = "홍길동")
        Dim payload As New JObject From {
            {"_id", receiptId}, {"userId", userId}, {"userName", userName}, {"userPhone", "010-1234-5678"}, {"gender", "M"},
            {"birthDate", "1985-01-01"}, {"unitKey", unitKey}, {"symptomText", "기침"}, {"newPatient", newPatient},
            {"visitType", visitType}, {"createdAt", DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ")}}
        Service("POST", "/api/v1/jobs", New JObject From {{"operation", operation}, {"payload", payload}})
    End Sub

    ''' <summary>Calls the reception stand-in with the signed-in token.</summary>
    Protected Function Service(method As String, path As String, Optional body As JObject = Nothing) As JToken
        Using client As New WebClient With {.Encoding = Encoding.UTF8}
            client.Headers.Add("Authorization", "bearer " & Ddocdoc.AccessToken)
            Dim answer As String = If(method = "GET", client.DownloadString(Url & path), client.UploadString(Url & path, method, If(body, New JObject).ToString()))
            Return If(answer = "", Nothing, JToken.Parse(answer))
        End Using
    End Function

    ''' <summary>The tray form that DdocdocShow opens, as the EMR calls it.</summary>
    Protected Function ShowForm() As dranoNor.frmDdocdoc
        Ddocdoc.DdocdocShow(New pelnodexVarSetup.clsVarSetup.userRecord, Ddocdoc.AccessToken, Url, Ddocdoc)
        Return Application.OpenForms.OfType(Of dranoNor.frmDdocdoc)().Last()
    End Function

    ''' <summary>A Friend member of the form, which the tests reach as the form's events do.</summary>
    Protected Shared Function FormMember(form As Form, name As String) As Object
        Return form.GetType().GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form)
    End Function

    ''' <summary>Raises one of the form's Private event handlers, as its tray icon or timer would.</summary>
    Protected Shared Sub FormEvent(form As Form, handler As String, e As EventArgs)
        form.GetType().GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {Nothing, e})
    End Sub

    ''' <summary>
    ''' Runs action and closes any message box that it shows, so that no test hangs on one.
    ''' Returns the last box's text, or Nothing where none was shown (Mono's message box form).
    ''' </summary>
    Protected Shared Function MessageShown(action As Action) As String
        Dim text As String = Nothing
        Using closer As New Timer With {.Interval = 100}
            AddHandler closer.Tick,
                Sub()
                    For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToArray()
                        text = CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                        box.Close()
                    Next
                End Sub
            closer.Start()
            action()
        End Using
        Return text
    End Function
End Class
