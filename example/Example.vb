' The start: does the EMR's part and no more. It opens the EMR database, fills the EMR's settings,
' calls dranoNor as the EMR does at its start and runs the message loop, so that the tray form polls
' the reception service's jobs every 30 s, until the form is closed from its menu (종료).
' Start: Example.exe receptionUrl mysqlConnectionString hospitalId hospitalPassword emrKey institutionCode
Imports MySql.Data.MySqlClient
Imports pelnodexModCommon

Module Example
    Sub Main(args As String())
        Dim con As New MySqlConnection(args(1))
        con.Open()
        WSREC.DBDir = con.Database
        WSREC.DdocdocUsePC = "Y"
        WSREC.ARtest = False
        WSREC.DdocdocUseSaup = 0
        WSREC.Setup61 = "Y"
        WKSREC(0).Yoyangno = args(5)

        Dim ddocdoc As New dranoNor.clsDdocdoc With {.con = con, .APIUrl = args(0)}
        Dim token As String = ddocdoc.Auth(args(2), args(3), args(4))
        Console.WriteLine("Auth: token " & token)
        If token Is Nothing Then Return
        Console.WriteLine("AgreeCheck: " & ddocdoc.AgreeCheck(args(0), args(4)))
        Console.WriteLine("hospitalSetting: " & ddocdoc.hospitalSetting(token))
        Dim count As Integer
        Dim treatments As String() = ddocdoc.JinryoTreatCheck(count)
        Console.WriteLine("JinryoTreatCheck: " & count & " treatments " & String.Join(" ", treatments))
        Dim recheck As Boolean
        Console.WriteLine("JinryoTreatments: " & ddocdoc.JinryoTreatments(treatments, count, recheck) & ", recheck " & recheck)
        If recheck Then
            treatments = ddocdoc.JinryoTreatCheck(count)
            Console.WriteLine("JinryoTreatCheck: " & count & " treatments " & String.Join(" ", treatments))
        End If

        ddocdoc.DdocdocShow(New pelnodexVarSetup.clsVarSetup.userRecord, token, args(0), ddocdoc)
        Console.WriteLine("DdocdocShow: the tray form polls the jobs every 30 s; close it from its menu (종료)")
        Application.Run(Application.OpenForms(0))
    End Sub
End Module
