Imports System.Web.Services
Imports System.ComponentModel
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient
Imports System.Math
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.HttpRequest
Imports System.Text.RegularExpressions
Imports System.Convert
Imports System.Security
Imports System.Security.Cryptography
Imports System.IO


<System.Web.Services.WebService(Namespace:="http://localhost/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Public Class CSSWebEcom
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Instance-level working fields shared by the web methods below; each method assigns the
    ''' connection, command, adapter, dataset, table and row it uses before reading them, so nothing
    ''' carries over from an earlier call.
    ''' </summary>
    Dim cnConnection1 As SqlConnection
    Dim cnConnection2 As SqlConnection
    Dim cmSqlCommand As SqlCommand
    Dim cmSqlDataAdapter As SqlDataAdapter
    Dim dsDataset As DataSet
    Dim dtDatatable As DataTable
    Dim drDatarow As DataRow
    Dim intIndex As Integer
    Dim objObject As Object
    Dim encryptData As String
    ''' <summary>
    ''' Each web method declares its own local strSqlCmd and apprequestregister, which hide these
    ''' two fields inside those methods.
    ''' </summary>
    Dim apprequestregister As String
    Dim strSqlCmd As String
    Dim dtConnectionParameter As DataTable

    ''' <summary>
    ''' Returns every lookup list the contact screen needs as one two-column table, after the shared
    ''' gate also used by the other web methods: resolve the SQL host, open the connection, decrypt
    ''' and check the request key, and record its register number so the same key cannot be used
    ''' twice within the retention window. Any failure in the gate returns a one-row table named
    ''' "errortable" instead of "Table", so callers can tell the two results apart by table name.
    ''' </summary>
    <WebMethod()> _
   Public Function subContactInfo(ByVal strServer As String, ByVal strDatabase As String, ByVal strRequestKey As String, ByVal strLoginUsername As String) As DataTable
        GC.Collect()
        GC.WaitForPendingFinalizers()

        Dim strXmlFilePath As String
        Dim strSqlCmd As String
        Dim apprequestregister As String
        Dim aFile As FileStream
        Dim sr As StreamReader
        Dim strServerName As String

        strServerName = ""

        ' The pm folder takes priority; the css path is tried only when the pm file is absent, and
        ' if neither exists the host falls back to "(local)" below.
        strXmlFilePath = "C:\Web Server\pm\CSSWebService1.xml"
        If Not File.Exists(strXmlFilePath) Then
            strXmlFilePath = "C:\Web Server\css\CSSWebService1.xml"
        End If

        If File.Exists(strXmlFilePath) Then
            aFile = New FileStream(strXmlFilePath, FileMode.Open, FileAccess.Read)
            sr = New StreamReader(aFile)
            dsDataset = New DataSet

            dsDataset.ReadXml(sr)
            aFile.Close()

            ' Only the first row of the first table is read, so the file must hold at least one
            ' row with a ServerName column whenever it exists.
            drDatarow = dsDataset.Tables(0).Rows(0)
            strServerName = Trim(drDatarow.Item("ServerName").ToString())
        End If

        If strServerName = "" Then 'default setup
            strServerName = "(local)"
        End If

        ' The error table and its single row are built up front so that each failure branch below
        ' only has to fill in errormessage and return it.
        dtDatatable = New DataTable
        dtDatatable.TableName = "errortable"
        dtDatatable.Columns.Add(New DataColumn("errormessage", GetType(String)))
        drDatarow = dtDatatable.NewRow()

        ' Open failures are caught and reported as a row naming the requested instance and
        ' database instead of being thrown to the SOAP caller.
        cnConnection1 = New SqlConnection(subConnectionString(strServerName, strServer, strDatabase))
        Try
            cnConnection1.Open()
        Catch ex As Exception
            drDatarow.Item("errormessage") = "Connection error : " + strServer + "/" + strDatabase
            dtDatatable.Rows.Add(drDatarow)

            Return dtDatatable
        End Try

        ' Any exception from subDecrypt lands here; strRequestKey still holds the caller's
        ' original value because the assignment never completed, so the message echoes the
        ' encrypted key.
        Try
            strRequestKey = subDecrypt(strRequestKey)
        Catch ex As Exception
            drDatarow.Item("errormessage") = "Encryption error : " + strRequestKey
            dtDatatable.Rows.Add(drDatarow)

            cnConnection1.Close()
            Return dtDatatable
        End Try

        ' The decrypted key must be ten characters followed by exactly "EMPIRE", e.g.
        ' "1234567890EMPIRE"; subDecrypt returns "" for input it rejects, and that also fails here
        ' as "No Empire".
        If Mid(strRequestKey, 11) <> "EMPIRE" Then
            drDatarow.Item("errormessage") = "No Empire"
            dtDatatable.Rows.Add(drDatarow)

            cnConnection1.Close()
            Return dtDatatable
        End If

        ' The first ten characters act as a one-time request number, e.g. "1234567890" from the
        ' example above.
        apprequestregister = Left(strRequestKey, 10)

        cmSqlCommand = New SqlCommand("SELECT COUNT(*) FROM apprequestregister WHERE registerno=@registerno", cnConnection1)
        cmSqlCommand.Parameters.AddWithValue("@registerno", apprequestregister)
        ' A register number already on file means the key was replayed, so the request is refused
        ' before any data is read.
        If cmSqlCommand.ExecuteScalar > 0 Then
            drDatarow.Item("errormessage") = "Request number exist"
            dtDatatable.Rows.Add(drDatarow)

            cnConnection1.Close()
            Return dtDatatable
        Else

            ' Rows registered more than one day ago are purged before the new number is inserted,
            ' so the table only holds about one day of request numbers and a key becomes usable
            ' again once its row is purged.
            cmSqlCommand = New SqlCommand("DELETE FROM apprequestregister WHERE dateregister < GETDATE()-1", cnConnection1)
            cmSqlCommand.ExecuteNonQuery()

            cmSqlCommand = New SqlCommand("INSERT INTO apprequestregister VALUES (@registerno, GETDATE(), 0)", cnConnection1)
            cmSqlCommand.Parameters.AddWithValue("@registerno", apprequestregister)
            cmSqlCommand.ExecuteNonQuery()
        End If

        strSqlCmd = ""
        ' Result table: itemgroup names the lookup list and itemdscp holds one entry, so all lists
        ' travel together and the client filters by itemgroup.
        Dim dtTable1 As DataTable
        dtTable1 = New DataTable
        dtTable1.TableName = "Table"
        dtTable1.Columns.Add(New DataColumn("itemgroup", GetType(String)))
        dtTable1.Columns.Add(New DataColumn("itemdscp", GetType(String)))

        ' Each lookup group below is read from itemdir in alphabetical order and appended with the
        ' same three-way rule.
        strSqlCmd = "SELECT itemdscp FROM itemdir WHERE itemgroup='SALUTE' ORDER BY itemdscp"

        cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
        dsDataset = New DataSet
        cmSqlDataAdapter.Fill(dsDataset)
        dtDatatable = dsDataset.Tables(0)

        ' An empty result, or a NULL first row, still yields one row with a blank itemdscp, so
        ' every group always appears at least once in the output.
        If dtDatatable.Rows.Count = 0 Then
            dtTable1.Rows.Add("SALUTE", "")
        ElseIf IsDBNull(dtDatatable.Rows(0).Item("itemdscp")) Then
            dtTable1.Rows.Add("SALUTE", "")
        Else
            ' Only the first row is checked for NULL; a NULL in a later row becomes "" because
            ' Convert.ToString turns DBNull into an empty string.
            For intIndex = 0 To dtDatatable.Rows.Count - 1 Step 1
                dtTable1.Rows.Add("SALUTE", Convert.ToString(dtDatatable.Rows(intIndex).Item("itemdscp")))
            Next
        End If


        ' Same pattern as SALUTE, for the ETHNIC group.
        strSqlCmd = "SELECT itemdscp FROM itemdir WHERE itemgroup='ETHNIC' ORDER BY itemdscp"

        cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
        dsDataset = New DataSet
        cmSqlDataAdapter.Fill(dsDataset)
        dtDatatable = dsDataset.Tables(0)

        If dtDatatable.Rows.Count = 0 Then
            dtTable1.Rows.Add("ETHNIC", "")
        ElseIf IsDBNull(dtDatatable.Rows(0).Item("itemdscp")) Then
            dtTable1.Rows.Add("ETHNIC", "")
        Else
            For intIndex = 0 To dtDatatable.Rows.Count - 1 Step 1
                dtTable1.Rows.Add("ETHNIC", Convert.ToString(dtDatatable.Rows(intIndex).Item("itemdscp")))
            Next
        End If

        ' Same pattern, for SEX.
        strSqlCmd = "SELECT itemdscp FROM itemdir WHERE itemgroup='SEX' ORDER BY itemdscp"

        cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
        dsDataset = New DataSet
        cmSqlDataAdapter.Fill(dsDataset)
        dtDatatable = dsDataset.Tables(0)

        If dtDatatable.Rows.Count = 0 Then
            dtTable1.Rows.Add("SEX", "")
        ElseIf IsDBNull(dtDatatable.Rows(0).Item("itemdscp")) Then
            dtTable1.Rows.Add("SEX", "")
        Else
            For intIndex = 0 To dtDatatable.Rows.Count - 1 Step 1
                dtTable1.Rows.Add("SEX", Convert.ToString(dtDatatable.Rows(intIndex).Item("itemdscp")))
            Next
        End If

        ' Same pattern, for INDUSTRY.
        strSqlCmd = "SELECT itemdscp FROM itemdir WHERE itemgroup='INDUSTRY' ORDER BY itemdscp"

        cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
        dsDataset = New DataSet
        cmSqlDataAdapter.Fill(dsDataset)
        dtDatatable = dsDataset.Tables(0)

        If dtDatatable.Rows.Count = 0 Then
            dtTable1.Rows.Add("INDUSTRY", "")
        ElseIf IsDBNull(dtDatatable.Rows(0).Item("itemdscp")) Then
            dtTable1.Rows.Add("INDUSTRY", "")
        Else
            For intIndex = 0 To dtDatatable.Rows.Count - 1 Step 1
                dtTable1.Rows.Add("INDUSTRY", Convert.ToString(dtDatatable.Rows(intIndex).Item("itemdscp")))
            Next
        End If

        ' Same pattern, for RELIGION.
        strSqlCmd = "SELECT itemdscp FROM itemdir WHERE itemgroup='RELIGION' ORDER BY itemdscp"

        cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
        dsDataset = New DataSet
        cmSqlDataAdapter.Fill(dsDataset)
        dtDatatable = dsDataset.Tables(0)

        If dtDatatable.Rows.Count = 0 Then
            dtTable1.Rows.Add("RELIGION", "")
        ElseIf IsDBNull(dtDatatable.Rows(0).Item("itemdscp")) Then
            dtTable1.Rows.Add("RELIGION", "")
        Else
            For intIndex = 0 To dtDatatable.Rows.Count - 1 Step 1
                dtTable1.Rows.Add("RELIGION", Convert.ToString(dtDatatable.Rows(intIndex).Item("itemdscp")))
            Next
        End If

        ' Same pattern, for DESIGNATION.
        strSqlCmd = "SELECT itemdscp FROM itemdir WHERE itemgroup='DESIGNATION' ORDER BY itemdscp"

        cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
        dsDataset = New DataSet
        cmSqlDataAdapter.Fill(dsDataset)
        dtDatatable = dsDataset.Tables(0)

        If dtDatatable.Rows.Count = 0 Then
            dtTable1.Rows.Add("DESIGNATION", "")
        ElseIf IsDBNull(dtDatatable.Rows(0).Item("itemdscp")) Then
            dtTable1.Rows.Add("DESIGNATION", "")
        Else
            For intIndex = 0 To dtDatatable.Rows.Count - 1 Step 1
                dtTable1.Rows.Add("DESIGNATION", Convert.ToString(dtDatatable.Rows(intIndex).Item("itemdscp")))
            Next
        End If

        ' Same pattern, for NATIONALITY.
        strSqlCmd = "SELECT itemdscp FROM itemdir WHERE itemgroup='NATIONALITY' ORDER BY itemdscp"

        cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
        dsDataset = New DataSet
        cmSqlDataAdapter.Fill(dsDataset)
        dtDatatable = dsDataset.Tables(0)

        If dtDatatable.Rows.Count = 0 Then
            dtTable1.Rows.Add("NATIONALITY", "")
        ElseIf IsDBNull(dtDatatable.Rows(0).Item("itemdscp")) Then
            dtTable1.Rows.Add("NATIONALITY", "")
        Else
            For intIndex = 0 To dtDatatable.Rows.Count - 1 Step 1
                dtTable1.Rows.Add("NATIONALITY", Convert.ToString(dtDatatable.Rows(intIndex).Item("itemdscp")))
            Next
        End If

        ' Same pattern, for MARITAL.
        strSqlCmd = "SELECT itemdscp FROM itemdir WHERE itemgroup='MARITAL' ORDER BY itemdscp"

        cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
        dsDataset = New DataSet
        cmSqlDataAdapter.Fill(dsDataset)
        dtDatatable = dsDataset.Tables(0)

        If dtDatatable.Rows.Count = 0 Then
            dtTable1.Rows.Add("MARITAL", "")
        ElseIf IsDBNull(dtDatatable.Rows(0).Item("itemdscp")) Then
            dtTable1.Rows.Add("MARITAL", "")
        Else
            For intIndex = 0 To dtDatatable.Rows.Count - 1 Step 1
                dtTable1.Rows.Add("MARITAL", Convert.ToString(dtDatatable.Rows(intIndex).Item("itemdscp")))
            Next
        End If

        ' Same pattern, for TELEPHONETYPE.
        strSqlCmd = "SELECT itemdscp FROM itemdir WHERE itemgroup='TELEPHONETYPE' ORDER BY itemdscp"

        cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
        dsDataset = New DataSet
        cmSqlDataAdapter.Fill(dsDataset)
        dtDatatable = dsDataset.Tables(0)

        If dtDatatable.Rows.Count = 0 Then
            dtTable1.Rows.Add("TELEPHONETYPE", "")
        ElseIf IsDBNull(dtDatatable.Rows(0).Item("itemdscp")) Then
            dtTable1.Rows.Add("TELEPHONETYPE", "")
        Else
            For intIndex = 0 To dtDatatable.Rows.Count - 1 Step 1
                dtTable1.Rows.Add("TELEPHONETYPE", Convert.ToString(dtDatatable.Rows(intIndex).Item("itemdscp")))
            Next
        End If

        ' Same pattern, for ADDRESSTYPE.
        strSqlCmd = "SELECT itemdscp FROM itemdir WHERE itemgroup='ADDRESSTYPE' ORDER BY itemdscp"

        cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
        dsDataset = New DataSet
        cmSqlDataAdapter.Fill(dsDataset)
        dtDatatable = dsDataset.Tables(0)

        If dtDatatable.Rows.Count = 0 Then
            dtTable1.Rows.Add("ADDRESSTYPE", "")
        ElseIf IsDBNull(dtDatatable.Rows(0).Item("itemdscp")) Then
            dtTable1.Rows.Add("ADDRESSTYPE", "")
        Else
            For intIndex = 0 To dtDatatable.Rows.Count - 1 Step 1
                dtTable1.Rows.Add("ADDRESSTYPE", Convert.ToString(dtDatatable.Rows(intIndex).Item("itemdscp")))
            Next
        End If

        ' Closed only on the success path here; every early return above closes the connection
        ' itself, except the one for a failed open.
        cnConnection1.Close()
        Return dtTable1

    End Function

    ''' <summary>
    ''' Builds the drop-down data for one department: facility item names, lot numbers filtered by
    ''' the caller's user group, and the department's calendar value. It runs the same server
    ''' lookup, key check and replay register as subContactInfo before any query, and returns
    ''' "errortable" on any failure in that gate.
    ''' </summary>
    <WebMethod()> _
   Public Function subFacilityInfoDdl(ByVal strServer As String, ByVal strDatabase As String, ByVal strRequestKey As String, ByVal strLoginUsername As String, ByVal strDepartmentCode As String, ByVal strLoginUserGroup As String, ByVal strUserLotNo As String) As DataTable
        GC.Collect()
        GC.WaitForPendingFinalizers()

        Dim strXmlFilePath As String
        Dim strSqlCmd As String
        Dim apprequestregister As String
        Dim aFile As FileStream
        Dim sr As StreamReader
        Dim strServerName As String

        strServerName = ""

        strXmlFilePath = "C:\Web Server\pm\CSSWebService1.xml"
        If Not File.Exists(strXmlFilePath) Then
            strXmlFilePath = "C:\Web Server\css\CSSWebService1.xml"
        End If

        If File.Exists(strXmlFilePath) Then
            aFile = New FileStream(strXmlFilePath, FileMode.Open, FileAccess.Read)
            sr = New StreamReader(aFile)
            dsDataset = New DataSet

            dsDataset.ReadXml(sr)
            aFile.Close()

            drDatarow = dsDataset.Tables(0).Rows(0)
            strServerName = Trim(drDatarow.Item("ServerName").ToString())
        End If

        If strServerName = "" Then 'default setup
            strServerName = "(local)"
        End If

        dtDatatable = New DataTable
        dtDatatable.TableName = "errortable"
        dtDatatable.Columns.Add(New DataColumn("errormessage", GetType(String)))
        drDatarow = dtDatatable.NewRow()

        cnConnection1 = New SqlConnection(subConnectionString(strServerName, strServer, strDatabase))
        Try
            cnConnection1.Open()
        Catch ex As Exception
            drDatarow.Item("errormessage") = "Connection error : " + strServer + "/" + strDatabase
            dtDatatable.Rows.Add(drDatarow)

            Return dtDatatable
        End Try

        Try
            strRequestKey = subDecrypt(strRequestKey)
        Catch ex As Exception
            drDatarow.Item("errormessage") = "Encryption error : " + strRequestKey
            dtDatatable.Rows.Add(drDatarow)

            cnConnection1.Close()
            Return dtDatatable
        End Try

        ' Same key rule as in subContactInfo: the characters after the tenth must be exactly
        ' "EMPIRE".
        If Mid(strRequestKey, 11) <> "EMPIRE" Then
            drDatarow.Item("errormessage") = "No Empire"
            dtDatatable.Rows.Add(drDatarow)

            cnConnection1.Close()
            Return dtDatatable
        End If

        apprequestregister = Left(strRequestKey, 10)

        cmSqlCommand = New SqlCommand("SELECT COUNT(*) FROM apprequestregister WHERE registerno=@registerno", cnConnection1)
        cmSqlCommand.Parameters.AddWithValue("@registerno", apprequestregister)
        ' The request number is registered before the queries run, so a retry with the same key
        ' after a later query failure is refused as "Request number exist".
        If cmSqlCommand.ExecuteScalar > 0 Then
            drDatarow.Item("errormessage") = "Request number exist"
            dtDatatable.Rows.Add(drDatarow)

            cnConnection1.Close()
            Return dtDatatable
        Else

            cmSqlCommand = New SqlCommand("DELETE FROM apprequestregister WHERE dateregister < GETDATE()-1", cnConnection1)
            cmSqlCommand.ExecuteNonQuery()

            cmSqlCommand = New SqlCommand("INSERT INTO apprequestregister VALUES (@registerno, GETDATE(), 0)", cnConnection1)
            cmSqlCommand.Parameters.AddWithValue("@registerno", apprequestregister)
            cmSqlCommand.ExecuteNonQuery()
        End If

        strSqlCmd = ""
        Dim dtTable1 As DataTable
        dtTable1 = New DataTable
        dtTable1.TableName = "Table"
        dtTable1.Columns.Add(New DataColumn("itemgroup", GetType(String)))
        dtTable1.Columns.Add(New DataColumn("itemdscp", GetType(String)))
        ' counter carries the number of rows in the item's group, letting the client size or check
        ' each list without counting rows itself.
        dtTable1.Columns.Add(New DataColumn("counter", GetType(Integer)))

        strSqlCmd = "SELECT itemname FROM redecfacilityunit WHERE deptcode=@deptcode ORDER BY itemname"

        cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
        ' If() substitutes an empty string when the department code is Nothing, so the parameter
        ' always carries a string value.
        cmSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@deptcode", If(strDepartmentCode, ""))
        dsDataset = New DataSet
        cmSqlDataAdapter.Fill(dsDataset)
        dtDatatable = dsDataset.Tables(0)

        ' Empty or NULL-first results produce one placeholder row with counter 0.
        If dtDatatable.Rows.Count = 0 Then
            dtTable1.Rows.Add("ddlItemName", "", 0)
        ElseIf IsDBNull(dtDatatable.Rows(0).Item("itemname")) Then
            dtTable1.Rows.Add("ddlItemName", "", 0)
        Else
            For intIndex = 0 To dtDatatable.Rows.Count - 1 Step 1
                ' Every row in the group gets the same counter, e.g. three item names give three
                ' rows each with counter 3.
                dtTable1.Rows.Add("ddlItemName", Convert.ToString(dtDatatable.Rows(intIndex).Item("itemname")), dtDatatable.Rows.Count)
            Next
        End If

        ' User group "0" sees only its own lot number; any other group sees all lots of the
        ' department with bastt=2.
        If strLoginUserGroup = "0" Then
            strSqlCmd = "SELECT lotno FROM redpmbillagrm WHERE deptcode=@deptcode AND lotno=@lotno AND bastt=2 ORDER BY lotno"
        Else
            strSqlCmd = "SELECT lotno FROM redpmbillagrm WHERE deptcode=@deptcode AND bastt=2 ORDER BY lotno"
        End If

        cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
        cmSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@deptcode", If(strDepartmentCode, ""))
        ' @lotno is added only when the query text contains it, keeping the parameter list in step
        ' with the SQL chosen above.
        If strLoginUserGroup = "0" Then
            cmSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@lotno", If(strUserLotNo, ""))
        End If
        dsDataset = New DataSet
        cmSqlDataAdapter.Fill(dsDataset)
        dtDatatable = dsDataset.Tables(0)

        If dtDatatable.Rows.Count = 0 Then
            dtTable1.Rows.Add("ddlDataLotNo", "", 0)
        ElseIf IsDBNull(dtDatatable.Rows(0).Item("lotno")) Then
            dtTable1.Rows.Add("ddlDataLotNo", "", 0)
        Else
            For intIndex = 0 To dtDatatable.Rows.Count - 1 Step 1
                ' For user group "1" the counter is one higher because an extra blank entry is
                ' appended after the loop, e.g. three lots give three rows with counter 4 plus one
                ' " " row with counter 0.
                If strLoginUserGroup = "1" Then
                    dtTable1.Rows.Add("ddlDataLotNo", Convert.ToString(dtDatatable.Rows(intIndex).Item("lotno")), dtDatatable.Rows.Count + 1)
                Else
                    dtTable1.Rows.Add("ddlDataLotNo", Convert.ToString(dtDatatable.Rows(intIndex).Item("lotno")), dtDatatable.Rows.Count)
                End If
            Next
            ' The added entry is a single space, not an empty string, and is added only when at
            ' least one non-NULL lot exists.
            If strLoginUserGroup = "1" Then
                dtTable1.Rows.Add("ddlDataLotNo", " ", 0)
            End If
        End If

        ' The department row supplies the calendar value; a missing department gives a blank
        ' subCalendar row rather than an error.
        strSqlCmd = "SELECT * FROM redpmdeptcode WHERE deptcode=@deptcode"

        cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
        cmSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@deptcode", If(strDepartmentCode, ""))
        dsDataset = New DataSet
        cmSqlDataAdapter.Fill(dsDataset)
        dtDatatable = dsDataset.Tables(0)

        If dtDatatable.Rows.Count = 0 Then
            dtTable1.Rows.Add("subCalendar", "", 0)
        Else
            ' Only the first matching department row is used, and its calendar column must exist
            ' in redpmdeptcode because it is read from SELECT *.
            dtTable1.Rows.Add("subCalendar", Convert.ToString(dtDatatable.Rows(0).Item("calendar")), 0)
        End If

        cnConnection1.Close()
        Return dtTable1

    End Function

    ''' <summary>
    ''' Returns the details for one selected lot and one selected facility item as rows tagged by
    ''' itemgroup, with remark naming which field a subFacilityUnit row carries. Text values go in
    ''' itemdscp and times in datetime, the other column being left blank or NULL. The same server
    ''' lookup, key check and replay register as the other web methods run first.
    ''' </summary>
    <WebMethod()> _
   Public Function subFacilityInfoTable(ByVal strServer As String, ByVal strDatabase As String, ByVal strRequestKey As String, ByVal strDepartmentCode As String, ByVal strSelectedLotNo As String, ByVal strSelectedItemName As String) As DataTable
        GC.Collect()
        GC.WaitForPendingFinalizers()

        Dim strXmlFilePath As String
        Dim strSqlCmd As String
        Dim apprequestregister As String
        Dim aFile As FileStream
        Dim sr As StreamReader
        Dim strServerName As String

        strServerName = ""

        strXmlFilePath = "C:\Web Server\pm\CSSWebService1.xml"
        If Not File.Exists(strXmlFilePath) Then
            strXmlFilePath = "C:\Web Server\css\CSSWebService1.xml"
        End If

        If File.Exists(strXmlFilePath) Then
            aFile = New FileStream(strXmlFilePath, FileMode.Open, FileAccess.Read)
            sr = New StreamReader(aFile)
            dsDataset = New DataSet

            dsDataset.ReadXml(sr)
            aFile.Close()

            drDatarow = dsDataset.Tables(0).Rows(0)
            strServerName = Trim(drDatarow.Item("ServerName").ToString())
        End If

        If strServerName = "" Then 'default setup
            strServerName = "(local)"
        End If

        dtDatatable = New DataTable
        dtDatatable.TableName = "errortable"
        dtDatatable.Columns.Add(New DataColumn("errormessage", GetType(String)))
        drDatarow = dtDatatable.NewRow()

        cnConnection1 = New SqlConnection(subConnectionString(strServerName, strServer, strDatabase))
        Try
            cnConnection1.Open()
        Catch ex As Exception
            drDatarow.Item("errormessage") = "Connection error : " + strServer + "/" + strDatabase
            dtDatatable.Rows.Add(drDatarow)

            Return dtDatatable
        End Try

        Try
            strRequestKey = subDecrypt(strRequestKey)
        Catch ex As Exception
            drDatarow.Item("errormessage") = "Encryption error : " + strRequestKey
            dtDatatable.Rows.Add(drDatarow)

            cnConnection1.Close()
            Return dtDatatable
        End Try


        ' Same key rule as in subContactInfo: the characters after the tenth must be exactly
        ' "EMPIRE".
        If Mid(strRequestKey, 11) <> "EMPIRE" Then
            drDatarow.Item("errormessage") = "No Empire"
            dtDatatable.Rows.Add(drDatarow)

            cnConnection1.Close()
            Return dtDatatable
        End If

        apprequestregister = Left(strRequestKey, 10)

        cmSqlCommand = New SqlCommand("SELECT COUNT(*) FROM apprequestregister WHERE registerno=@registerno", cnConnection1)
        cmSqlCommand.Parameters.AddWithValue("@registerno", apprequestregister)
        ' A replayed register number ends the request here, as in the other web methods.
        If cmSqlCommand.ExecuteScalar > 0 Then
            drDatarow.Item("errormessage") = "Request number exist"
            dtDatatable.Rows.Add(drDatarow)

            cnConnection1.Close()
            Return dtDatatable
        Else

            cmSqlCommand = New SqlCommand("DELETE FROM apprequestregister WHERE dateregister < GETDATE()-1", cnConnection1)
            cmSqlCommand.ExecuteNonQuery()

            cmSqlCommand = New SqlCommand("INSERT INTO apprequestregister VALUES (@registerno, GETDATE(), 0)", cnConnection1)
            cmSqlCommand.Parameters.AddWithValue("@registerno", apprequestregister)
            cmSqlCommand.ExecuteNonQuery()
        End If

        strSqlCmd = ""
        Dim dtTable1 As DataTable
        dtTable1 = New DataTable
        dtTable1.TableName = "Table"
        dtTable1.Columns.Add(New DataColumn("itemgroup", GetType(String)))
        dtTable1.Columns.Add(New DataColumn("itemdscp", GetType(String)))
        ' datetime stays NULL for text rows and carries the value only for the timeopen and
        ' timeclose rows.
        dtTable1.Columns.Add(New DataColumn("datetime", GetType(DateTime)))
        dtTable1.Columns.Add(New DataColumn("remark", GetType(String)))

        ' With no lot selected the subLotNo row is left out entirely; in VB a Nothing string
        ' compares equal to "", so Nothing is skipped the same way.
        If strSelectedLotNo <> "" Then
            strSqlCmd = "SELECT * FROM redpmbillagrm WHERE deptcode=@deptcode AND lotno=@lotno AND bastt=2"

            cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
            cmSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@deptcode", If(strDepartmentCode, ""))
            cmSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@lotno", strSelectedLotNo)
            dsDataset = New DataSet
            cmSqlDataAdapter.Fill(dsDataset)
            dtDatatable = dsDataset.Tables(0)

            ' An unknown lot, or one whose first matching row has a NULL itemid, still returns a
            ' subLotNo row with a blank value.
            If dtDatatable.Rows.Count = 0 Then
                dtTable1.Rows.Add("subLotNo", "", System.DBNull.Value, "")
            ElseIf IsDBNull(dtDatatable.Rows(0).Item("itemid")) Then
                dtTable1.Rows.Add("subLotNo", "", System.DBNull.Value, "")
            Else
                dtTable1.Rows.Add("subLotNo", Convert.ToString(dtDatatable.Rows(0).Item("itemid")), System.DBNull.Value, "")

            End If
        End If

        ' Unlike the lot query, this one always runs; a missing item name is sent as "" and
        ' normally matches nothing.
        strSqlCmd = "SELECT * FROM redecfacilityunit WHERE deptcode=@deptcode AND itemname=@itemname"

        cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
        cmSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@deptcode", If(strDepartmentCode, ""))
        cmSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@itemname", If(strSelectedItemName, ""))
        dsDataset = New DataSet
        cmSqlDataAdapter.Fill(dsDataset)
        dtDatatable = dsDataset.Tables(0)

        ' No matching facility unit gives one blank subFacilityUnit row; otherwise exactly four
        ' rows are added, and the client tells them apart by remark.
        If dtDatatable.Rows.Count = 0 Then
            dtTable1.Rows.Add("subFacilityUnit", "", System.DBNull.Value, "")
        Else
            ' Only the first matching facility row is used, so duplicates for the same department
            ' and item name are ignored.
            dtTable1.Rows.Add("subFacilityUnit", Convert.ToString(dtDatatable.Rows(0).Item("calendarlength")), System.DBNull.Value, "calendarlength")
            dtTable1.Rows.Add("subFacilityUnit", Convert.ToString(dtDatatable.Rows(0).Item("itemid")), System.DBNull.Value, "itemid")
            ' Convert.ToDateTime needs timeopen and timeclose to hold values on that first row for
            ' this branch to complete.
            dtTable1.Rows.Add("subFacilityUnit", "", Convert.ToDateTime(dtDatatable.Rows(0).Item("timeopen")), "timeopen")
            dtTable1.Rows.Add("subFacilityUnit", "", Convert.ToDateTime(dtDatatable.Rows(0).Item("timeclose")), "timeclose")
        End If
        cnConnection1.Close()
        Return dtTable1

    End Function

    ''' <summary>
    ''' Builds the connection string for every web method: host and instance are joined as a named
    ''' instance, e.g. "(local)" and "INST1" give "(local)\INST1".
    ''' </summary>
    Private Function subConnectionString(ByVal strServerName As String, ByVal strServer As String, ByVal strDatabase As String) As String
        Dim csbBuilder As New SqlConnectionStringBuilder()
        csbBuilder.DataSource = strServerName + "\" + strServer
        ' A Nothing database name becomes "", leaving the initial catalog to the login's default.
        csbBuilder.InitialCatalog = If(strDatabase, "")
        ' Windows integrated security is used, so the service's process identity must have access
        ' to the target database.
        csbBuilder.IntegratedSecurity = True
        ' ConnectTimeout is in seconds, so an unreachable server can hold the request for up to
        ' five minutes before the "Connection error" row is returned.
        csbBuilder.ConnectTimeout = 300
        Return csbBuilder.ConnectionString
    End Function

    ''' <summary>
    ''' Reverses the numeric request-key encoding in two passes: first every full three-digit group
    ''' is reduced by one, then the first six digits become a repeating skip pattern for reading
    ''' two-digit character codes. Example: "101001066" becomes "100000065" after the first pass;
    ''' the seed "100000" says skip 1 character of "065", and "65" then gives ChrW(65) = "A". Inputs
    ''' it cannot parse return "" or throw, and callers treat a throw as "Encryption error".
    ''' </summary>
    Function subDecrypt(ByVal cCrypstr)
        Dim cRightStr, cLeftStr, cCryprSeed, cCombStr, cDecrypTargStr As String
        Dim nCH_Ptr As Short
        Dim c_CH_Move As String

        ' An empty or whitespace-only key returns "" at once, which the callers then reject as "No
        ' Empire".
        cCrypstr = Trim(cCrypstr)
        If Len(cCrypstr) = 0 Then
            subDecrypt = ""
            Exit Function
        End If
        If IsDBNull(cCrypstr) Then
            subDecrypt = ""
            Exit Function
        End If

        ' Only digits and spaces pass; anything else returns "" without decoding.
        If Not Regex.IsMatch(cCrypstr, "^[0-9 ]+$") Then
            subDecrypt = ""
            Exit Function
        End If

        ' Three characters are taken at a time, so a trailing remainder of one or two characters
        ' skips this step and is appended unchanged below.
        While Len(cCrypstr) > 2
            cRightStr = Left(cCrypstr, 3)
            cCrypstr = Mid(cCrypstr, 4)
            ' CInt parses the group, and Format pads the result back to three digits, e.g. "066"
            ' becomes "065".
            cRightStr = Format(CInt(cRightStr) - 1, "000")
            cLeftStr = cLeftStr + cRightStr
        End While

        ' cLeftStr starts as Nothing, and VB string concatenation treats Nothing as "", so no
        ' explicit initialisation is needed.
        cLeftStr = cLeftStr + cCrypstr

        cCombStr = cLeftStr
        ' The six seed digits are consumed here and never reused as data; the pointer walks them
        ' from 1 to 6 and wraps.
        cCryprSeed = Left(cCombStr, 6)
        nCH_Ptr = 1
        cCombStr = Mid(cCombStr, 7)
        cDecrypTargStr = ""

        While Len(cCombStr) > 0
            ' Each seed digit is the number of characters to drop before the next code, e.g. seed
            ' digit 3 on "xyz65" leaves "65". A non-digit seed character, or a pointer past the
            ' end of a seed shorter than six characters, makes CInt throw.
            cCombStr = Mid(cCombStr, CInt(Mid(cCryprSeed, nCH_Ptr, 1)) + 1)
            c_CH_Move = Left(cCombStr, 2)
            ' A non-numeric pair stops decoding and discards everything decoded so far, returning
            ' "".
            If Not IsNumeric(c_CH_Move) Then
                subDecrypt = ""
                Exit Function
            End If
            ' Codes are at most two digits, so each decoded character has a code point from 0 to
            ' 99.
            cDecrypTargStr = cDecrypTargStr + ChrW(CInt(c_CH_Move))
            cCombStr = Mid(cCombStr, 3)
            nCH_Ptr = nCH_Ptr + 1
            ' Wraps the pointer after the sixth seed digit, so the skip pattern repeats every six
            ' characters of output.
            If nCH_Ptr = 7 Then
                nCH_Ptr = 1
            End If
        End While

        ' The result is the concatenation of every character decoded before cCombStr ran out.
        subDecrypt = cDecrypTargStr

    End Function

End Class
