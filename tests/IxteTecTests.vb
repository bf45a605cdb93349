Imports System.IO
Imports IxteTec
Imports Xunit

''' <summary>The library's calls against the web services stand-in (bash stubs/start).</summary>
Public Class IxteTecTests
    ''' <summary>
    ''' Joins the first column of every row with commas, so two rows "SN1" and "SN2" give "SN1,SN2"
    ''' and an empty table gives "". It takes Object because the library calls are not all typed as
    ''' DataTable. A result of Nothing fails on the Rows access, so a test that expects Nothing must
    ''' check it with Assert.Null instead.
    ''' </summary>
    Private Shared Function Rows(table As Object) As String
        Return String.Join(",", CType(table, DataTable).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()))
    End Function

    ''' <summary>
    ''' A missing log file gives an empty array. A test can then take the count before a failing
    ''' call and read the entry that call appends at that index, which is 0 on a first run.
    ''' </summary>
    Private Shared Function ErrorLogLines() As String()
        Dim file = Path.Combine(Environment.CurrentDirectory, "ErrorLog.txt")
        Return If(IO.File.Exists(file), IO.File.ReadAllLines(file), {})
    End Function

    ''' <summary>
    ''' GetCompanyInfo and GetNewActivationCode are expected to give the company id passed, 101,
    ''' while the other three give the values of the replies written here.
    ''' </summary>
    <Fact>
    Public Sub CrmLookupsReturnTheReplyRowsAndNothingForAnEmptyReply()
        Dim mcms As New MCMS
        Stubs.Reply("jalberiows/api/crm/GetAllCustomerInfo", "[{""Name"":""all""}]")
        Stubs.Reply("jalberiows/api/crm/ActivationCode", "[{""Code"":""current""}]")
        Stubs.Reply("jalberiows/api/crm/DeviceList", "[{""Serial"":""SN1""},{""Serial"":""SN2""}]")
        Assert.Equal("101", Rows(mcms.GetCompanyInfo(101, "440000")))
        Assert.Equal("101", Rows(mcms.GetNewActivationCode(101, "440000")))
        Assert.Equal("all", Rows(mcms.GetAllCompanyInfo(101, "440000")))
        Assert.Equal("current", Rows(mcms.GetActivationCode(101, "440000", "localhost")))
        Assert.Equal("SN1,SN2", Rows(mcms.GetDeviceList(101, "440000")))
        ' The same path now answers with an empty JSON array, and GetDeviceList gives Nothing for
        ' it rather than an empty table.
        Stubs.Reply("jalberiows/api/crm/DeviceList", "[]")
        Assert.Null(mcms.GetDeviceList(101, "440000"))
    End Sub

    <Fact>
    Public Sub PostDateUpgradedSendsTheDateInTheQuery()
        ' posted.txt keeps growing across tests and runs, so a fresh stamp makes sure Contains
        ' matches only this test's post.
        Dim stamp = Guid.NewGuid().ToString("N")
        Assert.True(New MCMS().PostDateUpgraded(101, "440000", stamp))
        ' The field id and value are sent in the query string of the POST.
        Assert.Contains("/jalberiows/api/crm/?companyid=101&npsnumber=440000&fieldid=32&fieldvalue=" & stamp, Stubs.Posted())
    End Sub

    <Fact>
    Public Sub CloudReadsCallTheirTasks()
        Dim cloud As New JalberioCloud
        ' Each key is both the iclock task in the reply path and the value that reply carries. A
        ' read therefore returns its own key only if it requests its own task, for example
        ' DatabaseName must request GetDatabaseName.
        Dim reads As New Dictionary(Of String, Func(Of Object)) From {
            {"GetExecutionLogSize", Function() cloud.GetExecutionLogSize(7, "440000", "MWFMData")},
            {"GetOffLineClocks", Function() cloud.GetOffLineClocks(7, "440000", "MWFMData", "localhost")},
            {"GetCompaniesWithOfflineClocks", Function() cloud.GetCompaniesWithOfflineClocks(7, "440000", "MWFMData")},
            {"GetPushCompaniesWithWebAPI", Function() cloud.GetPushCompaniesWithWebAPI(7, "440000", "MWFMData")},
            {"GetDatabaseName", Function() cloud.DatabaseName(7, "440000", "MWFMData")},
            {"GetDeviceList", Function() cloud.DeviceList(7, "440000", "MWFMData")},
            {"GetCompanyUsers", Function() cloud.CompanyUsers(7, "440000", "MWFMData")},
            {"GetAttendanceLog", Function() cloud.AttendanceLog(7, "440000", "MWFMData")},
            {"GetPendingAttLog", Function() cloud.GetPendingAttLog(7, "440000", "MWFMData")},
            {"GetExecutionLog", Function() cloud.ExecutionLog(7, "440000", "MWFMData")},
            {"GetCommandList", Function() cloud.CommandList(7, "440000", "MWFMData")},
            {"GetSetOptionsList", Function() cloud.SetOptionsList(7, "440000", "MWFMData")},
            {"GetCommandDataList", Function() cloud.CommandDataList(7, "440000", "MWFMData")},
            {"GetLookupValues", Function() cloud.LookupValues(7, "440000", "MWFMData")}}
        For Each read In reads
            ' The reply is written just before its read, so no two reads share a reply file.
            Stubs.Reply("jalberiows/api/iclock/" & read.Key, "[{""Task"":""" & read.Key & """}]")
            Assert.Equal(read.Key, Rows(read.Value.Invoke()))
        Next
        ' An alternate host is used by every read, this one too.
        Assert.Null(cloud.GetExecutionLogSize(7, "440000", "MWFMData", "nohost.invalid"))
    End Sub

    <Fact>
    Public Sub CloudTablePostsSendJsonAndLogTheirFailures()
        ' A one-column table with a unique id, so the posted body can be told apart from earlier
        ' posts.
        Dim users As New DataTable
        users.Columns.Add("UserID")
        users.Rows.Add(Guid.NewGuid().ToString("N"))
        Dim cloud As New JalberioCloud
        Assert.True(cloud.PostNewUsers(7, "440000", "MWFMData", users))
        Dim posted = Stubs.Posted()
        Assert.Contains("/jalberiows/api/iclock/PostNewUsers?companyid=7&npsnumber=440000&mxdbname=MWFMData" & vbLf & "[", posted)
        ' The id appears as a JSON property with a space after the colon.
        Assert.Contains("""UserID"": """ & users.Rows(0)(0).ToString & """", posted)
        ' The count taken before the failing post gives the index of the first line that post
        ' appends.
        Dim logged = ErrorLogLines().Length
        ' Names under the reserved .invalid domain never resolve, so this post fails and the
        ' method returns False.
        Assert.False(cloud.PostNewDevices(7, "440000", "MWFMData", users, "nohost.invalid"))
        ' The entry names PostData, not PostNewDevices.
        Assert.StartsWith("Method Name: PostData - ", ErrorLogLines()(logged))
    End Sub

    <Fact>
    Public Sub ClockCommandTravelsInTheQuery()
        Dim serial = Guid.NewGuid().ToString("N")
        Assert.True(New JalberioCloud().PostiClockCmd(7, "440000", "MWFMData", "PostCommand", serial, "REBOOT", "localhost"))
        ' The command is sent in the query as param, not in the body.
        Assert.Contains("http://localhost/jalberiows/api/iclock/PostCommand?companyid=7&npsnumber=440000&mxdbname=MWFMData&serialno=" & serial & "&param=REBOOT", Stubs.Posted())
        ' An option setting's & and = stay inside the param value.
        Assert.True(New JalberioCloud().PostiClockCmd(7, "440000", "MWFMData", "PostCommand", serial, "Delay=30&ServerPort=8081", "localhost"))
        ' The trailing line feed makes sure the encoded value is the end of the URL, so neither &
        ' nor = splits it into more query fields.
        Assert.Contains("&serialno=" & serial & "&param=Delay%3D30%26ServerPort%3D8081" & vbLf, Stubs.Posted())
    End Sub

    <Fact>
    Public Sub TimesheetReadsClockUsersAndPostsClockData()
        Dim data As New MWFMData
        Stubs.Reply("jalberiows/api/timesheet/GetTCUsers", "[{""BadgeID"":""B7""}]")
        ' This host is given with its scheme.
        Assert.Equal("B7", Rows(data.TSH_GetClockUsers(7, "440000", "MWFMData", "http://localhost")))
        ' A table with one column and no rows is still posted.
        Dim punches As New DataTable
        punches.Columns.Add("BadgeID")
        ' The result is the string "True" or "False", not a Boolean. Here the host is given bare,
        ' without a scheme.
        Assert.Equal("True", data.TSH_PostClockData(7, "440000", "MWFMData", punches, "api-host.example"))
        ' The unresolvable host makes the same post give "False".
        Assert.Equal("False", data.TSH_PostClockData(7, "440000", "MWFMData", punches, "nohost.invalid"))
    End Sub

    <Fact>
    Public Sub BarcodeLookupsAndTransactions()
        Dim data As New MWFMData
        Stubs.Reply("jalberiows/api/inventory/ItemInfo", "[{""Item"":""I1""}]")
        Stubs.Reply("jalberiows/api/inventory/RecPickInfo", "[{""Pick"":""P1""}]")
        Stubs.Reply("jalberiows/api/inventory/ValidateItem", "[{""Valid"":""V1""}]")
        Assert.Equal("I1", Rows(data.BCA_GetInventoryItemInfo(7, "440000", "MWFMData", "api-host.example", "ITEM1")))
        Assert.Equal("P1", Rows(data.BCA_GetRecPickInfo(7, "440000", "MWFMData", "http://localhost", "B7", "I")))
        ' All six lookups are expected to give the ValidateItem reply "V1", so each of them must
        ' request that same inventory path.
        For Each lookup In {data.BCA_GetDefaultInvLocation(7, "440000", "MWFMData", "api-host.example"),
                            data.BCA_GetListOfAssetLocations(7, "440000", "MWFMData", "api-host.example"),
                            data.BCA_GetListOfAssetUsers(7, "440000", "MWFMData", "api-host.example"),
                            data.BCA_GetListOfAssetConditions(7, "440000", "MWFMData", "api-host.example"),
                            data.BCA_ValidateBarcodeNo(7, "440000", "MWFMData", "api-host.example", "123"),
                            data.BCA_ValidateAssetNo(7, "440000", "MWFMData", "api-host.example", "A9")}
            Assert.Equal("V1", Rows(lookup))
        Next
        Dim transactions As New DataTable
        transactions.Columns.Add("Barcode")
        Assert.Equal("True", data.BCA_PostBarcodeAppTransactions(7, "440000", "MWFMData", transactions, "http://localhost"))
        ' The transactions go to PostBarcodeTrans, with the company, number and database in the
        ' query.
        Assert.Contains("http://localhost/jalberiows/api/inventory/PostBarcodeTrans?companyid=7&npsnumber=440000&mxdbname=MWFMData", Stubs.Posted())
    End Sub

    <Fact>
    Public Sub PunchOutReadsTheCompanysCxmlData()
        ' The company id ends the reply path itself rather than coming from a query value.
        Stubs.Reply("jalberiows/api/cxml/9876", "[{""Url"":""https://punchout.example/cart""}]")
        Assert.Equal("https://punchout.example/cart", Rows(New PunchOut().GetcXMLData(9876, "440000", "MWFMData", "buyer@example.org")))
        ' A plus in the email reaches the service as a plus, not as a space.
        Dim stamp = Guid.NewGuid().ToString("N")
        ' The reply file exists, so a result comes back. The check that matters is on the
        ' requested URL below.
        Assert.NotNull(New PunchOut().GetcXMLData(9876, "440000", "MWFMData", "buyer+" & stamp & "@example.org"))
        ' requested.txt logs URLs as sent. The line feed shows that useremail is the last query
        ' field, with + encoded as %2B and @ as %40.
        Assert.Contains("&useremail=buyer%2B" & stamp & "%40example.org" & vbLf, Stubs.Requested())
    End Sub

    <Fact>
    Public Sub SqlScriptsComeByProduct()
        ' Products 0 to 6 each get a plain-text reply that names its own number.
        For product = 0 To 6
            Stubs.Reply("jalberiows/api/sqlscript/" & product, "SELECT " & product)
        Next
        Dim scripts As New SQLScript
        ' The expected list pairs each method, in this order, with product numbers 0 to 6.
        Assert.Equal({"SELECT 0", "SELECT 1", "SELECT 2", "SELECT 3", "SELECT 4", "SELECT 5", "SELECT 6"},
                     {scripts.GetScriptToCreateMWFMData(1), scripts.GetScriptToUpgradeMWFMData(1), scripts.GetScriptToUpgradeMWFMSys(1),
                      scripts.GetScriptToCreateMWFMSysdb(1), scripts.GetScriptToCreateAttachmentdb(1),
                      scripts.GetScriptToCreateSampleMWFMData(1), scripts.GetScriptToCreateSampleMWFMAttachment(1)})
    End Sub

    <Fact>
    Public Sub AddressIsTheFirstNameOfTheXmlReply()
        ' The two decimals appear in the path in argument order, joined by a comma. The reply
        ' holds a second Name nested in Point, and the expected address is the first Name in
        ' document order.
        Stubs.Reply("REST/v1/Locations/12.5,45.25", "<Response><ResourceSets><ResourceSet><Resources><Location><Name>1 Main St, Springfield</Name><Point><Name>second</Name></Point></Location></Resources></ResourceSet></ResourceSets></Response>")
        Assert.Equal("1 Main St, Springfield", New GeoLocationDAL().GetData(12.5D, 45.25D))
    End Sub

    <Fact>
    Public Sub ErrorLogRecordsTheFailingMethod()
        Dim logged = ErrorLogLines().Length
        ' The unreachable host makes the read fail. Instead of throwing, it logs the failure and
        ' returns Nothing.
        Assert.Null(New PunchOut().GetcXMLData(9876, "440000", "MWFMData", "buyer@example.org", "nohost.invalid"))
        Assert.StartsWith("Method Name: GetcXMLData - Date/Time:", ErrorLogLines()(logged))
    End Sub
End Class
