Imports System
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.IO

Public Class Bindings

    ''' <summary>
    ''' Inserts a new item at the given position. When the list is empty the position is forced to
    ''' 0, because Insert on an empty collection accepts only index 0, so an index of 3 on an empty
    ''' list becomes 0. A nonzero index beyond the current count of a non-empty list still throws.
    ''' </summary>
    Public Shared Sub AddDropDownListItem(ByVal ddl As DropDownList, ByVal val As String, ByVal text As String, Optional ByVal index As Integer = 0)
        If ddl.Items.Count = 0 Then index = 0
        Dim li As New ListItem
        li.Value = val
        li.Text = text
        ddl.Items.Insert(index, li)
    End Sub

    ''' <summary>
    ''' The current selection is cleared first. If no item has exactly this text, the list ends up
    ''' with nothing selected rather than keeping the old choice.
    ''' </summary>
    Public Shared Sub SelectItemByText(ByVal ddl As DropDownList, ByVal txt As String)
        ddl.ClearSelection()
        If Not ddl.Items.FindByText(txt) Is Nothing Then ddl.Items.FindByText(txt).Selected = True
    End Sub

    ''' <summary>
    ''' Same as SelectItemByText but matches on Value, so an unknown value also leaves nothing
    ''' selected.
    ''' </summary>
    Public Shared Sub SelectItemByValue(ByVal ddl As DropDownList, ByVal val As String)
        ddl.ClearSelection()
        If Not ddl.Items.FindByValue(val) Is Nothing Then ddl.Items.FindByValue(val).Selected = True
    End Sub

    ''' <summary>
    ''' Returns False only when some item already has this text and that item is not the selected
    ''' one. A new name or the currently chosen name is accepted: with items "A" and "B" and "A"
    ''' selected, "B" gives False while "A" and "C" give True.
    ''' </summary>
    Public Shared Function ValidName(ByVal ddl As DropDownList, ByVal txt As String) As Boolean
        Dim valid As Boolean = True
        If Not ddl.Items.FindByText(txt) Is Nothing Then
            If Not ddl.SelectedItem Is ddl.Items.FindByText(txt) Then valid = False
        End If
        Return valid
    End Function

    Sub DataBindDdl(ByVal ddl As DropDownList, ByVal strSp As String, ByVal conString As String, ByVal currentSelection As String, ByVal addItem As String, ByVal maxLength As Integer, ByVal ParamArray parameterValues() As Object)
        'does pre-seleciton existing in new box
        If currentSelection = "" And ddl.SelectedIndex > 0 Then currentSelection = ddl.SelectedItem.Value
        ' With no selection passed in, the selected value is kept only when SelectedIndex is above
        ' 0, so a blank top row at index 0 is never carried over. The selection is cleared before
        ' the items are rebound.
        ddl.ClearSelection()
        ' The reader is closed in Finally even if DataBind throws. If ExecuteReader itself throws,
        ' nothing is bound and the exception propagates.
        Dim dr As SqlDataReader = SqlHelper.ExecuteReader(conString, strSp, parameterValues)
        Try
            ddl.DataSource = dr
            ddl.DataBind()
        Finally
            If Not dr Is Nothing Then dr.Close()
        End Try
        ' The saved value is matched against the freshly bound rows before the blank row is added,
        ' so it can never select the blank row; the loop stops at the first match.
        If currentSelection <> "" Then
            Dim i As Integer
            For i = 0 To ddl.Items.Count - 1
                If ddl.Items(i).Value = currentSelection Then
                    ddl.Items(i).Selected = True
                    Exit For
                End If
            Next
        End If
        ' With an extra item, the top blank row gets value "-1" and the extra item, appended at
        ' the end, gets "0", which keeps the two apart. Without one, the blank row itself is "0".
        If addItem <> "" Then
            ddl.Items.Insert(0, "")
            ddl.Items(0).Value = "-1"
            ddl.Items.Add(addItem)
            ddl.Items.FindByText(addItem).Value = "0"
        Else
            ddl.Items.Insert(0, "")
            ddl.Items(0).Value = "0"
        End If
        ' Truncation runs last, so it also shortens the blank and extra rows. A maxLength of 0 or
        ' less leaves every text as is.
        If maxLength > 0 Then
            Dim c As Integer
            For c = 0 To ddl.Items.Count - 1
                ddl.Items(c).Text = Formatting.Truncate(ddl.Items(c).Text, maxLength)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Follows the same steps as DataBindDdl, but reads the connection string from the "sqlConn"
    ''' app setting and restores the selection through SelectItemByValue.
    ''' </summary>
    Public Shared Sub BindAddDropDownList(ByVal ddl As DropDownList, ByVal strSp As String, ByVal currentSelection As String, ByVal addItem As String, ByVal maxLength As Integer, ByVal ParamArray parameterValues() As Object)
        'does pre-seleciton existing in new box
        If currentSelection = "" And ddl.SelectedIndex > 0 Then currentSelection = ddl.SelectedItem.Value
        ddl.ClearSelection()
        Dim conString As String = System.Configuration.ConfigurationSettings.AppSettings("sqlConn")
        Dim dr As SqlDataReader = SqlHelper.ExecuteReader(conString, strSp, parameterValues)
        Try
            ddl.DataSource = dr
            ddl.DataBind()
        Finally
            If Not dr Is Nothing Then dr.Close()
        End Try
        ' The selection is restored before the rows are inserted at position 0. The inserts shift
        ' the selected item's index, but the item stays selected.
        If currentSelection <> "" Then SelectItemByValue(ddl, currentSelection)
        If addItem <> "" Then
            ddl.Items.Insert(0, "")
            ddl.Items(0).Value = "-1"
            ddl.Items.Add(addItem)
            ddl.Items.FindByText(addItem).Value = "0"
        Else
            ddl.Items.Insert(0, "")
            ddl.Items(0).Value = "0"
        End If
        If maxLength > 0 Then
            Dim c As Integer
            For c = 0 To ddl.Items.Count - 1
                ddl.Items(c).Text = Formatting.Truncate(ddl.Items(c).Text, maxLength)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Binds from the "sqlConn" setting and always puts a blank row valued "0" on top.
    ''' </summary>
    Public Shared Sub BindDropDownList(ByVal ddl As DropDownList, ByVal strSp As String, ByVal currentSelection As String, ByVal ParamArray parameterValues() As Object)
        'does pre-seleciton existing in new box
        If currentSelection = "" And ddl.SelectedIndex > 0 Then currentSelection = ddl.SelectedItem.Value
        ddl.ClearSelection()
        Dim conString As String = System.Configuration.ConfigurationSettings.AppSettings("sqlConn")
        Dim dr As SqlDataReader = SqlHelper.ExecuteReader(conString, strSp, parameterValues)
        Try
            ddl.DataSource = dr
            ddl.DataBind()
        Finally
            If Not dr Is Nothing Then dr.Close()
        End Try
        ' The blank row exists before the saved value is applied, so a saved value of "0" selects
        ' it.
        ddl.Items.Insert(0, "")
        ddl.Items(0).Value = "0"
        If currentSelection <> "" Then SelectItemByValue(ddl, currentSelection)
    End Sub

    ''' <summary>
    ''' Adds no extra rows. If the new rows no longer contain the saved value, nothing is selected.
    ''' </summary>
    Public Shared Sub BindDropDownListNoItem(ByVal ddl As DropDownList, ByVal strSp As String, ByVal currentSelection As String, ByVal ParamArray parameterValues() As Object)
        'does pre-seleciton existing in new box
        If currentSelection = "" And ddl.SelectedIndex > 0 Then currentSelection = ddl.SelectedItem.Value
        ddl.ClearSelection()
        Dim conString As String = System.Configuration.ConfigurationSettings.AppSettings("sqlConn")
        Dim dr As SqlDataReader = SqlHelper.ExecuteReader(conString, strSp, parameterValues)
        Try
            ddl.DataSource = dr
            ddl.DataBind()
        Finally
            If Not dr Is Nothing Then dr.Close()
        End Try
        If currentSelection <> "" Then SelectItemByValue(ddl, currentSelection)
    End Sub

    ''' <summary>
    ''' The extra item is placed on top with value "0" only if no bound row already has that text,
    ''' so it is not shown twice.
    ''' </summary>
    Public Shared Sub BindDropDownListWithItem(ByVal ddl As DropDownList, ByVal strSp As String, ByVal ExtraItemText As String, ByVal currentSelection As String, ByVal ParamArray parameterValues() As Object)
        'does pre-seleciton existing in new box
        If currentSelection = "" And ddl.SelectedIndex > 0 Then currentSelection = ddl.SelectedItem.Value
        ddl.ClearSelection()
        ddl.Items.Clear()
        Dim conString As String = System.Configuration.ConfigurationSettings.AppSettings("sqlConn")
        Dim dr As SqlDataReader = SqlHelper.ExecuteReader(conString, strSp, parameterValues)
        Try
            ddl.DataSource = dr
            ddl.DataBind()
        Finally
            If Not dr Is Nothing Then dr.Close()
        End Try
        If ddl.Items.FindByText(ExtraItemText) Is Nothing Then
            ddl.Items.Insert(0, ExtraItemText)
            ddl.Items(0).Value = "0"
        End If
        If currentSelection <> "" Then SelectItemByValue(ddl, currentSelection)
    End Sub

    ''' <summary>
    ''' Takes a ready-made ListItem and inserts it on top with its own text and value every time,
    ''' whatever the bound rows contain.
    ''' </summary>
    Public Shared Sub BindDropDownListWithItem(ByVal ddl As DropDownList, ByVal strSp As String, ByVal ExtraItemText As ListItem, ByVal currentSelection As String, ByVal ParamArray parameterValues() As Object)
        'does pre-seleciton existing in new box
        If currentSelection = "" And ddl.SelectedIndex > 0 Then currentSelection = ddl.SelectedItem.Value
        ddl.ClearSelection()
        ddl.Items.Clear()
        Dim conString As String = System.Configuration.ConfigurationSettings.AppSettings("sqlConn")
        Dim dr As SqlDataReader = SqlHelper.ExecuteReader(conString, strSp, parameterValues)
        Try
            ddl.DataSource = dr
            ddl.DataBind()
        Finally
            If Not dr Is Nothing Then dr.Close()
        End Try
        ' The item is inserted before the saved selection is restored, so the saved value can
        ' select it.
        ddl.Items.Insert(0, ExtraItemText)
        If currentSelection <> "" Then SelectItemByValue(ddl, currentSelection)
    End Sub

    ''' <summary>
    ''' Returns whether the item with this value is checked. A value not in the list gives False
    ''' instead of an error.
    ''' </summary>
    Public Shared Function CheckVal(ByVal ck As CheckBoxList, ByVal val As String) As Boolean
        Dim retVal As Boolean = False
        If Not ck.Items.FindByValue(val) Is Nothing Then
            retVal = ck.Items.FindByValue(val).Selected
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Returns the box's text only while the checkbox is ticked, so text typed while it is
    ''' unchecked is ignored.
    ''' </summary>
    Public Shared Function TbValue(ByVal ck As CheckBox, ByVal tb As TextBox) As String
        Dim retVal As String = ""
        If ck.Checked Then retVal = tb.Text
        Return retVal
    End Function

    ''' <summary>
    ''' Returns the checkbox state gated by the dependency, and is always False while the dependency
    ''' is unchecked.
    ''' </summary>
    Public Shared Function CheckCk(ByVal ck As CheckBox, ByVal dependency As CheckBox) As Boolean
        Dim retVal As Boolean = False
        If dependency.Checked Then retVal = ck.Checked
        Return retVal
    End Function

    ''' <summary>
    ''' Each item's Value is used as a column name in the reader's current row. The reader must
    ''' already sit on a row that has a column for every item, and a DBNull value makes
    ''' Convert.ToBoolean throw.
    ''' </summary>
    Public Shared Sub OptionLoop(ByVal ck As CheckBoxList, ByVal dr As SqlDataReader)
        For Each li As ListItem In ck.Items
            Dim datakey As String = li.Value
            li.Selected = Convert.ToBoolean(dr(datakey))
        Next
    End Sub

    ''' <summary>
    ''' Compares the text with each value's ToString and stops at the first match. An empty list of
    ''' values returns False, and each value must not be Nothing because ToString is called on it.
    ''' </summary>
    Public Shared Function EqualsAny(ByVal validateText As String, ByVal ParamArray compareValues As Object()) As Boolean
        Dim retVal As Boolean = False
        Dim i As Integer
        For i = 0 To compareValues.Length - 1
            If validateText = compareValues(i).ToString Then
                retVal = True
                Exit For
            End If
        Next
        Return retVal
    End Function

    ''' <summary>
    ''' Returns 0 for empty or non-numeric text instead of throwing, so "12.50" gives 12.5 and "abc"
    ''' gives 0. The string must not be Nothing, since its Length is read.
    ''' </summary>
    Shared Function Money(ByVal str As String) As Double
        Dim retVal As Double = 0
        If str.Length > 0 AndAlso IsNumeric(str) Then retVal = Convert.ToDouble(str)
        Return retVal
    End Function

    ''' <summary>
    ''' IsNumeric lets decimals through, but Integer.TryParse rejects them and leaves 0. So "42"
    ''' gives 42, while "3.7" and "99999999999" both give 0.
    ''' </summary>
    Shared Function [Int](ByVal str As String) As Integer
        Dim retVal As Integer = 0
        If str.Length > 0 AndAlso IsNumeric(str) Then Integer.TryParse(str, retVal)
        Return retVal
    End Function

    ''' <summary>
    ''' The TextBox overloads apply the same rules to the box's Text.
    ''' </summary>
    Shared Function Money(ByVal tb As TextBox) As Double
        Dim retVal As Double = 0
        If tb.Text.Length > 0 AndAlso IsNumeric(tb.Text) Then retVal = Convert.ToDouble(tb.Text)
        Return retVal
    End Function

    Shared Function [Int](ByVal tb As TextBox) As Integer
        Dim retVal As Integer = 0
        If tb.Text.Length > 0 AndAlso IsNumeric(tb.Text) Then Integer.TryParse(tb.Text, retVal)
        Return retVal
    End Function

    ''' <summary>
    ''' A path containing "://" is used as an absolute URL, with an onerror handler that hides the
    ''' image in the browser if it fails to load. Any other path must exist as a file under
    ''' ~/Companies/Logos. An empty or Nothing path hides the image.
    ''' </summary>
    Shared Sub SetLogo(ByVal img As Image, ByVal path As String)
        If path <> Nothing Then
            If path.IndexOf("://") > -1 Then
                img.ImageUrl = path
                img.Visible = True
                img.Attributes.Add("onerror", "this.style.display='none';")
            Else
                ' MapPath turns the app-relative path into a physical one so File.Exists can check
                ' it before the image is shown.
                If File.Exists(HttpContext.Current.Server.MapPath("~/Companies/Logos/" & path)) Then
                    img.ImageUrl = "~/Companies/Logos/" & path
                    img.Visible = True
                Else
                    img.Visible = False
                End If
            End If
        Else
            img.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Acts only when the page has a control with ID "ValidationSummary1", which it switches to
    ''' inline display with no message box.
    ''' </summary>
    Shared Sub ShowErrors(ByVal p As Page)
        If Not p.FindControl("ValidationSummary1") Is Nothing Then
            Dim summary As ValidationSummary = CType(p.FindControl("ValidationSummary1"), ValidationSummary)
            summary.ShowSummary = True
            summary.ShowMessageBox = False
        End If
    End Sub

    ''' <summary>
    ''' Shows the label and replaces its text with a one-row table holding an info or error icon,
    ''' the message in an "errormsg" cell and a spacer image. relpath prefixes every image path, and
    ''' the default "../.." fits pages two folders deep. The message goes into the HTML as given.
    ''' </summary>
    Shared Sub SetMsg(ByVal lbl As Label, ByVal msg As String, Optional ByVal isError As Boolean = False, _
                                Optional ByVal relpath As String = "../..")
        lbl.Visible = True
        Dim gif As String = "<img hspace=""10"" src=""" & relpath & "/images/clear.gif"">"
        Dim icon As String = "<img src=""" & relpath & "/images/infoicon.gif"">"
        If isError Then icon = "<img src=""" & relpath & "/images/error.gif""> "
        lbl.Text = "<table><tr><td valign=""top"">" & icon & _
                            "</td><td class=""errormsg"">" & msg & "</td><td>" & gif & "</td></tr></table>"
    End Sub

    ''' <summary>
    ''' Builds the same markup as SetMsg but writes it to the page's "lblMessage" label. A page
    ''' without that control is left unchanged.
    ''' </summary>
    Shared Sub ShowMsg(ByVal p As Page, ByVal msg As String, Optional ByVal isError As Boolean = False, _
                    Optional ByVal relpath As String = "../..")
        If Not p.FindControl("lblMessage") Is Nothing Then
            Dim lbl As Label = CType(p.FindControl("lblMessage"), Label)
            lbl.Visible = True
            Dim gif As String = "<img hspace=""10"" src=""" & relpath & "/images/clear.gif"">"
            Dim icon As String = "<img src=""" & relpath & "/images/infoicon.gif""> "
            If isError Then icon = "<img src=""" & relpath & "/images/error.gif""> "
            lbl.Text = "<table><tr><td valign=""top"">" & icon & _
                            "</td><td class=""errormsg"">" & msg & "</td><td>" & gif & "</td></tr></table>"
        End If
    End Sub

    ''' <summary>
    ''' Convert.ToString gives "True" or "False", so the list's values must be spelled that way.
    ''' When no item matches, the existing selection stays.
    ''' </summary>
    Shared Sub SetBoolRbl(ByVal rbl As RadioButtonList, ByVal boolVal As Boolean)
        Dim boolStr As String = Convert.ToString(boolVal)
        If Not rbl.Items.FindByValue(boolStr) Is Nothing Then
            rbl.ClearSelection()
            rbl.Items.FindByValue(boolStr).Selected = True
        End If
    End Sub

    ''' <summary>
    ''' Unlike SelectItemByValue, an unmatched value here leaves the current selection in place.
    ''' </summary>
    Shared Sub SetRadio(ByVal rbl As RadioButtonList, ByVal var As String)
        If Not rbl.Items.FindByValue(var) Is Nothing Then
            rbl.ClearSelection()
            rbl.Items.FindByValue(var).Selected = True
        End If
    End Sub

    ''' <summary>
    ''' Returns the selected value only if it is numeric and differs from notValue, and otherwise
    ''' returns defValue. With notValue "-1", a selected "-1" gives "0" and a selected "7" gives
    ''' "7"; an empty list also gives defValue.
    ''' </summary>
    Shared Function GetDdlValue(ByVal ddl As DropDownList, ByVal notValue As String, Optional ByVal defValue As String = "0") As String
        Dim retVal As String = defValue
        If ddl.Items.Count > 0 Then
            Dim selectedValue As String = ddl.SelectedItem.Value
            If IsNumeric(selectedValue) And selectedValue <> notValue Then retVal = selectedValue
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' True only for whole numbers in Integer range at or above minVal, which defaults to -2. So
    ''' "-1" passes, while "-3" and "2.5" fail.
    ''' </summary>
    Shared Function ValidInteger(ByVal str As String, Optional ByVal minVal As Integer = -2) As Boolean
        Dim retVal As Boolean = False
        If IsNumeric(str) Then
            Dim i As Integer
            If Integer.TryParse(str, i) AndAlso i >= minVal Then retVal = True
        End If
        Return retVal
    End Function

End Class
