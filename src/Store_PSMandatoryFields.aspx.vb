Imports System.Reflection
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.IO
Imports System.Web.UI.WebControls.WebControl
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Reflection.MethodBase
Imports System.Web.HttpContext
Imports System.Data.SqlDbType

''' <summary>
''' Lets a user view and edit which fields on each screen are required, and add a fixed set of field
''' definitions to the store. Getdata loads the field rows through PharmacyStoreBLL.Getdetails and
''' binds them to the repeater, grouped under one header row per screen. On postback,
''' SaveMandatoryField reads each repeater item's checkbox and hidden values back into DTOs and
''' passes them to Updatemandatoryfields. GenerateMandatoryField builds INSERT statements only for
''' the three built-in definitions not already present for the requested module. After a successful
''' generate the grid is rebound; after an update it is not. All three load and save paths share the
''' page-level _dt, which each one reassigns.
''' </summary>
Public Class PharmacyStore_PSMandatoryFields
    Inherits System.Web.UI.Page

    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager
    Protected WithEvents rptpat As Global.System.Web.UI.WebControls.Repeater
    Protected WithEvents btngenerate As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Btupdate As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btclose As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanel1 As Global.System.Web.UI.UpdatePanel
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    Dim _PharmacystoreBLL As New PharmacyStoreBLL
    ''' <summary>
    ''' Holds the latest Getdetails result and is reassigned by both Getdata and
    ''' GenerateMandatoryField, so it lives for one request only.
    ''' </summary>
    Dim _dt As New DataTable
    Dim _genFun As New GenFunction
    Dim mhcode As String = ""
    Dim searchname As String = ""
    Dim frmval As String = ""
    Dim toval As String = ""
    Dim filter As String = ""

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' The repeater is bound only on the first request, so the items that
            ' SaveMandatoryField reads on a postback are the ones restored from that first
            ' binding.
            If Not IsPostBack Then
                Getdata()
            End If
        Catch ex As Exception
            ' Failures are passed to AddToLogFile with the method name, message and request URL;
            ' nothing is shown to the user.
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Flattens the rows into one list with a header row before each screen's fields. For example,
    ''' source rows (A,f1), (B,f2), (A,f3) yield distinct screens A and B, giving: header A, f1, f3,
    ''' header B, f2.
    ''' </summary>
    Sub Getdata()
        Dim dtnew As DataTable = New DataTable
        Dim dt_Screen As DataTable
        _dt = _PharmacystoreBLL.Getdetails()
        ' ToTable with distinct=True keeps each MDC_SCREEN value once, in order of first
        ' appearance, which fixes the order of screen groups.
        dt_Screen = _dt.DefaultView.ToTable(True, "MDC_SCREEN")

        ' With no source rows, dtnew keeps no columns and the repeater is bound to an empty table.
        If _dt.Rows.Count > 0 Then
            dtnew.Columns.Add("MDC_FIELDDESC")
            dtnew.Columns.Add("MDC_FIELD")
            dtnew.Columns.Add("MDC_SCREEN")
            dtnew.Columns.Add("MDC_MODULE")
            dtnew.Columns.Add("MDC_REQ")
            dtnew.Columns.Add("cspan")
            dtnew.Columns.Add("HStyle")
            dtnew.Columns.Add("display")

            Dim row As DataRow
            Dim drow As DataRow
            Dim headerAdded As Integer = 0

            ' The nested scan costs screens times rows, but it keeps each screen's fields in their
            ' original relative order.
            For i As Integer = 0 To dt_Screen.Rows.Count - 1
                headerAdded = 0
                For j As Integer = 0 To _dt.Rows.Count - 1
                    If _dt.Rows(j).Item("MDC_SCREEN").ToString() = dt_Screen.Rows(i).Item("MDC_SCREEN").ToString() Then
                        ' headerAdded is reset per screen, so exactly one header row precedes each
                        ' screen's first matching field.
                        If headerAdded = 0 Then
                            drow = dtnew.NewRow()
                            ' A header row carries the screen name in the description column,
                            ' leaves MDC_FIELD empty, spans two cells, uses bold styling and has
                            ' display set to none.
                            drow("MDC_FIELDDESC") = dt_Screen.Rows(i).Item("MDC_SCREEN").ToString()
                            drow("cspan") = "2"
                            drow("HStyle") = "font-weight:bold; font-size:14px"
                            drow("MDC_REQ") = "T"
                            drow("display") = "none"
                            dtnew.Rows.Add(drow)
                            headerAdded = 1
                        End If

                        row = dtnew.NewRow()
                        row("MDC_FIELDDESC") = _dt.Rows(j).Item("MDC_FIELDDESC").ToString()
                        row("MDC_FIELD") = _dt.Rows(j).Item("MDC_FIELD").ToString()
                        row("MDC_SCREEN") = _dt.Rows(j).Item("MDC_SCREEN").ToString()
                        row("MDC_MODULE") = _dt.Rows(j).Item("MDC_MODULE").ToString()
                        row("MDC_REQ") = _dt.Rows(j).Item("MDC_REQ").ToString()
                        ' Field rows span one cell with no extra style, which separates them from
                        ' header rows in the bound template.
                        row("cspan") = "1"
                        row("HStyle") = ""
                        row("display") = ""
                        dtnew.Rows.Add(row)
                    End If
                Next
            Next
        End If

        rptpat.DataSource = dtnew
        rptpat.DataBind()
    End Sub

    ''' <summary>
    ''' Builds one DTO per repeater item, so every bound row is sent to Updatemandatoryfields, not
    ''' only the rows the user changed.
    ''' </summary>
    Private Function SaveMandatoryField() As Boolean
        Try
            Dim Mandatory As New List(Of MandatoryfieldDTO)
            Dim chk As CheckBox
            Dim Moduleval As String
            Dim screenval As String
            Dim fieldval As String

            With rptpat
                For j As Integer = 0 To rptpat.Items.Count - 1
                    Dim objnew As New MandatoryfieldDTO
                    ' The controls chkClose, hdnfield, hdnscreen and hdnmodule must exist in each
                    ' repeater item; if one is missing, the cast or .Value access throws and the
                    ' catch below returns False.
                    chk = DirectCast(.Items(j).FindControl("chkClose"), CheckBox)
                    fieldval = DirectCast(.Items(j).FindControl("hdnfield"), HtmlInputHidden).Value
                    screenval = DirectCast(.Items(j).FindControl("hdnscreen"), HtmlInputHidden).Value
                    Moduleval = DirectCast(.Items(j).FindControl("hdnmodule"), HtmlInputHidden).Value
                    objnew.MDC_FIELD = fieldval
                    objnew.MDC_SCREEN = screenval
                    objnew.MDC_MODULE = Moduleval
                    objnew.US_CODE = Session("UserCode")
                    ' A checked box stores "Y" and an unchecked box stores "N".
                    If chk.Checked = True Then
                        objnew.MDC_REQ = "Y"
                    Else
                        objnew.MDC_REQ = "N"
                    End If

                    Mandatory.Add(objnew)
                Next
            End With

            ' The BLL's return value decides which message Btupdate_Click shows.
            Return _PharmacystoreBLL.Updatemandatoryfields(Mandatory)
        Catch ex As Exception
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Return False
        End Try
    End Function

    Protected Sub Btupdate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Btupdate.Click
        Try
            If SaveMandatoryField() Then
                ' The grid is not rebound here; the checkbox states already on the page match what
                ' was sent.
                _genFun.RunScript(Me, "ShowError('Info','Data updated successfully'); setPageNation();", False)
            Else
                _genFun.RunScript(Me, "ShowError('Info','Data cannot be saved'); setPageNation();", False)
            End If
        Catch ex As Exception
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the BLL result for a list of INSERT statements, one for each of the three built-in
    ''' field definitions missing for the module. Each new definition starts with MDC_REQ 'N'.
    ''' </summary>
    Private Function GenerateMandatoryField() As Boolean
        Try
            Dim obj As New MandatoryfieldDTO
            Dim gendto As New GenerateMandatoryDto
            Dim object_List As New List(Of GenerateMandatoryDto)
            ' Doubling single quotes lets the values sit inside quoted literals, both in the SQL
            ' text and in the DataTable.Select filters below. A missing request or session value
            ' becomes an empty string first.
            Dim module_name As String = If(Request("Module"), "").Replace("'", "''")
            Dim user_code As String = If(CStr(Session("UserCode")), "").Replace("'", "''")
            Dim cnt As Integer
            Dim screen_name As String
            _dt = _PharmacystoreBLL.Getdetails()
            ' With no existing rows, all three definitions are queued without any lookup.
            If _dt.Rows.Count = 0 Then
                gendto = New GenerateMandatoryDto
                ' MDD_EDITDATE is set by the database through SYSDATE, not from the web server's
                ' clock.
                gendto.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE) values ('" & module_name & "' ,'STOREISSUE','SIC_RECVDBY','Received By','N','" & user_code & "',SYSDATE)"
                object_List.Add(gendto)

                gendto = New GenerateMandatoryDto
                gendto.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE) values ('" & module_name & "' ,'PURCHASE ORDER','poc_dispatch','Delivery Location','N','" & user_code & "',SYSDATE)"
                object_List.Add(gendto)

                gendto = New GenerateMandatoryDto
                gendto.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE) values ('" & module_name & "' ,'PURCHASE ORDER','POC_REQHOCODE','Requested For','N','" & user_code & "',SYSDATE)"
                object_List.Add(gendto)

            ElseIf _dt.Rows.Count <> 0 Then
                screen_name = "STOREISSUE"
                ' Existence is checked against the module, screen and field values only. For
                ' example, if the module already has SIC_RECVDBY but neither PURCHASE ORDER field,
                ' two INSERTs are queued.
                cnt = _dt.Select("MDC_MODULE='" & module_name & "' AND MDC_SCREEN= '" & screen_name & "' AND MDC_FIELD='SIC_RECVDBY'").Count
                If cnt = 0 Then
                    gendto = New GenerateMandatoryDto
                    gendto.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE) values ('" & module_name & "' ,'STOREISSUE','SIC_RECVDBY','Received By','N','" & user_code & "',SYSDATE)"
                    object_List.Add(gendto)
                End If

                screen_name = "PURCHASE ORDER"
                cnt = _dt.Select("MDC_MODULE='" & module_name & "' AND MDC_SCREEN= '" & screen_name & "' AND MDC_FIELD='poc_dispatch'").Count
                If cnt = 0 Then
                    gendto = New GenerateMandatoryDto
                    gendto.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE) values ('" & module_name & "' ,'PURCHASE ORDER','poc_dispatch','Delivery Location','N','" & user_code & "',SYSDATE)"
                    object_List.Add(gendto)
                End If
                cnt = _dt.Select("MDC_MODULE='" & module_name & "' AND MDC_SCREEN= '" & screen_name & "' AND MDC_FIELD='POC_REQHOCODE'").Count
                If cnt = 0 Then
                    gendto = New GenerateMandatoryDto
                    gendto.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE) values ('" & module_name & "' ,'PURCHASE ORDER','POC_REQHOCODE','Requested For','N','" & user_code & "',SYSDATE)"
                    object_List.Add(gendto)
                End If
            End If
            ' The list can be empty when all three definitions already exist; it is still passed
            ' to GenerateMandatory, whose result then decides the message.
            obj.SQL = object_List
            Return _PharmacystoreBLL.GenerateMandatory(obj)
        Catch ex As Exception
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            ' Any exception is logged and reported as a failed save.
            Return False
        End Try
    End Function

    Protected Sub btngenerate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btngenerate.Click
        Try
            If GenerateMandatoryField() Then
                _genFun.RunScript(Me, "ShowError('Info','Data saved successfully'); setPageNation();", False)
                ' Rebinding after success makes the newly inserted definitions appear in the
                ' repeater.
                Getdata()
            Else
                _genFun.RunScript(Me, "ShowError('Info','Data cannot be saved'); setPageNation();", False)
            End If
        Catch ex As Exception
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

End Class
