Imports System.Configuration
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data

Public Class SqlBindingsTests

    ' The SQL Server stand-in, on the port that App.config's sqlConn names.
    Shared Sub New()
        Call New SqlServer.SqlServer(14330, "data.xml").Start()
    End Sub

    Private Shared Function StatesList() As DropDownList
        Return New DropDownList With {.DataTextField = "StateName", .DataValueField = "StateID"}
    End Function

    ' value=text of each item, * behind the selected ones.
    Private Shared Function Items(ByVal ddl As ListControl) As String
        Return String.Join(",", ddl.Items.Cast(Of ListItem).Select(Function(li) li.Value & "=" & li.Text & If(li.Selected, "*", "")))
    End Function

    <Fact>
    Public Sub BindDropDownListPutsABlankOnTopAndKeepsTheSelection()
        Dim ddl = StatesList()
        Bindings.BindDropDownList(ddl, "GetStates", "1", "US")
        ' GetStates for "US" gives Iowa before Ohio, so its rows come sorted by name; a blank with
        ' value 0 goes on top.
        Assert.Equal("0=,2=Iowa,1=Ohio*", Items(ddl))
        Bindings.BindDropDownList(ddl, "GetStates", "", "US")
        ' Binding again with "" as the selection leaves Ohio selected.
        Assert.Equal("0=,2=Iowa,1=Ohio*", Items(ddl))
    End Sub

    <Fact>
    Public Sub BindAddDropDownListAddsBlankAndAddNewAndTruncates()
        Dim ddl = StatesList()
        Bindings.BindAddDropDownList(ddl, "GetStates", "4", "Add new", 8, "CA")
        ' The blank item gets -1 and "Add new" goes last with 0; "Prince Edward Island" cut at 8
        ' characters backs up to the space, giving "Prince...".
        Assert.Equal("-1=,3=Alberta,4=Prince...*,0=Add new", Items(ddl))
    End Sub

    <Fact>
    Public Sub DataBindDdlTakesTheConnectionString()
        Dim ddl = StatesList()
        Call New Bindings().DataBindDdl(ddl, "GetStates", ConfigurationManager.AppSettings("sqlConn"), "3", "", 0, "CA")
        Assert.Equal("0=,3=Alberta*,4=Prince Edward Island", Items(ddl))
    End Sub

    <Fact>
    Public Sub BindDropDownListNoItemAddsNothing()
        Dim ddl = StatesList()
        Bindings.BindDropDownListNoItem(ddl, "GetAllStates", "2")
        ' GetAllStates returns all four states in ID order, and this binder adds no blank item.
        Assert.Equal("1=Ohio,2=Iowa*,3=Alberta,4=Prince Edward Island", Items(ddl))
    End Sub

    <Fact>
    Public Sub BindDropDownListWithItemAddsTheExtraItemFirst()
        Dim ddl = StatesList()
        Bindings.BindDropDownListWithItem(ddl, "GetStates", "Iowa", "", "US")
        ' The list is rebuilt on each call rather than appended to; this first call adds no extra
        ' item and selects nothing.
        Assert.Equal("2=Iowa,1=Ohio", Items(ddl))
        Bindings.BindDropDownListWithItem(ddl, "GetStates", "All", "1", "US")
        Assert.Equal("0=All,2=Iowa,1=Ohio*", Items(ddl))
        Bindings.BindDropDownListWithItem(ddl, "GetStates", New ListItem("Any", "-1"), "3", "CA")
        ' A ListItem argument is added with its own value, -1, not 0.
        Assert.Equal("-1=Any,3=Alberta*,4=Prince Edward Island", Items(ddl))
    End Sub

    <Fact>
    Public Sub OptionLoopTicksFromTheReadersRow()
        Dim ckl As New CheckBoxList
        ckl.Items.Add(New ListItem("Fax", "fax"))
        ckl.Items.Add(New ListItem("Mail", "mail"))
        ckl.Items(1).Selected = True
        ' GetOptions with 1 returns a row, and dr.Read() must move onto it before OptionLoop reads
        ' its columns.
        Using dr As SqlDataReader = SqlHelper.ExecuteReader(ConfigurationManager.AppSettings("sqlConn"), "GetOptions", 1)
            Assert.True(dr.Read())
            Bindings.OptionLoop(ckl, dr)
        End Using
        ' The ticks follow the row: fax is ticked and the earlier tick on mail is cleared.
        Assert.Equal("fax=Fax*,mail=Mail", Items(ckl))
    End Sub

    <Fact>
    Public Sub AnUnknownProcedureThrowsSqlException()
        Dim ex = Assert.Throws(Of SqlException)(Sub() Bindings.BindDropDownList(StatesList(), "NoSuchProc", ""))
        Assert.Equal("Could not find stored procedure 'NoSuchProc'.", ex.Errors(0).Message)
    End Sub

End Class
