' Calls the running service by SOAP 1.1, after writing the rows each test needs into the CSS database.
Public Class CSSWebEcomTests
    Const Service = "http://127.0.0.1:8080/CSSWebEcom.asmx"
    ''' <summary>
    ''' Resolved from the test output folder, four levels up, to data/CSS.db. The tests write rows
    ''' straight into this SQLite file.
    ''' </summary>
    Shared ReadOnly Database As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../data/CSS.db"))
    Shared ReadOnly Http As New HttpClient
    ''' <summary>
    ''' Seeded from the clock in units of 10 ms and kept below 9,000,000,000, so successive runs
    ''' start from new numbers. Every increment still fits in the ten digits that NewRequestNumber
    ''' pads to.
    ''' </summary>
    Shared LastRequestNumber As Long = DateTime.UtcNow.Ticks \ 100000 Mod 9000000000L

    ' The front end's encoding of a request key: seed digits, filler digits and two-digit codes, in raised groups of three.
    Shared Function Key(plain As String) As String
        ' For example, "AB" gives the digits 310203 + 000 65 + 0 66 = 31020300065066. The groups
        ' 310, 203, 000 and 650 are raised to 311, 204, 001 and 651, and the trailing 66 is kept,
        ' giving 31120400165166.
        Const Seed = "310203"
        Dim digits = Seed
        For i = 0 To plain.Length - 1
            ' The number of zeros cycles through the seed digits 3, 1, 0, 2, 0, 3, and each
            ' character is written as its two-digit code point.
            digits &= New String("0"c, Val(Seed(i Mod 6))) & Format(AscW(plain(i)), "00")
        Next
        Dim encoded = ""
        ' Only complete groups of three are raised. The last one or two digits are appended
        ' unchanged.
        While digits.Length > 2
            encoded &= Format(CInt(Left(digits, 3)) + 1, "000")
            digits = Mid(digits, 4)
        End While
        Return encoded & digits
    End Function

    Shared Function NewRequestNumber() As String
        ' Interlocked keeps the numbers distinct when tests run in parallel. The ten-digit number
        ' is followed by EMPIRE to form the plain text of a key.
        Return Format(Interlocked.Increment(LastRequestNumber), "0000000000")
    End Function

    Shared Sub Sql(text As String, ParamArray values() As Object)
        ' Each call opens its own connection, so every statement is committed as soon as it runs.
        Using db As New SqliteConnection("Data Source=" & Database), command = db.CreateCommand()
            db.Open()
            command.CommandText = text
            For i = 0 To values.Length - 1
                ' Values bind positionally to @p0, @p1 and so on; DBNull.Value is stored as NULL.
                command.Parameters.AddWithValue("@p" & i, values(i))
            Next
            command.ExecuteNonQuery()
        End Using
    End Sub

    Shared Sub Insert(table As String, ParamArray rows()() As Object)
        For Each row In rows
            ' No column list is given, so each row must supply every column of the table, in the
            ' table's column order.
            Sql("INSERT INTO " & table & " VALUES (" & String.Join(", ", row.Select(Function(v, i) "@p" & i)) & ")", row)
        Next
    End Sub

    ' Each row of the returned DataTable, its values joined by "|"; a datetime as its local hour and minute.
    Shared Function CallService(method As String, ParamArray fields() As String) As String()
        Dim body = New XElement(XName.Get(method, "http://localhost/"),
            Enumerable.Range(0, fields.Length \ 2).Select(Function(i) New XElement(XName.Get(fields(2 * i), "http://localhost/"), fields(2 * i + 1))))
        Dim soap = XNamespace.Get("http://schemas.xmlsoap.org/soap/envelope/")
        Dim request As New HttpRequestMessage(HttpMethod.Post, Service) With {
            .Content = New StringContent(New XElement(soap + "Envelope", New XElement(soap + "Body", body)).ToString(), Text.Encoding.UTF8, "text/xml")}
        request.Headers.Add("SOAPAction", """http://localhost/" & method & """")
        ' The request is sent synchronously and its body is awaited with Result, so each call
        ' blocks until the service replies.
        Dim response = XDocument.Parse(Http.Send(request).Content.ReadAsStringAsync().Result)
        Return response.Descendants("DocumentElement").Elements().Select(
            Function(row) String.Join("|", row.Elements().Select(Function(e) If(e.Name = "datetime", DateTime.Parse(e.Value).ToString("HH:mm"), e.Value)))).ToArray()
    End Function

    Shared Function ContactInfo(database As String, requestKey As String) As String()
        Return CallService("subContactInfo", "strServer", "SQLEXPRESS", "strDatabase", database, "strRequestKey", requestKey, "strLoginUsername", "clerk")
    End Function

    Shared Function FacilityInfoDdl(database As String, requestKey As String, department As String, userGroup As String, userLotNo As String) As String()
        Return CallService("subFacilityInfoDdl", "strServer", "SQLEXPRESS", "strDatabase", database, "strRequestKey", requestKey, "strLoginUsername", "clerk",
                           "strDepartmentCode", department, "strLoginUserGroup", userGroup, "strUserLotNo", userLotNo)
    End Function

    Shared Function FacilityInfoTable(database As String, requestKey As String, department As String, lotNo As String, itemName As String) As String()
        Return CallService("subFacilityInfoTable", "strServer", "SQLEXPRESS", "strDatabase", database, "strRequestKey", requestKey,
                           "strDepartmentCode", department, "strSelectedLotNo", lotNo, "strSelectedItemName", itemName)
    End Function

    <Fact>
    Sub ContactInfoListsEachItemGroupInOrder()
        Sql("DELETE FROM itemdir")
        Insert("itemdir", {"SALUTE", "Mr"}, {"SALUTE", "Dr"}, {"SEX", "Male"}, {"RELIGION", DBNull.Value}, {"ADDRESSTYPE", "Home"})
        ' Only SALUTE, SEX, RELIGION and ADDRESSTYPE are seeded. The test expects every group in a
        ' fixed order, empty groups as an empty value, the NULL religion as empty, and Dr sorted
        ' before Mr.
        Assert.Equal({"SALUTE|Dr", "SALUTE|Mr", "ETHNIC|", "SEX|Male", "INDUSTRY|", "RELIGION|", "DESIGNATION|", "NATIONALITY|", "MARITAL|", "TELEPHONETYPE|", "ADDRESSTYPE|Home"},
                     ContactInfo("CSS", Key(NewRequestNumber() & "EMPIRE")))
    End Sub

    <Fact>
    Sub FacilityInfoDdlListsItemsLotsAndCalendar()
        Sql("DELETE FROM redecfacilityunit WHERE deptcode=@p0", "DDL")
        Sql("DELETE FROM redpmbillagrm WHERE deptcode=@p0", "DDL")
        Sql("DELETE FROM redpmdeptcode WHERE deptcode=@p0", "DDL")
        ' The last two columns, left NULL here, are the open and close times that
        ' FacilityInfoTable reports.
        Insert("redecfacilityunit", {"DDL", "Hall", "H1", 30, DBNull.Value, DBNull.Value}, {"DDL", "Court", "C1", 30, DBNull.Value, DBNull.Value})
        ' The OTHER row checks that lots from another department are left out.
        Insert("redpmbillagrm", {"DDL", "L2", "I2", 2}, {"DDL", "L1", "I1", 2}, {"DDL", "L3", "I3", 1}, {"OTHER", "L4", "I4", 2})
        Insert("redpmdeptcode", {"DDL", "WEEK"})
        Assert.Equal({"ddlItemName|Court|2", "ddlItemName|Hall|2", "ddlDataLotNo|L2|1", "subCalendar|WEEK|0"},
                     FacilityInfoDdl("CSS", Key(NewRequestNumber() & "EMPIRE"), "DDL", "0", "L2"))
        ' User group 0 expects only the lot passed in (L2). Group 1 expects every lot of the
        ' department plus a blank entry.
        Assert.Equal({"ddlItemName|Court|2", "ddlItemName|Hall|2", "ddlDataLotNo|L1|3", "ddlDataLotNo|L2|3", "ddlDataLotNo| |0", "subCalendar|WEEK|0"},
                     FacilityInfoDdl("CSS", Key(NewRequestNumber() & "EMPIRE"), "DDL", "1", "L2"))
    End Sub

    <Fact>
    Sub FacilityInfoTableGivesLotAndFacilityUnit()
        Sql("DELETE FROM redecfacilityunit WHERE deptcode=@p0", "TBL")
        Sql("DELETE FROM redpmbillagrm WHERE deptcode=@p0", "TBL")
        Insert("redecfacilityunit", {"TBL", "Pool", "P1", 14, "2026-01-05 08:00:00", "2026-01-05 22:30:00"}, {"TBL", "Gym", "G1", 7, DBNull.Value, DBNull.Value})
        Insert("redpmbillagrm", {"TBL", "T1", "I9", 2}, {"TBL", "T2", "I8", 1})
        ' Only the row for lot T1 and item Pool is expected. Its times come back formatted as hour
        ' and minute.
        Assert.Equal({"subLotNo|I9|", "subFacilityUnit|14|calendarlength", "subFacilityUnit|P1|itemid", "subFacilityUnit||08:00|timeopen", "subFacilityUnit||22:30|timeclose"},
                     FacilityInfoTable("CSS", Key(NewRequestNumber() & "EMPIRE"), "TBL", "T1", "Pool"))
    End Sub

    ' The checks that every method makes before it reads anything.
    <Fact>
    Sub EveryMethodChecksDatabaseAndRequestKey()
        Dim methods As Func(Of String, String, String())() = {
            Function(database, requestKey) ContactInfo(database, requestKey),
            Function(database, requestKey) FacilityInfoDdl(database, requestKey, "DDL", "0", ""),
            Function(database, requestKey) FacilityInfoTable(database, requestKey, "TBL", "", "")}
        For Each method In methods
            ' The three failures are an unknown database, a key whose plain text does not end in
            ' EMPIRE, and a key with spaces inserted. The last is echoed back unchanged in the
            ' error.
            Assert.Equal({"Connection error : SQLEXPRESS/nosuch"}, method("nosuch", Key(NewRequestNumber() & "EMPIRE")))
            Assert.Equal({"No Empire"}, method("CSS", Key(NewRequestNumber() & "EMPIRX")))
            Dim broken = Key(NewRequestNumber() & "EMPIRE").Insert(3, "   ")
            Assert.Equal({"Encryption error : " & broken}, method("CSS", broken))

            ' A new request number is registered once, and lets go of those registered over a day ago.
            Dim old = NewRequestNumber()
            Sql("INSERT INTO apprequestregister VALUES (@p0, julianday('now', '-2 days'), 0)", old)
            Dim requestKey = Key(NewRequestNumber() & "EMPIRE")
            ' The first call registers the number and the second is refused. The old number,
            ' registered two days ago, is accepted again.
            Assert.NotEqual({"Request number exist"}, method("CSS", requestKey))
            Assert.Equal({"Request number exist"}, method("CSS", requestKey))
            Assert.NotEqual({"Request number exist"}, method("CSS", Key(old & "EMPIRE")))
        Next
    End Sub
End Class
