' Stand-in for Telerik UI for ASP.NET AJAX, which no registry here serves: only the controls and
' members that the hosts page uses, built on System.Web's own Web Forms controls.

Public Class RadScriptManager
    Inherits ScriptManager
End Class

Public Class RadCodeBlock
    Inherits Control
End Class

''' <summary>
''' A plain Panel, so postbacks from controls inside it reload the whole page, whereas Telerik's
''' RadAjaxPanel sends them as AJAX requests and updates only the panel.
''' </summary>
Public Class RadAjaxPanel
    Inherits Panel
End Class

''' <summary>
''' An empty WebControl that offers none of the filter-expression editing that Telerik's RadFilter
''' provides.
''' </summary>
Public Class RadFilter
    Inherits WebControl
End Class

''' <summary>
''' Renders its text in place as a label, unlike Telerik's RadToolTip, which shows its content as a
''' popup over a target control.
''' </summary>
Public Class RadToolTip
    Inherits Label
End Class

Public Class RadAjaxManager
    Inherits Control

    Public Sub Alert(message As String)
        ScriptManager.RegisterStartupScript(Page, GetType(RadAjaxManager), "alert", "alert(" & HttpUtility.JavaScriptStringEncode(message, True) & ");", True)
    End Sub
End Class

Public Class RadComboBoxItem
    Public Property Text As String
    Public Property Value As String = ""
    Public Property Selected As Boolean
    Public Property Checked As Boolean
End Class

Public Class RadComboBoxSelectedIndexChangedEventArgs
    Inherits EventArgs
End Class

<ParseChildren(True)>
Public Class RadComboBox
    Inherits WebControl
    Implements IPostBackDataHandler

    Public Event SelectedIndexChanged(sender As Object, e As RadComboBoxSelectedIndexChangedEventArgs)

    <PersistenceMode(PersistenceMode.InnerProperty)>
    Public ReadOnly Property Items As New List(Of RadComboBoxItem)
    Public Property AutoPostBack As Boolean
    Public Property CheckBoxes As Boolean

    Public ReadOnly Property SelectedItem As RadComboBoxItem
        Get
            Return If(Items.Find(Function(i) i.Selected), Items.FirstOrDefault())
        End Get
    End Property

    Public Property SelectedValue As String
        Get
            Return If(SelectedItem?.Value, "")
        End Get
        Set(value As String)
            Items.ForEach(Sub(i) i.Selected = (i.Value = value))
        End Set
    End Property

    Public ReadOnly Property CheckedItems As IList(Of RadComboBoxItem)
        Get
            Return Items.FindAll(Function(i) i.Checked)
        End Get
    End Property

    Public Function FindItemByText(text As String) As RadComboBoxItem
        Return Items.Find(Function(i) i.Text = text)
    End Function

    Protected Overrides Function SaveViewState() As Object
        Return New Pair(MyBase.SaveViewState(), Items.SelectMany(Function(i) {i.Text, i.Value, CStr(i.Selected), CStr(i.Checked)}).ToArray())
    End Function

    Protected Overrides Sub LoadViewState(state As Object)
        MyBase.LoadViewState(state.First)
        Dim saved As String() = state.Second
        Items.Clear()
        For i = 0 To saved.Length - 1 Step 4
            Items.Add(New RadComboBoxItem With {.Text = saved(i), .Value = saved(i + 1), .Selected = saved(i + 2), .Checked = saved(i + 3)})
        Next
    End Sub

    Protected Overrides Sub OnPreRender(e As EventArgs)
        MyBase.OnPreRender(e)
        If Enabled Then Page.RegisterRequiresPostBack(Me)
    End Sub

    Public Function LoadPostData(postDataKey As String, postCollection As NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
        If Not Enabled Then Return False
        Dim posted As String() = If(postCollection.GetValues(UniqueID), {})
        If CheckBoxes Then
            Items.ForEach(Sub(i) i.Checked = posted.Contains(i.Value))
            Return False
        End If
        Dim chosen = Items.Find(Function(i) posted.Contains(i.Value))
        If chosen Is Nothing OrElse chosen Is SelectedItem Then Return False
        SelectedValue = chosen.Value
        Return True
    End Function

    Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
        RaiseEvent SelectedIndexChanged(Me, New RadComboBoxSelectedIndexChangedEventArgs)
    End Sub

    Protected Overrides Sub Render(writer As HtmlTextWriter)
        Dim disabled = If(Enabled, "", " disabled")
        If Not CheckBoxes Then writer.Write("<select id=""{0}"" name=""{1}""{2}{3}>", ClientID, UniqueID, disabled, If(AutoPostBack, " onchange=""" & Page.ClientScript.GetPostBackEventReference(Me, "") & """", ""))
        For Each item In Items
            Dim value = HttpUtility.HtmlAttributeEncode(item.Value), text = HttpUtility.HtmlEncode(item.Text)
            If CheckBoxes Then
                writer.Write("<label><input type=""checkbox"" name=""{0}"" value=""{1}""{2}{3}>{4}</label> ", UniqueID, value, If(item.Checked, " checked", ""), disabled, text)
            Else
                writer.Write("<option value=""{0}""{1}>{2}</option>", value, If(item Is SelectedItem, " selected", ""), text)
            End If
        Next
        If Not CheckBoxes Then writer.Write("</select>")
    End Sub
End Class

Public Class GridNeedDataSourceEventArgs
    Inherits EventArgs
End Class

Public Class GridItemEventArgs
    Inherits EventArgs

    Public ReadOnly Property Item As GridViewRow

    Public Sub New(item As GridViewRow)
        Me.Item = item
    End Sub
End Class

Public Class GridDataItem
    Inherits GridViewRow

    Public Sub New(rowIndex As Integer, dataItemIndex As Integer, rowType As DataControlRowType, rowState As DataControlRowState)
        MyBase.New(rowIndex, dataItemIndex, rowType, rowState)
    End Sub

    Public ReadOnly Property ItemIndex As Integer
        Get
            Return RowIndex
        End Get
    End Property

    Public Property OwnerTableView As RadGrid

    Public Function GetDataKeyValue(keyName As String) As Object
        Return OwnerTableView.DataKeyValues(ItemIndex)(keyName)
    End Function
End Class

' A check box in each data row; RadGrid.SelectedItems holds the rows whose box is checked.
Public Class GridClientSelectColumn
    Inherits DataControlField

    Protected Overrides Function CreateField() As DataControlField
        Return New GridClientSelectColumn
    End Function

    Public Overrides Sub InitializeCell(cell As DataControlFieldCell, cellType As DataControlCellType, rowState As DataControlRowState, rowIndex As Integer)
        MyBase.InitializeCell(cell, cellType, rowState, rowIndex)
        If cellType = DataControlCellType.DataCell Then cell.Controls.Add(New CheckBox With {.ID = "SelectCheckBox"})
    End Sub
End Class

Public Class RadGrid
    Inherits GridView

    Public Event NeedDataSource(source As Object, e As GridNeedDataSourceEventArgs)
    Public Event ItemDataBound(sender As Object, e As GridItemEventArgs)

    Public Property CurrentPageIndex As Integer
        Get
            Return PageIndex
        End Get
        Set(value As Integer)
            PageIndex = value
        End Set
    End Property

    Public ReadOnly Property DataKeyValues As DataKeyArray
        Get
            Return DataKeys
        End Get
    End Property

    Public ReadOnly Property SelectedItems As List(Of GridDataItem)
        Get
            Return Rows.OfType(Of GridDataItem).Where(Function(row) CType(row.FindControl("SelectCheckBox"), CheckBox).Checked).ToList()
        End Get
    End Property

    Public Sub Rebind()
        RaiseEvent NeedDataSource(Me, New GridNeedDataSourceEventArgs)
        DataBind()
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        If Not Page.IsPostBack Then Rebind()
    End Sub

    Protected Overrides Sub OnPageIndexChanging(e As GridViewPageEventArgs)
        PageIndex = e.NewPageIndex
        Rebind()
    End Sub

    Protected Overrides Function CreateRow(rowIndex As Integer, dataSourceIndex As Integer, rowType As DataControlRowType, rowState As DataControlRowState) As GridViewRow
        If rowType = DataControlRowType.DataRow Then Return New GridDataItem(rowIndex, dataSourceIndex, rowType, rowState) With {.OwnerTableView = Me}
        Return MyBase.CreateRow(rowIndex, dataSourceIndex, rowType, rowState)
    End Function

    Protected Overrides Sub OnRowDataBound(e As GridViewRowEventArgs)
        MyBase.OnRowDataBound(e)
        RaiseEvent ItemDataBound(Me, New GridItemEventArgs(e.Row))
    End Sub
End Class
