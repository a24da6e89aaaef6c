Imports System.Web.Configuration
Imports Cylaza.Mediware.CAS.Domain
Imports MySqlConnector

Namespace Cylaza.Mediware.CAS.Core

    Public Class PharmacyStoreBLL

        Private Function Connect() As MySqlConnection
            ' The connection comes back already open. The caller owns it and must dispose it, as
            ' every caller here does with Using.
            Dim con As New MySqlConnection(WebConfigurationManager.ConnectionStrings("Store").ConnectionString)
            con.Open()
            Return con
        End Function

        Public Function Getdetails() As DataTable
            Dim dt As New DataTable
            ' There is no WHERE clause, so rows of every module come back. They are sorted by
            ' screen and then by field description.
            Using con = Connect(), da As New MySqlDataAdapter("SELECT MDC_MODULE, MDC_SCREEN, MDC_FIELD, MDC_FIELDDESC, MDC_REQ FROM MANDATORYFIELDS ORDER BY MDC_SCREEN, MDC_FIELDDESC", con)
                da.Fill(dt)
            End Using
            Return dt
        End Function

        ''' <summary>
        ''' Each UPDATE is keyed on module, screen and field together. A field name shared by two
        ''' modules, such as poc_dispatch, therefore changes only its own module's row. An empty
        ''' list commits nothing and still returns True.
        ''' </summary>
        Public Function Updatemandatoryfields(ByVal fields As List(Of MandatoryfieldDTO)) As Boolean
            Return RunAll(Sub(cmd)
                              cmd.CommandText = "UPDATE MANDATORYFIELDS SET MDC_REQ = @req, US_CODE = @user, MDD_EDITDATE = SYSDATE WHERE MDC_MODULE = @module AND MDC_SCREEN = @screen AND MDC_FIELD = @field"
                              For Each field In fields
                                  ' One command is reused for every field, so the previous field's
                                  ' parameters must be dropped before its five values are added
                                  ' again.
                                  cmd.Parameters.Clear()
                                  cmd.Parameters.AddWithValue("@req", field.MDC_REQ)
                                  cmd.Parameters.AddWithValue("@user", field.US_CODE)
                                  cmd.Parameters.AddWithValue("@module", field.MDC_MODULE)
                                  cmd.Parameters.AddWithValue("@screen", field.MDC_SCREEN)
                                  cmd.Parameters.AddWithValue("@field", field.MDC_FIELD)
                                  cmd.ExecuteNonQuery()
                              Next
                          End Sub)
        End Function

        ''' <summary>
        ''' The statements are taken as given and run one after another on one command, all inside
        ''' the single transaction that RunAll opens.
        ''' </summary>
        Public Function GenerateMandatory(ByVal obj As MandatoryfieldDTO) As Boolean
            Return RunAll(Sub(cmd)
                              For Each gen In obj.SQL
                                  cmd.CommandText = gen.GenerateSql
                                  cmd.ExecuteNonQuery()
                              Next
                          End Sub)
        End Function

        ' Runs the work in one transaction: all of it is saved, or none; the database's error goes on to the page
        Private Function RunAll(ByVal work As Action(Of MySqlCommand)) As Boolean
            ' The command is bound to the transaction, so every statement that work runs belongs
            ' to it.
            Using con = Connect(), tran = con.BeginTransaction(), cmd As New MySqlCommand("", con, tran)
                work(cmd)
                ' If work throws, Commit is never reached, and disposing the uncommitted
                ' transaction undoes the earlier statements.
                tran.Commit()
            End Using
            ' This is the only return, so the result is always True; failure shows up only as the
            ' exception.
            Return True
        End Function

    End Class

End Namespace
