' Lists products in an editable DataGrid with a category drop-down, writing changes straight to
' the Jet database with one-off commands. Nothing is kept between requests but the grid's
' ViewState: BindDataGrid re-queries Products on every bind, and Page_Load reloads Categories on
' every request so GetCategories has data whenever it is called. Grid commands pass through
' ItemCommand first, where CheckIsEditing flags an attempt to edit or delete while another row is
' open, and the Edit and Delete handlers then stop. Update reads the template controls by ID, runs
' a parameterized UPDATE and rebinds.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web.UI.WebControls

Public Class ProductGridPage
	Inherits System.Web.UI.Page

    Protected WithEvents lblMessage As System.Web.UI.WebControls.Label
    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents CompareValidator1 As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RequiredFieldValidator2 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents DropDownList1 As System.Web.UI.WebControls.DropDownList

    Private mdtProducts As DataTable
    ''' <summary>
    ''' Category rows loaded on every request and read by GetCategories.
    ''' </summary>
    Private mdtCategories As DataTable

    ' 定数
    Private Const conSessionKey As String = "dg5DataTable"

    ' フラグ
    Private IsEditing As Boolean = False

#Region " Web フォーム デザイナで生成されたコード "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' カテゴリーのデータソース。DropDownListで使う
        Dim strSQL As String = "SELECT CategoryID, CategoryName FROM Categories ORDER BY CategoryID"
        ' Loaded before the postback check so the table exists on postbacks too, whenever
        ' GetCategories is called during a rebind.
        mdtCategories = CreateDataTable(strSQL)

        If Not IsPostBack Then
            BindDataGrid()
        End If

    End Sub


    ''' <summary>
    ''' Data rows get a delete confirmation; the row in edit mode gets its category drop-down
    ''' preselected to the row's own CategoryID.
    ''' </summary>
    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound

        If e.Item.ItemType = ListItemType.Item OrElse e.Item.ItemType = ListItemType.AlternatingItem Then
            ' グリッドの行をクリックした時に Delete ボタンにも反応してしまうバグへの対処
            Dim btn As Button = e.Item.Cells(5).Controls(0)
            btn.Attributes.Add("onclick", "return confirm('削除してよろしいですか？')")
        ElseIf e.Item.ItemType = ListItemType.EditItem Then
            ' BindDataGridで CategoryID に対応する初期値をセットする
            Dim drpList As DropDownList = e.Item.FindControl("dropCategoryID")
            Dim drv As DataRowView = e.Item.DataItem
            Dim strCategoryID As String = drv("CategoryID").ToString()
            ' Matches by item value as text: a row with CategoryID 3 selects the item whose value
            ' is "3".
            drpList.Items.FindByValue(strCategoryID).Selected = True
        End If

    End Sub


    ''' <summary>
    ''' Raised before the Edit, Update, Cancel or Delete event, so IsEditing is set in time for
    ''' those handlers.
    ''' </summary>
    Private Sub DataGrid1_ItemCommand(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles DataGrid1.ItemCommand

        ' 他の行が編集中なのかチェック
        CheckIsEditing(e.CommandName)

    End Sub


    Private Sub DataGrid1_EditCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles DataGrid1.EditCommand

        ' 他の行が編集中ならば、コンテンツの再描画はしない
        If IsEditing Then
            Exit Sub
        End If

        DataGrid1.EditItemIndex = e.Item.ItemIndex
        BindDataGrid()

    End Sub


    ''' <summary>
    ''' Reads the edit controls by ID rather than by cell position, converts price and category,
    ''' takes the key from DataKeys, saves, and leaves edit mode.
    ''' </summary>
    Private Sub DataGrid1_UpdateCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles DataGrid1.UpdateCommand

        Dim strProductName As String = CType(e.Item.FindControl("txtProductName"), TextBox).Text
        Dim decUnitPrice As Decimal = Convert.ToDecimal(CType(e.Item.FindControl("txtUnitPrice"), TextBox).Text)
        Dim intCategoryID As Integer = Convert.ToInt32(CType(e.Item.FindControl("dropCategoryID"), DropDownList).SelectedItem.Value)
        ' DataKeys is filled from ProductID at the last bind and restored from ViewState, so the
        ' key is at hand without reloading the table.
        Dim intProductID As Integer = CInt(DataGrid1.DataKeys(e.Item.ItemIndex))

        ' レコードの更新
        UpdateRecord(strProductName, decUnitPrice, intCategoryID, intProductID)

        ' 編集状態を終了する
        DataGrid1.EditItemIndex = -1

        BindDataGrid()

    End Sub


    ''' <summary>
    ''' Cancel skips the IsEditing test and always ends edit mode.
    ''' </summary>
    Private Sub DataGrid1_CancelCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles DataGrid1.CancelCommand

        DataGrid1.EditItemIndex = -1
        BindDataGrid()

    End Sub


    Private Sub DataGrid1_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles DataGrid1.DeleteCommand

        ' 他の行が編集中ならば、処理を中止する
        If IsEditing Then
            Exit Sub
        End If

        Dim intProductID As Integer = CInt(DataGrid1.DataKeys(e.Item.ItemIndex))

        ' レコードの削除
        DeleteRecord(intProductID)

        BindDataGrid()

    End Sub


    ''' <summary>
    ''' Re-queries the products on every call, so the grid shows the database as it stands after any
    ''' update or delete.
    ''' </summary>
    Public Sub BindDataGrid()

        ' "Products"テーブルを取得する
        Dim strSQL As String = "SELECT ProductID, ProductName, UnitPrice, CategoryID FROM Products WHERE ProductID > 120 ORDER BY ProductID"
        mdtProducts = CreateDataTable(strSQL)

        With DataGrid1
            .DataKeyField = "ProductID"
            .DataSource = mdtProducts
            .DataBind()
        End With

    End Sub


    ''' <summary>
    ''' OleDb binds the ? placeholders by position, so parameters must be added in the order the SQL
    ''' uses them; their names are not used for matching. Returns the affected row count, which
    ''' UpdateCommand ignores.
    ''' </summary>
    Private Function UpdateRecord(ByVal strProductName As String, _
                                     ByVal decUnitPrice As Decimal, _
                                     ByVal intCategoryID As Integer, _
                                     ByVal intProductID As Integer) As Integer

        Dim strSQL As String = "UPDATE Products SET ProductName=?, UnitPrice=?, CategoryID=? WHERE ProductID=?"
        Dim strConnection As String = String.Format("PROVIDER=Microsoft.Jet.OLEDB.4.0;DATA Source={0}", Server.MapPath("~/webdb/Nwind.mdb"))
        Dim con As OleDbConnection = New OleDbConnection(strConnection)
        Dim cmd As OleDbCommand = New OleDbCommand(strSQL, con)
        cmd.Parameters.Add("@ProductName", OleDbType.VarWChar).Value = strProductName
        cmd.Parameters.Add("@UnitPrice", OleDbType.Currency).Value = decUnitPrice
        cmd.Parameters.Add("@CategoryID", OleDbType.Integer).Value = intCategoryID
        cmd.Parameters.Add("@ProductID", OleDbType.Integer).Value = intProductID

        ' The connection is opened before the Try, so a failed Open throws with nothing to close;
        ' once open, Finally closes it even if the command throws.
        con.Open()
        Dim count As Integer
        Try
            count = cmd.ExecuteNonQuery
        Finally
            con.Close()
        End Try

        Return count

    End Function


    ''' <summary>
    ''' Deletes by key and returns the affected count as text, "0" when no product has that ID.
    ''' </summary>
    Private Function DeleteRecord(ByVal intProductID As Integer) As String

        Dim strSQL As String = String.Format("DELETE FROM Products WHERE ProductID={0}", intProductID)
        Dim strConnection As String = String.Format("PROVIDER=Microsoft.Jet.OLEDB.4.0;DATA Source={0}", Server.MapPath("~/webdb/Nwind.mdb"))
        Dim con As OleDbConnection = New OleDbConnection(strConnection)
        Dim cmd As OleDbCommand = New OleDbCommand(strSQL, con)

        con.Open()
        Dim count As Integer
        Try
            count = cmd.ExecuteNonQuery
        Finally
            con.Close()
        End Try

        Return CStr(count)

    End Function


    ''' <summary>
    ''' Fills a new table from the given SELECT; the adapter opens and closes the connection itself.
    ''' </summary>
    Public Function CreateDataTable(ByVal strSQL As String) As DataTable

        ' データ ソースとなるDataTableを生成する
        ' このメソッドは、テーブル更新を伴わないSelect文でのみ使う

        Dim strConnection As String = String.Format("PROVIDER=Microsoft.Jet.OLEDB.4.0;DATA Source={0}", Server.MapPath("~/webdb/Nwind.mdb"))
        Dim con As OleDbConnection = New OleDbConnection(strConnection)
        Dim da As OleDbDataAdapter = New OleDbDataAdapter(strSQL, con)
        Dim dt As DataTable = New DataTable()

        da.Fill(dt)

        Return dt

    End Function


    ''' <summary>
    ''' Sets IsEditing and shows a message when a row is in edit mode and the command is neither
    ''' Cancel nor Update; IsEditing starts False on each request.
    ''' </summary>
    Public Sub CheckIsEditing(ByVal strCommandName As String)

        ' Editは、Cancel,Update以外の時にチェックする

        If DataGrid1.EditItemIndex <> -1 Then
            If strCommandName <> "Cancel" Then
                If strCommandName <> "Update" Then
                    lblMessage.Text = "編集中のデータがまだ保存されていません！"
                    IsEditing = True
                End If
            End If
        End If

    End Sub


    ''' <summary>
    ''' Wraps the categories loaded in Page_Load in a new view on each call.
    ''' </summary>
    Public Function GetCategories() As DataView
        Return New DataView(mdtCategories)
    End Function

End Class
