<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Talks HTTP to the site that `bash start.sh test` serves on the data of tests/data.sql.
Public Class PageTests
    ''' <summary>
    ''' This is the root folder of the served site, read once. Both Web.config and ErrorLog.txt are
    ''' found under it.
    ''' </summary>
    Private Shared ReadOnly AppRoot As String = Environment.GetEnvironmentVariable("APP_ROOT")

    ' A browser session, signed in to hospital H1 unless told not to.
    Private Shared Function NewSession(Optional ByVal SignIn As Boolean = True) As HttpClient
        ' The cookie container keeps the session cookie, so the sign-in below and every later
        ' request on this client share one server session.
        Dim Client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer}) With {.BaseAddress = New Uri("http://127.0.0.1:8080")}
        ' Wait blocks until the stub has stored UserCode U1 and HoCode H1 in that session.
        If SignIn Then Client.GetStringAsync("/stubs/SignIn.aspx?UserCode=U1&HoCode=H1").Wait()
        Return Client
    End Function

    Private Shared Function Ask(ByVal Client As HttpClient, ByVal Query As String) As String
        ' Query is appended unescaped, so it carries its own &-separated arguments. Result blocks,
        ' and it throws if the response status is not a success.
        Return Client.GetStringAsync("/src/THAjaxRequest.aspx?RequestType=" & Query).Result
    End Function

    ' Asserts that each part stands in the text after the one before it.
    Private Shared Sub InOrder(ByVal Text As String, ByVal ParamArray Parts() As String)
        ' At moves past the end of each match, so parts cannot overlap. In "abcabc", the parts a,
        ' c, a pass, while c, a, c, a fail.
        Dim At As Integer = 0
        For Each Part In Parts
            Dim Found = Text.IndexOf(Part, At, StringComparison.Ordinal)
            Assert.True(Found >= 0, "Missing or out of order: " & Part & vbLf & Text)
            At = Found + Part.Length
        Next
    End Sub

    Private Shared Sub RunSql(ByVal Sql As String)
        ' The test reads the same connection string as the site: the connectionString attribute of
        ' the first add element under connectionStrings.
        Dim Config = XDocument.Load(Path.Combine(AppRoot, "Web.config"))
        Using Con As New Npgsql.NpgsqlConnection(Config.<configuration>.<connectionStrings>.<add>.@connectionString)
            Con.Open()
            Call New Npgsql.NpgsqlCommand(Sql, Con).ExecuteNonQuery()
        End Using
    End Sub

    <Fact>
    Public Sub RequestWithoutSignInGetsSessionExpired()
        ' Without the sign-in call the session has no user, and the body must be exactly this
        ' text.
        Assert.Equal("Session Expired.", Ask(NewSession(False), "TH_GetUsers&Word=staff"))
    End Sub

    ' Each list: exactly the items given, in this order (each item as its row's onclick call begins).
    <Theory>
    <InlineData("TH_PickMedicalStores&searchval=STORE", "InsertStores('S3','Central Store')|InsertStores('S1','Main Store')")>
    <InlineData("TH_PickMedicalStores&searchval=zzz", "No Data Found")>
    <InlineData("TH_ProCastegories&searchval=procedure&sndr=x", "InsertProCategories('PC2','Major Procedure','x')|InsertProCategories('PC1','Minor Procedure','x')")>
    <InlineData("TH_Theater&Word=theatre", "InsertTheater('TH1','Theatre A');|InsertTheater('TH2','Theatre B');|InsertTheater('TH3','Theatre C');|InsertTheater('TH4','Theatre D');")>
    <InlineData("TH_TheaterTable&Word=table&ThCode=TH1", "InsertTheaterTable('OT1','Table A1','TH1','Theatre A')|InsertTheaterTable('OT2','Table A2','TH1','Theatre A')")>
    <InlineData("TH_TheaterTable&Word=1&ThCode=", "InsertTheaterTable('OT1'|InsertTheaterTable('OT3','Table B1','TH2','Theatre B')|InsertTheaterTable('OT4'|InsertTheaterTable('OT5'")>
    <InlineData("TH_GetDoctorsListByType&DocType=S&SelDocCode=D5,D9&Word=DR&Ctrl=c", "InsertSurgenDoctor('Dr Alan Smith','D1','General Surgery','c')|InsertSurgenDoctor('Dr Alice Brown','D2','Orthopaedics','c')")>
    <InlineData("TH_GetDoctorsListByType&DocType=A&SelDocCode=&Word=dr&Ctrl=c", "InsertAnaesDoctor('Dr Albert Cole','D3','Anaesthesia','c')|InsertAnaesDoctor('Dr Amy Lee'|InsertAnaesDoctor('Dr Anna Bell'")>
    <InlineData("TH_GetDoctorsListByDepartment&DocType=DP1&SelDocCode=D5&Word=dr&Txid=t", "InsertAnaesDoctor('Dr Alan Smith','D1','General Surgery','t')|InsertAnaesDoctor('Dr Amy Lee','D7','Pain Medicine','t')")>
    <InlineData("TH_GetDoctorsListByDepartment&DocType=DP1&SelDocCode=%27%27&Word=dr&Txid=", "InsertAnaesDoctor('Dr Alan Smith','D1','General Surgery');|InsertAnaesDoctor('Dr Alex Dunn'|InsertAnaesDoctor('Dr Amy Lee'")>
    <InlineData("TH_GetNursesForTheatre&Word=N&SelNurseID=2&NurseType=SN", "InsertNurse('Nancy Drew','1','SN')|InsertNurse('Nina Simone','3','SN')")>
    <InlineData("TH_GetOtherStaffForTheatre&Word=staff&SelStaffID=U2", "InsertOtherStaff('Oscar Staff','U1')|InsertOtherStaff('Owen Staff','U4')")>
    <InlineData("TH_GetUsers&Word=staff", "InsertUsers('U2','Olive Staff')|InsertUsers('U1','Oscar Staff')|InsertUsers('U4','Owen Staff')")>
    <InlineData("TH_GetEquipmentsByType&EquipType=Imaging&SelEquipmentCode=E2&Word=c-arm", "InsertEquipments('C-Arm Mobile','E5','Imaging')|InsertEquipments('C-Arm Unit','E1','Imaging')")>
    <InlineData("TH_GetRoomCat&Word=ward", "InsertRoomCategory('General Ward','RC1')|InsertRoomCategory('Private Ward','RC2')")>
    <InlineData("TH_GetSurgSpeciality&SurgType=SR&Word=Surgeon0&CtrlId=a&HidCtrlId=b", "InsertSpecilaity('Assistant Surgeon01','ASTSURG01','a','b','SR')|InsertSpecilaity('Assistant Surgeon02'|InsertSpecilaity('Assistant Surgeon03'")>
    <InlineData("TH_GetSurgSpeciality&SurgType=AN&Word=anaes&CtrlId=a&HidCtrlId=b", "InsertSpecilaity('First Anaesthesiologist','FIRSTANAS','a','b','AN')|InsertSpecilaity('Second Anaesthesiologist','SECONDANAS'")>
    <InlineData("TH-GetDiagnosis&sWord=k4&sTxtId=t", "InsertDiagnosis('Femoral hernia','K41','10','t')|InsertDiagnosis('Inguinal hernia','K40','10','t')")>
    <InlineData("TH-GetSurgeryName&SurType=MJ&Word=removal&Ctrl=c", "InsertSurgeryName('Appendectomy','SR1','2.00','EC100','ST1','General Surgery','Appendix removal','c')|InsertSurgeryName('Open Cholecystectomy','SR4','3.00','','','','Gallbladder removal','c')")>
    <InlineData("TH_GetDiscountAthority&ctrl=c&Word=director", "InsertDisAuthority('DA2','Finance Director','c')|InsertDisAuthority('DA1','Medical Director','c')")>
    <InlineData("TH_Remark&Word=patient", "InsertRemarks('Patient refused')|InsertRemarks('Patient unfit for surgery')")>
    <InlineData("TH_Remark&Word=consent", "InsertRemarks('Family\u0027s consent withdrawn')")>
    <InlineData("TH-GetSurgeryName&SurType=MN&Word=dupuytren&Ctrl=c", "InsertSurgeryName('Dupuytren\u0027s Fasciectomy','SR5','1.00','','ST2','Hand Surgery','Dupuytren\u0027s release','c')")>
    <InlineData("TH_GetTaxes&Word=tax&controlId=c", "InsertOtherTaxes('Service Tax','TX1','tax','5.00','6.00','N','7.00','c')|InsertOtherTaxes('Value Added Tax','TX2','tax','12.00','12.00','Y','12.00','c')")>
    <InlineData("TH_GetOtherProcedures&Word=1&RcCode=RC1&schemecode=&insured=N&insno=", "InsertProcedures('Knee Arthroscopy','P1','1.50','1.00','1000.00'|InsertProcedures('Skin Graft','P3','1.00','0.50','','N',''")>
    Public Sub ListShowsItsItemsInOrder(ByVal Query As String, ByVal Expected As String)
        Dim Body = Ask(NewSession(), Query)
        Dim Items = Expected.Split("|"c)
        InOrder(Body, Items)
        ' The call name is the first item up to its opening parenthesis, e.g. InsertStores. For
        ' "No Data Found" it is the whole text.
        Dim Call1 = Items(0).Split("("c)(0)
        ' Occurrences are counted by how much the body shrinks when they are removed. Two
        ' InsertStores calls of 12 characters shorten it by 24, which gives 2. This pins the item
        ' count, which InOrder alone would not check.
        Assert.Equal(Items.Length, (Body.Length - Body.Replace(Call1, "").Length) \ Call1.Length)
    End Sub

    <Fact>
    Public Sub MajorComplicationsListTheTemplateLines()
        ' The template lines must appear as input values in this order, followed by the
        ' add-template button.
        InOrder(Ask(NewSession(), "TH_MajorComplications"), "value='Bleeding'", "value='Infection'", "value='Wound dehiscence'", "btnMajorAddTemplate")
    End Sub

    <Fact>
    Public Sub FailingJobIsLoggedAndWritesNothing()
        Dim LogFile = Path.Combine(AppRoot, "ErrorLog.txt")
        ' Only log text written after this length is searched, so older entries cannot satisfy the
        ' assertion. A missing log counts as empty.
        Dim Before = If(File.Exists(LogFile), File.ReadAllText(LogFile).Length, 0)
        ' SurType is left out of the request. The test expects an empty body and a logged
        ' NullReferenceException that names the method.
        Assert.Equal("", Ask(NewSession(), "TH-GetSurgeryName&Word=x&Ctrl=c"))
        Assert.Contains("Method : TH_GetSurgeryName , Exception: Object reference not set to an instance of an object", File.ReadAllText(LogFile).Substring(Before))
    End Sub

    <Fact>
    Public Sub BookingBoardShowsTheOutletsTheatresOfTheHospitalWithTheirTables()
        Dim Client = NewSession()
        Dim Before = Ask(Client, "LoadTheatreBooking")
        ' Before an outlet is chosen, the board has content but no OuterBookingDiv.
        Assert.DoesNotContain("OuterBookingDiv", Before)
        Assert.NotEqual("", Before)
        ' SetOutLet returns nothing. Its effect shows in the next LoadTheatreBooking on the same
        ' client, whose session carries the choice.
        Assert.Equal("", Ask(Client, "SetOutLet&outlet=O1"))
        Dim Board = Ask(Client, "LoadTheatreBooking")
        InOrder(Board, ">Recovery Room<", ">Theatre A<", ">Table A1<", ">Table A2<", ">Trolley<", ">Theatre B<", ">Table B1<")
        ' Splitting on a class name gives one more piece than it has occurrences. The board must
        ' therefore hold exactly three theatres and four tables.
        Assert.Equal(3, Board.Split("cssTheatreDiv").Length - 1)
        Assert.Equal(4, Board.Split("cssTableName").Length - 1)
    End Sub

    <Fact>
    Public Sub ProceduresCarryTheRoomRateAndTheSchemeCover()
        Dim Client = NewSession()
        ' Without insurance the scheme cover stays off. Rate and rate1 are both the RC2 room rate
        ' of 1500.00, and discount and copay are 0.
        Dim Plain = Ask(Client, "TH_GetOtherProcedures&Word=knee&RcCode=RC2&schemecode=SC1&insured=N&insno=")
        InOrder(Plain, "InsertProcedures('Knee Arthroscopy','P1','1.50','1.00','1500.00','N','1500.00','0','0','N','N','Service Tax' , '7.00', 'TX1' , '0.00')",
                "InsertProcedures('Knee Brace Fitting'", "InsertProcedures('Knee Replacement','P2','3.00','2.00','8000.00','Y','8000.00','0','0','Y','N'")
        ' When nothing is covered, no list item is coloured.
        Assert.DoesNotContain("background-color", Plain)
        ' With insurance under scheme SC1, covered procedures take the scheme's rate, discount and
        ' copay; P1, for example, drops from 1500.00 to 900.00. The two covered items get
        ' different background colours, while the uncovered P4 keeps a plain item.
        Dim Insured = Ask(Client, "TH_GetOtherProcedures&Word=knee&RcCode=RC2&schemecode=SC1&insured=Y&insno=77")
        InOrder(Insured, "<li style ='background-color :rgb(193,171,255) ;'>", "InsertProcedures('Knee Arthroscopy','P1','1.50','1.00','1500.00','N','900.00','10.00','20.00','N','Y'",
                "<li><a", "InsertProcedures('Knee Brace Fitting','P4','0.50','0.25','200.00','N','200.00','0','0','N','N'",
                "<li style ='background-color :rgb(255,193,171) ;'>", "InsertProcedures('Knee Replacement','P2','3.00','2.00','8000.00','Y','7000.00','5.00','10.00','Y','Y','Value Added Tax' , '12.00', 'TX2' , '50.00')")
    End Sub

    <Fact>
    Public Sub BookingReportListsTheRangeByTheatreWithItsCrew()
        Dim Client = NewSession()
        ' From and To are given as day/month/year, and both days are reported whole. The test
        ' expects crew and diagnosis details with Checked=1.
        Dim All = Ask(Client, "OTBookingStatus&From=10/03/2026&To=11/03/2026&Theatre=&Checked=1")
        ' Bookings are grouped under their theatres. Each one shows its serial, start, hours and
        ' patient, then numbered surgeons, anaesthetists, nurses and staff with their roles, then
        ' equipment and diagnoses.
        InOrder(All, "<b>Theatre A</b>", ">1<", "10/03/2026 09:00 AM", "2Hrs", "PT1", "John Doe M/45", "Appendectomy", "General", "First case", "General Surgery",
                "1. Dr Alan Smith", "(Chief Surgeon)", "2. Dr Alice Brown", "(Assistant Surgeon01)", "1. Dr Albert Cole", "(First Anaesthesiologist)",
                "1. Nancy Drew (Scrub Nurse)", "2. Nora Jones (Circulating Nurse)", "3. Oscar Staff (Other Staff)", "1. C-Arm Unit", "1. Acute Appendicitis - Primary - Provisional",
                ">2<", "10/03/2026 10:00 AM", "1.5Hrs", "1. Dr Alan Smith", "1. Inguinal Hernia - Primary - Final", "2. Fracture Of Lower Leg - Secondary",
                "<b>Theatre B</b>", ">3<", "11/03/2026 08:00 PM", "Late case", "Hand Surgery", "1. Dr Alice Brown", "1. Nina Simone (Circulating Nurse)")
        ' The bookings in the data with the remarks Night case and Early case must not be listed
        ' for this range.
        Assert.DoesNotContain("Night case", All)
        Assert.DoesNotContain("Early case", All)
        Dim One = Ask(Client, "OTBookingStatus&From=10/03/2026&To=11/03/2026&Theatre=TH2&Checked=0")
        ' Remarks are HTML-encoded, so <, & and > arrive as entities.
        Assert.Contains(">Late case, Hb &lt; 10 &amp; K &gt; 5<", One)
        Assert.DoesNotContain("Theatre A", One)
        ' With Checked=0, the crew sections are left out.
        Assert.DoesNotContain("Surgeon(s)", One)
        ' A range with no bookings yields the no-data message instead of an empty body.
        Assert.Contains("No Booking Status Report !", Ask(Client, "OTBookingStatus&From=01/01/2026&To=02/01/2026&Theatre=&Checked=1"))
    End Sub

    <Fact>
    Public Sub ApprovalCountCountsTheBookingsWaitingForApproval()
        ' The count is shown in bold inside parentheses after a non-breaking space. The test data
        ' holds three bookings with approval status P.
        Assert.Equal("&nbsp;(<b>3</b>)", Ask(NewSession(), "ApprovalCount"))
    End Sub

    ' Each check: the parts of the clashing booking that it lists, or nothing.
    <Theory>
    <InlineData("TH_GetDocAvailability&DoCode=D1&TbSlNo=1", "Dr Alan Smith</span> has Booked on|PT2,   Mrs.Jane Roe, |F/ 38Y 0M 10D|Hernia Repair - General Surgery|10/03/2026 10:00 AM|10/03/2026 11:30 AM|add this doctor")>
    <InlineData("TH_GetAnaesAvailability&DoCode=D3&TbSlNo=2", "Dr Albert Cole</span>|PT1,   Mr.John Doe, |10/03/2026 09:00 AM|add this anaesthesiologist")>
    <InlineData("TH_GetScrubNursesAvailability&NrSlNo=1&TbSlNo=2", "Nancy Drew</span>|PT1|>Scrub Nurse</span>|add this scrub nurse")>
    <InlineData("TH_GetCirculatoryNursesAvailability&NrSlNo=2&TbSlNo=2", "Nora Jones</span>|PT1|>Circulatory Nurse</span>|add this Circulatory Nurse")>
    <InlineData("TH_GetEquipmentAvailability&EqCode=E1&TbSlNo=2", "C-Arm Unit</span>|PT1|add this Equipment")>
    <InlineData("TH_GetDocAvailability&DoCode=D2&TbSlNo=1", "")>
    <InlineData("TH_GetDocAvailability&DoCode=D2&TbSlNo=3", "")>
    Public Sub AvailabilityCheckListsClashingBookings(ByVal Query As String, ByVal Expected As String)
        ' Each check asks whether a resource of booking TbSlNo is also on an overlapping booking,
        ' and lists that booking's patient, surgery and times.
        Dim Body = Ask(NewSession(), Query)
        ' An empty expectation requires an empty body, meaning no clash was found.
        If Expected = "" Then Assert.Equal("", Body) Else InOrder(Body, Expected.Split("|"c))
    End Sub

    <Fact>
    Public Sub AvailabilityChecksWriteNothingWhenSwitchedOff()
        ' This switches every availability check off in the shared database. The assembly
        ' attribute disables parallel tests, so no other test runs while this state holds.
        RunSql("UPDATE resource_availability SET surgeonavail = 'N', anaesavail = 'N', scrubnurseavail = 'N', cirnurseavail = 'N', equipavail = 'N'")
        Try
            Dim Client = NewSession()
            For Each Query In {"TH_GetDocAvailability&DoCode=D1&TbSlNo=1", "TH_GetAnaesAvailability&DoCode=D3&TbSlNo=2", "TH_GetScrubNursesAvailability&NrSlNo=1&TbSlNo=2",
                               "TH_GetCirculatoryNursesAvailability&NrSlNo=2&TbSlNo=2", "TH_GetEquipmentAvailability&EqCode=E1&TbSlNo=2"}
                ' With the switches off, each check must write nothing, even for a resource that
                ' has a clash.
                Assert.Equal("", Ask(Client, Query))
            Next
        Finally
            ' Finally restores the switches even when an assertion fails, so later tests run with
            ' the checks on.
            RunSql("UPDATE resource_availability SET surgeonavail = 'Y', anaesavail = 'Y', scrubnurseavail = 'Y', cirnurseavail = 'Y', equipavail = 'Y'")
        End Try
    End Sub
End Class
