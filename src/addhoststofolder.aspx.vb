Imports Telerik.Web.UI
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Text
Imports Ganss.XSS
Imports System.Web.UI.HtmlControls
Imports Passwordstate

''' <summary>
''' Page that searches hosts by name, host type, operating systems, site and three extra flags, then
''' links the hosts selected in RadGrid1 to the folder whose ID Page_Load keeps in
''' Session("FolderHostID"). AddButton_Click and ReturnButton_Click read that ID, and the search
''' filter persists between requests in Session("HostFilter").
''' </summary>
Public Class hosts_addhoststofolder
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents litHead As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents RadCodeBlock1 As Global.Telerik.Web.UI.RadCodeBlock
    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents RadScriptManager1 As Global.Telerik.Web.UI.RadScriptManager
    Protected WithEvents RadFilter1 As Global.Telerik.Web.UI.RadFilter
    Protected WithEvents RadAjaxManager1 As Global.Telerik.Web.UI.RadAjaxManager
    Protected WithEvents HostName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents HostTypes As Global.Telerik.Web.UI.RadComboBox
    Protected WithEvents OperatingSystems As Global.Telerik.Web.UI.RadComboBox
    Protected WithEvents Sites As Global.Telerik.Web.UI.RadComboBox
    ''' <summary>
    ''' Items 0, 1 and 2 are read by position in NeedDataSource, SetHostsFilter and
    ''' UpdateGridSearchData, so the list must keep at least three items in the same order.
    ''' </summary>
    Protected WithEvents AdditionalFilters As Global.System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents SearchButton As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents RadGrid1 As Global.Telerik.Web.UI.RadGrid
    Protected WithEvents ReturnButton As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents AddButton As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents GridActionsComboBox As Global.Telerik.Web.UI.RadComboBox
    Protected WithEvents GridActions As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents MainPanel As Global.Telerik.Web.UI.RadAjaxPanel
    Protected WithEvents outerPageContainer As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''Gets the strongly typed wrapper for this specific application's default Profile.
    '''</summary>
    Protected ReadOnly Property Profile() As Global.System.Web.Profile.DefaultProfile
        Get
            Return CType(Context.Profile, Global.System.Web.Profile.DefaultProfile)
        End Get
    End Property

    '''<summary>
    '''Gets the strongly typed application instance.
    '''</summary>
    Protected Shadows ReadOnly Property ApplicationInstance() As ASP.global_asax
        Get
            Return CType(Context.ApplicationInstance, ASP.global_asax)
        End Get
    End Property

    ''' <summary>
    ''' Setup runs only on the first request; postbacks rely on the controls' own state. Lists are
    ''' filled before Sites.SelectedValue is assigned, so that value must already exist as an item.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not Page.IsPostBack Then

            Common.QuerySessionStatus(Page.Request.Url.AbsolutePath)
            litHead.Text = Environment.NewLine & Common.ReturnCSSStyling()

            ' Settings are keyed by "Hosts" and the screen resolution in session, the same key
            ' GridActionsComboBox_SelectedIndexChanged saves under.
            GridSetting.LoadGridSettings("Hosts", Session("ScreenResolution"), RadGrid1)

            ' Coming from the navigation tree, the folder is the query-string HostID; otherwise it
            ' is Session("HostID"), which this page resets to the folder ID before leaving.
            If Request.QueryString("NavigatedFrom") = "HostsNavTree" Then
                Session("FolderHostID") = Request.QueryString("HostID")
            Else
                Session("FolderHostID") = Session("HostID")
            End If

            ' Find Site for folderID - want to default select, and disable control
            Dim selectedSiteID As Integer = Host.QueryHostSiteID(Session("FolderHostID"))

            QuerySites()
            QueryHostTypes()
            ' An empty host type loads every operating system, which matches the "All Host Types"
            ' item selected by QueryHostTypes.
            QueryOperatingSystems("")

            HostName.Focus()

            ' The site is fixed to the folder's own site and locked, so the Sites.SelectedValue
            ' passed to every QueryHosts call cannot be changed by the user.
            Sites.SelectedValue = selectedSiteID
            Sites.Enabled = False

            ' On a passive node, adding and grid-layout actions are blocked; OnClientClick is
            ' cleared as well, so no client script runs from the disabled link.
            If Session("PassiveNode") = True Then
                GridActionsComboBox.Enabled = False
                AddButton.Enabled = False
                AddButton.OnClientClick = Nothing
                AddButton.CssClass = "stLink_Disabled"
            End If

        End If

    End Sub

    ''' <summary>
    ''' Database rows are inserted at increasing indexes to keep their order, then two fixed items
    ''' are pushed in front. For example, rows A (ID 5) and B (ID 7) give: All (""), Internal ("0"),
    ''' A ("5"), B ("7"). The "All" selection is overridden by Page_Load.
    ''' </summary>
    Public Sub QuerySites()

        Dim currentIndex As Integer = 0

        Dim dt As DataTable
        Dim item As RadComboBoxItem

        Dim passingSites() As String = {""}

        dt = SiteLocation.QuerySiteLocations(passingSites)

        For Each dr As DataRow In dt.Rows

            item = New RadComboBoxItem
            item.Text = dr("SiteLocation").ToString
            item.Value = dr("SiteID")
            Sites.Items.Insert(currentIndex, item)

            currentIndex = currentIndex + 1

        Next

        Dim allSites As New RadComboBoxItem
        allSites.Text = "-- All Site Locations --"
        allSites.Value = ""
        allSites.Selected = True
        Sites.Items.Insert(0, allSites)

        Dim internalSite As New RadComboBoxItem
        internalSite.Text = "Internal"
        internalSite.Value = "0"
        Sites.Items.Insert(1, internalSite)

        Sites.DataBind()

        dt.Dispose()

    End Sub

    ''' <summary>
    ''' Each selected row's HostID data key is linked to the folder, so HostID must be among the
    ''' grid's data keys. With no rows selected the user gets an alert; otherwise Session("HostID")
    ''' is pointed back at the folder and the client function HostAdded receives the folder ID.
    ''' </summary>
    Protected Sub AddButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AddButton.Click

        Dim numberOfSelectedItems As Integer = 0

        For Each gvr As GridDataItem In RadGrid1.SelectedItems

            Host.AddTreeViewStateRecord(gvr.GetDataKeyValue("HostID"), CInt(Session("FolderHostID")))

            numberOfSelectedItems = numberOfSelectedItems + 1

        Next

        If numberOfSelectedItems = 0 Then

            RadAjaxManager1.Alert("You did not select any Host records.")

        Else

            Session("HostID") = Session("FolderHostID")

            Dim jsScript As String = "HostAdded('" & Session("FolderHostID") & "');"

            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "CloseWindow", jsScript, True)

        End If

    End Sub

    ''' <summary>
    ''' With no host types found, the page and method are recorded in Session("FunctionCall") and a
    ''' redirect is issued with endResponse False, so execution continues and "All Host Types" is
    ''' still added. Rows keep database order; the empty-valued "All" item goes first and is
    ''' selected.
    ''' </summary>
    Public Sub QueryHostTypes()

        Dim currentIndex As Integer = 0

        Dim dt As DataTable
        Dim item As RadComboBoxItem

        Dim passingHostTypes() As String = {""}

        dt = HostType.QueryHostTypes(passingHostTypes)

        If dt.Rows.Count = 0 Then
            HttpContext.Current.Session("FunctionCall") = "Page = " & Page.Request.Url.AbsolutePath & ", Method = " & System.Reflection.MethodInfo.GetCurrentMethod.Name
            Response.Redirect("/error/recordnotfound.aspx", False)
        Else
            For Each dr As DataRow In dt.Rows

                item = New RadComboBoxItem
                item.Text = dr("HostType").ToString
                item.Value = dr("HostTypeID").ToString
                HostTypes.Items.Insert(currentIndex, item)
                currentIndex = currentIndex + 1

            Next
        End If

        dt.Dispose()

        Dim newItem As New RadComboBoxItem
        newItem.Text = "All Host Types"
        newItem.Value = ""
        newItem.Selected = True
        HostTypes.Items.Insert(0, newItem)

    End Sub

    ''' <summary>
    ''' The list is cleared first, so repeated calls from HostTypes_SelectedIndexChanged do not pile
    ''' up items. Text and value are both the OS name. Duplicates are skipped only when adjacent:
    ''' Windows, Windows, Linux gives two items, while Windows, Linux, Windows gives three.
    ''' </summary>
    Public Sub QueryOperatingSystems(ByVal HostTypeID As String)

        Dim currentIndex As Integer = 0
        Dim dt As DataTable
        Dim item As RadComboBoxItem
        Dim previousOperatingSystem As String = ""

        OperatingSystems.Items.Clear()
        dt = Passwordstate.OperatingSystem.QueryOperatingSystems(HostTypeID, "")

        If dt.Rows.Count = 0 Then
            HttpContext.Current.Session("FunctionCall") = "Page = " & Page.Request.Url.AbsolutePath & ", Method = " & System.Reflection.MethodInfo.GetCurrentMethod.Name
            Response.Redirect("/error/recordnotfound.aspx", False)
        Else
            For Each dr As DataRow In dt.Rows

                If previousOperatingSystem <> dr("OperatingSystem").ToString Then
                    item = New RadComboBoxItem
                    item.Text = dr("OperatingSystem").ToString
                    item.Value = dr("OperatingSystem").ToString
                    OperatingSystems.Items.Insert(currentIndex, item)
                    currentIndex = currentIndex + 1
                End If
                previousOperatingSystem = dr("OperatingSystem").ToString

            Next
        End If

        dt.Dispose()

    End Sub

    ''' <summary>
    ''' "0" turns paging off and "Save" keeps the current page size. Any other value must be a
    ''' numeric string, because CInt makes it the new page size. For example, "50" enables paging
    ''' with 50 rows and saves 50. "Save" with PageSize 25 saves 25, and "0" saves 0.
    ''' </summary>
    Protected Sub GridActionsComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As Telerik.Web.UI.RadComboBoxSelectedIndexChangedEventArgs) Handles GridActionsComboBox.SelectedIndexChanged

        Dim selectedValue As String = GridActionsComboBox.SelectedValue

        If selectedValue = "0" Then
            RadGrid1.AllowPaging = False
        ElseIf selectedValue = "Save" Then
            selectedValue = CStr(RadGrid1.PageSize)
        Else
            RadGrid1.AllowPaging = True
            RadGrid1.PageSize = CInt(selectedValue)
        End If

        GridSetting.SaveGridSettings("Hosts", Session("ScreenResolution"), RadGrid1, CInt(selectedValue))

        ' Rebind Grid
        RadGrid1.CurrentPageIndex = 0
        ' Returning to the first page avoids an index past the end after a page size change.
        ' Rebind raises NeedDataSource to reload the rows.
        RadGrid1.Rebind()

        ' Set ComboBox back to Original Selected State
        GridActionsComboBox.SelectedValue = "Grid Layout Actions..."

        Dim jscript As String = "displayPopupMessage('Grid Settings Successfully Saved.');"

        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "runJavaScript", jscript, True)

    End Sub

    ''' <summary>
    ''' Notes is read from the row's data keys, so it must be one of the grid's data keys. Non-empty
    ''' notes are passed through HtmlSanitizer before becoming the tooltip text; empty notes leave
    ''' the tooltip untouched.
    ''' </summary>
    Protected Sub RadGrid1_ItemDataBound(ByVal sender As Object, ByVal e As GridItemEventArgs) Handles RadGrid1.ItemDataBound

        If TypeOf e.Item Is GridDataItem Then

            Dim GridDataItem As GridDataItem = CType(e.Item, GridDataItem)

            Dim Notes As String = GridDataItem.OwnerTableView.DataKeyValues(GridDataItem.ItemIndex)("Notes").ToString

            If Notes <> "" Then
                Dim RadToolTip1 As RadToolTip = CType(GridDataItem.FindControl("RadToolTip1"), RadToolTip)
                Dim sanitizer As HtmlSanitizer = New HtmlSanitizer(Nothing, Nothing, Nothing, Nothing, Nothing)
                RadToolTip1.Text = sanitizer.Sanitize(Notes, "", Nothing)
            End If
        End If

    End Sub

    ''' <summary>
    ''' With a saved filter, the controls are restored from the "¿"-separated string written by
    ''' SetHostsFilter: 0 name, 1 host type text, 2 comma-joined OS names, 3 to 5 the flags; field 6
    ''' is not read here. For example, "web¿All Host Types¿Linux,Windows¿True¿False¿False¿False"
    ''' sets the name to web, checks Linux and Windows, and ticks flag 0. Without a saved filter,
    ''' the current control values are used.
    ''' </summary>
    Protected Sub RadGrid1_NeedDataSource(ByVal source As Object, ByVal e As Telerik.Web.UI.GridNeedDataSourceEventArgs) Handles RadGrid1.NeedDataSource

        If Session("HostFilter") <> "" Then

            ' Read filter out of session object, and set filter related controls
            Dim filterValues As String() = Session("HostFilter").ToString.Split("¿"c)

            HostName.Text = filterValues(0)
            ' The saved type text must match an item loaded by QueryHostTypes, since
            ' FindItemByText's result is used directly; the same holds for each OS name below.
            HostTypes.SelectedValue = HostTypes.FindItemByText(filterValues(1)).Value

            AdditionalFilters.Items(0).Selected = CBool(filterValues(3))
            AdditionalFilters.Items(1).Selected = CBool(filterValues(4))
            AdditionalFilters.Items(2).Selected = CBool(filterValues(5))

            ' need to loop through the OperatingSystem checked items, because it is a comma delimited list
            If filterValues(2) <> "" Then

                Dim ArrayOfOperatingSystems As String() = filterValues(2).Split(","c)

                For Each item As String In ArrayOfOperatingSystems
                    OperatingSystems.FindItemByText(item).Checked = True
                Next

                ' Setup Operating System control
                Dim strOperatingSystems As New System.Text.StringBuilder
                ' oIndex counts from 1, and the item whose index equals the count is appended
                ' without a comma. Checked Linux and Windows therefore give "Linux,Windows", and
                ' nothing checked gives "".
                Dim oIndex As Integer = 1
                Dim oCollection As IList(Of RadComboBoxItem) = OperatingSystems.CheckedItems
                If oCollection.Count <> 0 Then
                    For Each item As RadComboBoxItem In oCollection
                        If oIndex <> oCollection.Count Then
                            strOperatingSystems.Append(item.Text & ",")
                        Else
                            strOperatingSystems.Append(item.Text)
                        End If
                        oIndex = oIndex + 1
                    Next
                End If

                ' The host type is passed by its text, not its ID, and each flag is passed as
                ' "True" or "False".
                RadGrid1.DataSource = Host.QueryHosts("", HostName.Text, HostTypes.SelectedItem.Text, strOperatingSystems.ToString, CStr(AdditionalFilters.Items(0).Selected), CStr(AdditionalFilters.Items(1).Selected), CStr(AdditionalFilters.Items(2).Selected), CStr(False), Sites.SelectedValue)
            Else
                RadGrid1.DataSource = Host.QueryHosts("", HostName.Text, HostTypes.SelectedItem.Text, "", CStr(AdditionalFilters.Items(0).Selected), CStr(AdditionalFilters.Items(1).Selected), CStr(AdditionalFilters.Items(2).Selected), CStr(False), Sites.SelectedValue)
            End If

        Else

            ' Setup Operating System control
            Dim strOperatingSystems As New System.Text.StringBuilder
            ' Same comma joining of checked operating systems as in the restored-filter branch.
            Dim oIndex As Integer = 1
            Dim oCollection As IList(Of RadComboBoxItem) = OperatingSystems.CheckedItems
            If oCollection.Count <> 0 Then
                For Each item As RadComboBoxItem In oCollection
                    If oIndex <> oCollection.Count Then
                        strOperatingSystems.Append(item.Text & ",")
                    Else
                        strOperatingSystems.Append(item.Text)
                    End If
                    oIndex = oIndex + 1
                Next
            End If

            RadGrid1.DataSource = Host.QueryHosts("", HostName.Text, HostTypes.SelectedItem.Text, strOperatingSystems.ToString, CStr(AdditionalFilters.Items(0).Selected), CStr(AdditionalFilters.Items(1).Selected), CStr(AdditionalFilters.Items(2).Selected), CStr(False), Sites.SelectedValue)

        End If

    End Sub

    ''' <summary>
    ''' Field order must match the indexes NeedDataSource reads back. The OS list is built the same
    ''' way as elsewhere, and the host name is also kept separately in Session("HostName").
    ''' </summary>
    Public Sub SetHostsFilter()

        ' Setup Operating System control
        Dim strOperatingSystems As New System.Text.StringBuilder
        Dim oIndex As Integer = 1
        Dim oCollection As IList(Of RadComboBoxItem) = OperatingSystems.CheckedItems
        If oCollection.Count <> 0 Then
            For Each item As RadComboBoxItem In oCollection
                If oIndex <> oCollection.Count Then
                    strOperatingSystems.Append(item.Text & ",")
                Else
                    strOperatingSystems.Append(item.Text)
                End If
                oIndex = oIndex + 1
            Next
        End If

        ' Create filter
        Dim filterString As String = HostName.Text & "¿" & HostTypes.SelectedItem.Text & "¿" & strOperatingSystems.ToString & "¿" & _
                                        AdditionalFilters.Items(0).Selected.ToString & "¿" & AdditionalFilters.Items(1).Selected.ToString & "¿" & AdditionalFilters.Items(2).Selected.ToString & "¿" & "False"

        Session("HostFilter") = filterString
        Session("HostName") = HostName.Text

    End Sub

    Protected Sub SearchButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SearchButton.Click

        UpdateGridSearchData()

    End Sub

    ''' <summary>
    ''' The filter is saved before Rebind, so the NeedDataSource raised by Rebind restores the same
    ''' values from Session("HostFilter").
    ''' </summary>
    Public Sub UpdateGridSearchData()

        ' Setup Operating System control
        Dim strOperatingSystems As New System.Text.StringBuilder
        Dim oIndex As Integer = 1
        Dim oCollection As IList(Of RadComboBoxItem) = OperatingSystems.CheckedItems
        If oCollection.Count <> 0 Then
            For Each item As RadComboBoxItem In oCollection
                If oIndex <> oCollection.Count Then
                    strOperatingSystems.Append(item.Text & ",")
                Else
                    strOperatingSystems.Append(item.Text)
                End If
                oIndex = oIndex + 1
            Next
        End If

        SetHostsFilter()

        RadGrid1.DataSource = Host.QueryHosts("", HostName.Text, HostTypes.SelectedItem.Text, strOperatingSystems.ToString, CStr(AdditionalFilters.Items(0).Selected), CStr(AdditionalFilters.Items(1).Selected), CStr(AdditionalFilters.Items(2).Selected), CStr(False), Sites.SelectedValue)
        RadGrid1.Rebind()

    End Sub

    ''' <summary>
    ''' Reloading clears the OS list, so any operating systems checked earlier are dropped whenever
    ''' the host type changes.
    ''' </summary>
    Protected Sub HostTypes_SelectedIndexChanged(ByVal sender As Object, ByVal e As Telerik.Web.UI.RadComboBoxSelectedIndexChangedEventArgs) Handles HostTypes.SelectedIndexChanged

        If HostTypes.SelectedValue = "" Then
            QueryOperatingSystems("")
        Else
            QueryOperatingSystems(HostTypes.SelectedValue)
        End If

    End Sub

    ''' <summary>
    ''' Session("HostID") is pointed back at the folder before leaving. Here Redirect uses its
    ''' default, which ends the current response.
    ''' </summary>
    Private Sub ReturnButton_Click(sender As Object, e As EventArgs) Handles ReturnButton.Click

        Session("HostID") = Session("FolderHostID")
        Response.Redirect("folder.aspx")

    End Sub

End Class
