Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports MySqlConnector
Imports Xunit

' The tests drive the site that start.sh started, as a browser does, and share its one table: one at a time
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class MandatoryFieldsTests

    ''' <summary>
    ''' The module name is appended directly as the value of the Module query parameter.
    ''' </summary>
    Const PageUrl As String = "http://127.0.0.1:8080/Store_PSMandatoryFields.aspx?Module="
    ''' <summary>
    ''' Rows use the form module|screen|field|description|required. poc_dispatch appears under both
    ''' STORE and OTHER on the same screen, so an update keyed on the field alone would show up.
    ''' </summary>
    Shared ReadOnly Rows As String() = {"STORE|STOREISSUE|SIC_RECVDBY|Received By|Y", "STORE|PURCHASE ORDER|poc_dispatch|Delivery Location|N",
                                        "STORE|PURCHASE ORDER|POC_REQHOCODE|Requested For|Y", "OTHER|PURCHASE ORDER|poc_dispatch|Delivery Location|N"}
    ''' <summary>
    ''' This walks four directories up from the test output folder to reach the site's source.
    ''' </summary>
    Shared ReadOnly Src As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../src"))
    ''' <summary>
    ''' The tests read the same Store connection string from web.config that the site uses. First
    ''' throws if that entry is missing.
    ''' </summary>
    Shared ReadOnly Connection As String = XDocument.Load(Path.Combine(Src, "web.config")).Descendants("add").First(Function(a) a.@name = "Store").@connectionString

    ' Runs the statement with the values as @0, @1, ...; returns each row's columns joined by |
    Private Shared Function Sql(ByVal text As String, ParamArray values As String()) As List(Of String)
        Dim rows As New List(Of String)
        Using con As New MySqlConnection(Connection), cmd As New MySqlCommand(text, con)
            con.Open()
            For i = 0 To values.Length - 1
                ' Values bind by position, so the first extra argument becomes @0.
                cmd.Parameters.AddWithValue("@" & i, values(i))
            Next
            Using reader = cmd.ExecuteReader()
                While reader.Read()
                    ' Each column is turned into text with ToString, so a NULL becomes an empty
                    ' string and a MySQL boolean becomes 1 or 0.
                    rows.Add(String.Join("|", Enumerable.Range(0, reader.FieldCount).Select(Function(c) reader(c).ToString())))
                End While
            End Using
        End Using
        Return rows
    End Function

    ' Empties MANDATORYFIELDS, then adds the rows: module|screen|field|description|required
    Private Shared Sub Seed(ParamArray rows As String())
        Sql("DELETE FROM MANDATORYFIELDS")
        For Each row In rows
            ' Split gives exactly the five values for @0 to @4, so each seed row needs five parts.
            Sql("INSERT INTO MANDATORYFIELDS (MDC_MODULE, MDC_SCREEN, MDC_FIELD, MDC_FIELDDESC, MDC_REQ) VALUES (@0, @1, @2, @3, @4)", row.Split("|"c))
        Next
    End Sub

    Private Shared Function Open(ByVal moduleName As String) As String
        Using web As New WebClient With {.Encoding = Encoding.UTF8}
            Return web.DownloadString(PageUrl & moduleName)
        End Using
    End Function

    ' The rows' checkboxes: 1 name, 2 ticked, 3 field, 4 module
    Private Shared Function Checkboxes(ByVal html As String) As IEnumerable(Of Match)
        ' This depends on the page's markup order: the checkbox, then an input holding the field,
        ' then another input, then an input holding the module. The checked attribute appears only
        ' on ticked boxes.
        Return Regex.Matches(html, "type=""checkbox"" name=""([^""]+)""( checked=""checked"")? />\s*<input [^>]*value=""([^""]*)"" />\s*<input [^>]*/>\s*<input [^>]*value=""([^""]*)"" />").Cast(Of Match)()
    End Function

    ' Posts the form back as a browser does, with the ticks of the fields given (module/field) turned over
    Private Shared Function Press(ByVal html As String, ByVal moduleName As String, ByVal button As String, ParamArray turned As String()) As String
        ' The button's name is posted as a form key, so the page treats it as the clicked submit
        ' button.
        Dim form As New NameValueCollection From {{button, button}}
        For Each input As Match In Regex.Matches(html, "<input [^>]*type=""hidden""[^>]*>")
            ' Hidden values such as view state are HTML-decoded here because UploadValues encodes
            ' them again when posting.
            form.Add(Regex.Match(input.Value, " name=""([^""]*)""").Groups(1).Value, WebUtility.HtmlDecode(Regex.Match(input.Value, " value=""([^""]*)""").Groups(1).Value))
        Next
        For Each box In Checkboxes(html)
            ' A browser posts only ticked boxes. A box is sent as on when it is ticked and not
            ' turned, or unticked and turned. For example, SIC_RECVDBY is ticked and turned, so it
            ' is left out and saved as N.
            If box.Groups(2).Success Xor turned.Contains(box.Groups(4).Value & "/" & box.Groups(3).Value) Then form.Add(box.Groups(1).Value, "on")
        Next
        Using web As New WebClient
            Return Encoding.UTF8.GetString(web.UploadValues(PageUrl & moduleName, form))
        End Using
    End Function

    ' Two screen headings, each before its fields
    Private Shared Sub AssertListed(ByVal html As String)
        ' Each screen heading carries this style. STORE has only PURCHASE ORDER and STOREISSUE, so
        ' the OTHER row adds no heading.
        Assert.Equal(2, Regex.Matches(html, "14px'>").Count)
        Assert.Matches("(?s)14px'>PURCHASE ORDER<.*>Delivery Location<.*>Requested For<.*14px'>STOREISSUE<.*>Received By<", html)
    End Sub

    <Fact>
    Public Sub Open_lists_the_fields_under_their_screens_ticked_where_required()
        Seed(Rows)
        Dim html = Open("STORE")
        AssertListed(html)
        ' POC_REQHOCODE comes first because its screen, PURCHASE ORDER, is listed before
        ' STOREISSUE.
        Assert.Equal({"POC_REQHOCODE", "SIC_RECVDBY"}, Checkboxes(html).Where(Function(box) box.Groups(2).Success).Select(Function(box) box.Groups(3).Value))
    End Sub

    <Fact>
    Public Sub Update_saves_each_fields_tick_for_its_own_row()
        Seed(Rows)
        Dim html = Press(Open("STORE"), "STORE", "Btupdate", "STORE/SIC_RECVDBY", "STORE/poc_dispatch")
        Assert.Contains("ShowError('Info','Data updated successfully')", html)
        ' The OTHER row stays N even though its field was turned under STORE. The last column only
        ' checks that an edit date is present.
        Assert.Equal({"OTHER|poc_dispatch|N|1", "STORE|poc_dispatch|Y|1", "STORE|POC_REQHOCODE|Y|1", "STORE|SIC_RECVDBY|N|1"},
                     Sql("SELECT MDC_MODULE, MDC_FIELD, MDC_REQ, MDD_EDITDATE IS NOT NULL FROM MANDATORYFIELDS ORDER BY MDC_MODULE, MDC_FIELD"))
    End Sub

    <Fact>
    Public Sub Generate_adds_the_modules_default_fields_once()
        Seed()
        ' OTHER is generated first, so generating for STORE has to add its own rows next to
        ' another module's rows.
        Press(Open("OTHER"), "OTHER", "btngenerate")
        Dim html = Press(Open("STORE"), "STORE", "btngenerate")
        Assert.Contains("ShowError('Info','Data saved successfully')", html)
        AssertListed(html)
        ' Pressing Generate again adds nothing, because the table still holds exactly six rows
        ' afterwards.
        Press(html, "STORE", "btngenerate")
        Assert.Equal({"OTHER|PURCHASE ORDER|poc_dispatch|N", "OTHER|PURCHASE ORDER|POC_REQHOCODE|N", "OTHER|STOREISSUE|SIC_RECVDBY|N",
                      "STORE|PURCHASE ORDER|poc_dispatch|N", "STORE|PURCHASE ORDER|POC_REQHOCODE|N", "STORE|STOREISSUE|SIC_RECVDBY|N"},
                     Sql("SELECT MDC_MODULE, MDC_SCREEN, MDC_FIELD, MDC_REQ FROM MANDATORYFIELDS ORDER BY MDC_MODULE, MDC_SCREEN, MDC_FIELD"))
    End Sub

    <Fact>
    Public Sub Errors_are_logged_and_saves_answer_that_they_failed()
        Seed(Rows)
        ' The page is fetched while the table still exists, so the later posts carry valid form
        ' state.
        Dim html = Open("STORE"), log = Path.Combine(Src, "App_Data", "error.log")
        ' Only text written after this point is searched, so earlier errors cannot satisfy the
        ' check.
        Dim before = If(File.Exists(log), File.ReadAllText(log), "")
        ' Renaming the table makes every query fail without changing the site itself.
        Sql("RENAME TABLE MANDATORYFIELDS TO MANDATORYFIELDS_GONE")
        Try
            Assert.Contains("</html>", Open("STORE"))
            Assert.Contains("Method : Page_Load", File.ReadAllText(log).Substring(before.Length))
            Assert.Contains("ShowError('Info','Data cannot be saved')", Press(html, "STORE", "Btupdate"))
            Assert.Contains("ShowError('Info','Data cannot be saved')", Press(html, "STORE", "btngenerate"))
        Finally
            ' The table is restored even when an assertion fails, so later tests still find it.
            Sql("RENAME TABLE MANDATORYFIELDS_GONE TO MANDATORYFIELDS")
        End Try
    End Sub

    <Fact>
    Public Sub Close_closes_the_window_without_posting()
        ' The return false stops the postback, so Close never reaches the server.
        Assert.Matches("name=""btclose""[^>]*onclick=""window.close\(\); return false;""", Open("STORE"))
    End Sub

End Class
