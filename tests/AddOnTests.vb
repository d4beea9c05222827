' Runs the built add-on through Client and checks its output: which forms get the sync button,
' which application events end it, and a missing company database.
Imports System.Text.RegularExpressions
Imports Xunit

Public Class AddOnTests

    <Fact>
    Public Sub Order_and_quotation_forms_get_the_sync_button_below_item_1320002141()
        Using client As New Client()
            Dim output = client.Run("open 139 ORDR 1" & vbLf & "open 149 ORDR 1" & vbLf & "open 133 ORDR 1" & vbLf)
            Dim button = "item VDOSYNBTN top=443 left=6 width=65 height=19 panes=0-0 caption=↓↓↓ Welvinex"
            ' One match for each of forms 139 and 149; the output from F3, the type-133 form,
            ' onward must lack the button.
            Assert.Equal(2, Regex.Matches(output, Regex.Escape(button)).Count)
            Assert.Contains("form F3 type 133", output)
            Assert.DoesNotContain("VDOSYNBTN", output.Substring(output.IndexOf("form F3")))
        End Using
    End Sub

    <Fact>
    Public Sub Shutdown_ends_the_add_on_while_a_company_change_does_not()
        Using client As New Client()
            Assert.Contains("form F1 type 139", client.Run("event aet_CompanyChanged" & vbLf & "open 139 ORDR 1" & vbLf))
            ' Input stays open, so Run returns only because the shutdown event ended the add-on,
            ' before the following open could run.
            Assert.DoesNotContain("form F1", client.Run("event aet_ShutDown" & vbLf & "open 139 ORDR 1" & vbLf, endInput:=False))
        End Using
    End Sub

    <Fact>
    Public Sub Without_a_company_database_the_error_is_shown_and_the_add_on_ends()
        Using client As New Client()
            Assert.Contains("message: Company database not found", client.Run("", endInput:=False, database:="missing.db"))
        End Using
    End Sub
End Class
