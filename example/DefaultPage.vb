' Default.aspx, as web.config names it: the states of one country from a stored procedure, the
' state that ?id= gives selected, the company logo and a message.
Public Class DefaultPage
    Inherits Page

    Private ReadOnly lblMessage As New Label With {.ID = "lblMessage"}
    Private ReadOnly imgLogo As New Image With {.ID = "imgLogo"}
    Private ReadOnly ddlStates As New DropDownList With {.ID = "ddlStates", .DataTextField = "StateName", .DataValueField = "StateID"}

    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        AppRelativeVirtualPath = "~/Default.aspx"
        Dim form As New HtmlForm With {.ID = "form1"}
        form.Controls.Add(lblMessage)
        form.Controls.Add(imgLogo)
        form.Controls.Add(ddlStates)
        Controls.Add(form)
        MyBase.OnInit(e)
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        Dim validId As Boolean = Formatting.IsValidQuerystring("id")
        Bindings.BindDropDownList(ddlStates, "GetStates", If(validId, Request.QueryString("id"), ""), "US")
        Bindings.SetLogo(imgLogo, "logo.gif")
        If validId Then
            Bindings.ShowMsg(Me, "You chose " & ddlStates.SelectedItem.Text & ".", False, ".")
        Else
            Bindings.ShowMsg(Me, "Give a numeric id, as in Default.aspx?id=2.", True, ".")
        End If
        MyBase.OnLoad(e)
    End Sub

End Class
