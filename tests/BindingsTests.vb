''' <summary>
''' Tests of the Bindings helpers on Web Forms controls built in memory, with no page request or
''' database behind them. States() builds a fresh three-item list for each test that needs one. Its
''' third value "x" is deliberately not numeric, so the selection and GetDdlValue tests can check
''' what happens with a value that is not a number. ShowErrors and ShowMsg are each called first on
''' a bare Page without the control they look for, then on one with it, so the first call only has
''' to not throw.
''' </summary>
Public Class BindingsTests

    Private Shared Function States() As DropDownList
        Dim ddl As New DropDownList
        ddl.Items.Add(New ListItem("Ohio", "1"))
        ddl.Items.Add(New ListItem("Iowa", "2"))
        ddl.Items.Add(New ListItem("Utah", "x"))
        Return ddl
    End Function

    <Fact>
    Public Sub AddDropDownListItemInsertsAtPositionOrTopWhenEmpty()
        Dim ddl = States()
        Bindings.AddDropDownListItem(ddl, "9", "Maine", 2)
        Assert.Equal("Maine", ddl.Items(2).Text)
        Assert.Equal("9", ddl.Items(2).Value)
        Dim empty As New DropDownList
        ' The position 3 is past the end of an empty list, yet the item lands at index 0 instead
        ' of raising an out-of-range error.
        Bindings.AddDropDownListItem(empty, "9", "Maine", 3)
        Assert.Equal("Maine", empty.Items(0).Text)
    End Sub

    <Fact>
    Public Sub SelectItemByTextOrValueSelectsTheMatchOnly()
        Dim ddl = States()
        Bindings.SelectItemByText(ddl, "Iowa")
        Assert.Equal(1, ddl.SelectedIndex)
        Bindings.SelectItemByValue(ddl, "x")
        Assert.Equal("Utah", ddl.SelectedItem.Text)
        ' "7" matches no value, so the earlier selection of Utah is cleared as well, leaving no
        ' item selected.
        Bindings.SelectItemByValue(ddl, "7")
        Assert.False(ddl.Items.Cast(Of ListItem).Any(Function(li) li.Selected))
    End Sub

    <Fact>
    Public Sub ValidNameRejectsTheTextOfAnotherItem()
        Dim ddl = States()
        ' Iowa is selected here, so it counts as the item being edited.
        ddl.Items(1).Selected = True
        ' The selected item's own text and a text absent from the list both pass; only Ohio, the
        ' text of another item, is refused.
        Assert.True(Bindings.ValidName(ddl, "Iowa"))
        Assert.True(Bindings.ValidName(ddl, "Texas"))
        Assert.False(Bindings.ValidName(ddl, "Ohio"))
    End Sub

    <Fact>
    Public Sub CheckValTbValueAndCheckCkFollowTheTicks()
        Dim ckl As New CheckBoxList
        ckl.Items.Add(New ListItem("Fax", "fax"))
        ckl.Items(0).Selected = True
        Assert.True(Bindings.CheckVal(ckl, "fax"))
        Assert.False(Bindings.CheckVal(ckl, "mail"))
        Dim ck As New CheckBox, dependency As New CheckBox, tb As New TextBox With {.Text = "555"}
        ' TbValue gives the text box's text only while ck is ticked, and "" otherwise.
        Assert.Equal("", Bindings.TbValue(ck, tb))
        ck.Checked = True
        Assert.Equal("555", Bindings.TbValue(ck, tb))
        ' Although ck is ticked, CheckCk stays False until the dependency box is ticked too.
        Assert.False(Bindings.CheckCk(ck, dependency))
        dependency.Checked = True
        Assert.True(Bindings.CheckCk(ck, dependency))
    End Sub

    <Fact>
    Public Sub EqualsAnyComparesWithEveryValue()
        ' The string "2" equals the integer 2 here, so values of different types can match.
        Assert.True(Bindings.EqualsAny("2", "1", 2))
        Assert.False(Bindings.EqualsAny("3", "1", 2))
    End Sub

    <Fact>
    Public Sub MoneyAndIntGiveZeroWhenEmptyOrNotNumeric()
        Assert.Equal(12.5, Bindings.Money("12.5"))
        Assert.Equal(0.0, Bindings.Money(""))
        Assert.Equal(0.0, Bindings.Money(New TextBox With {.Text = "abc"}))
        Assert.Equal(7, Bindings.Int(New TextBox With {.Text = "7"}))
        ' Int accepts only a plain whole number: a letter prefix, a decimal point and a thousands
        ' separator each give 0.
        Assert.Equal(0, Bindings.Int("x7"))
        Assert.Equal(0, Bindings.Int("12.5"))
        Assert.Equal(0, Bindings.Int(New TextBox With {.Text = "1,000"}))
    End Sub

    <Fact>
    Public Sub SetLogoShowsAUrlAndHidesWithoutAName()
        Dim img As New Image
        Bindings.SetLogo(img, "http://localhost/logo.gif")
        Assert.Equal("http://localhost/logo.gif", img.ImageUrl)
        Assert.True(img.Visible)
        ' The onerror script hides the image in the browser when its URL fails to load.
        Assert.Equal("this.style.display='none';", img.Attributes("onerror"))
        Bindings.SetLogo(img, "")
        Assert.False(img.Visible)
    End Sub

    <Fact>
    Public Sub ShowErrorsTurnsOnTheSummaryWhenThePageHasOne()
        Dim p As New Page
        ' No ValidationSummary1 is on the page yet; this call passes as long as it does not throw.
        Bindings.ShowErrors(p)
        Dim summary As New ValidationSummary With {.ID = "ValidationSummary1", .ShowSummary = False, .ShowMessageBox = True}
        p.Controls.Add(summary)
        Bindings.ShowErrors(p)
        Assert.True(summary.ShowSummary)
        Assert.False(summary.ShowMessageBox)
    End Sub

    <Fact>
    Public Sub SetMsgAndShowMsgWriteTheMessage()
        Dim lbl As New Label With {.Visible = False}
        Bindings.SetMsg(lbl, "Saved")
        Assert.True(lbl.Visible)
        ' With no prefix argument, SetMsg roots the icon path at ../../.
        Assert.Contains("<img src=""../../images/infoicon.gif"">", lbl.Text)
        Assert.Contains("<td class=""errormsg"">Saved</td>", lbl.Text)
        Dim p As New Page
        ' With no lblMessage on the page, ShowMsg has nothing to write to and must simply not
        ' throw.
        Bindings.ShowMsg(p, "Failed", True, "..")
        Dim msg As New Label With {.ID = "lblMessage"}
        p.Controls.Add(msg)
        Bindings.ShowMsg(p, "Failed", True, "..")
        ' The prefix ".." given to ShowMsg becomes the start of the icon path, and isError picks
        ' error.gif over infoicon.gif.
        Assert.Contains("<img src=""../images/error.gif"">", msg.Text)
        Assert.Contains("<td class=""errormsg"">Failed</td>", msg.Text)
    End Sub

    <Fact>
    Public Sub SetBoolRblAndSetRadioSelectAnItemThatIsThere()
        Dim rbl As New RadioButtonList
        rbl.Items.Add("True")
        rbl.Items.Add("False")
        rbl.Items.Add("Maybe")
        Bindings.SetBoolRbl(rbl, False)
        Assert.Equal("False", rbl.SelectedValue)
        Bindings.SetRadio(rbl, "Maybe")
        Assert.Equal("Maybe", rbl.SelectedValue)
        ' "Never" is not in the list, so the earlier selection of Maybe stays.
        Bindings.SetRadio(rbl, "Never")
        Assert.Equal("Maybe", rbl.SelectedValue)
    End Sub

    <Fact>
    Public Sub GetDdlValueFallsBackToTheDefault()
        ' An empty list gives the default "0".
        Assert.Equal("0", Bindings.GetDdlValue(New DropDownList, "-1"))
        Dim ddl = States()
        ' A fresh DropDownList reports its first item as selected, so "1" comes back.
        Assert.Equal("1", Bindings.GetDdlValue(ddl, "-1"))
        ' The selected value "1" equals the second argument, so the third argument "5" is returned
        ' in its place.
        Assert.Equal("5", Bindings.GetDdlValue(ddl, "1", "5"))
        ddl.SelectedIndex = 2
        ' The non-numeric value "x" falls back to "0".
        Assert.Equal("0", Bindings.GetDdlValue(ddl, "-1"))
    End Sub

    <Fact>
    Public Sub ValidIntegerNeedsANumberOfAtLeastMinVal()
        ' A value equal to the minimum passes; one below it, a non-number and a decimal all fail.
        Assert.True(Bindings.ValidInteger("3", 3))
        Assert.False(Bindings.ValidInteger("2", 3))
        Assert.False(Bindings.ValidInteger("abc"))
        Assert.False(Bindings.ValidInteger("12.5"))
    End Sub

End Class
