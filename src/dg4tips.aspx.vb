' Gives a grid for listing, adding, editing and deleting Customers rows in an Access database,
' guarded by optimistic concurrency on a ConcurrencyID column. Every request reloads all columns
' of the selected rows into mdt. Each command writes to the database, then reloads and rebinds.
' Updates and deletes send the ConcurrencyID shown in grid column 4 and touch the row only if it
' still matches, and each update raises it by one, so a change made from stale data affects no
' rows. EditItemIndex, the view-state flag AddingNew and CheckIsEditing, run from ItemCommand,
' keep other commands out while a row is open.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Web.UI.WebControls

Public Class dg4tips
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'The Web Form Designer requires the following declaration.
    Protected WithEvents lblMessage As System.Web.UI.WebControls.Label
    Protected WithEvents btnAddRow As System.Web.UI.WebControls.Button
    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: The Web Form Designer requires this method call.

        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Reloaded by CreateDataTable on every request, so it reflects the database as it was when
    ''' this request started.
    ''' </summary>
    Dim mdt As DataTable
    ''' <summary>
    ''' Set only by CheckIsEditing and reset to False with each new page instance, so it blocks
    ''' commands only within the current postback.
    ''' </summary>
    Dim IsEditing As Boolean = False
    ''' <summary>
    ''' CustomerGridPage2 uses the same key, so both pages write the same session slot.
    ''' </summary>
    Const conSessionKey As String = "dg4DataTable"

    ''' <summary>
    ''' Handlers need mdt on every postback, but the grid is bound here only on first load; later
    ''' binds happen in the handlers after they change grid state.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        CreateDataTable()
        If Not IsPostBack Then
            BindDataGrid()
        End If
    End Sub

    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound

        If (e.Item.ItemType = ListItemType.Item) OrElse (e.Item.ItemType = ListItemType.AlternatingItem) Then

            ' Here the delete button is in column 6 because the ConcurrencyID column is also
            ' shown; returning the confirm result cancels the postback when the user declines.
            Dim b As Button = CType(e.Item.Cells(6).Controls(0), Button)
            b.Attributes.Add("onclick", "return confirm('削除してよろしいですか？')")

        ElseIf e.Item.ItemType = ListItemType.Footer Then
            If DataGrid1.ShowFooter Then
                ' Removing from index 6 downward keeps the lower indexes pointing at their
                ' original cells; the single remaining cell spans all seven columns.
                e.Item.Cells.RemoveAt(6)
                e.Item.Cells.RemoveAt(5)
                e.Item.Cells.RemoveAt(4)
                e.Item.Cells.RemoveAt(3)
                e.Item.Cells.RemoveAt(2)
                e.Item.Cells.RemoveAt(1)
                e.Item.Cells(0).ColumnSpan = 7
            End If
        End If
    End Sub

    Private Sub DataGrid1_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles DataGrid1.ItemCommand
        ' ItemCommand fires before the specific command event, so Edit and Delete see the
        ' IsEditing value set here.
        CheckIsEditing(e.CommandName)
    End Sub

    Private Sub DataGrid1_EditCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles DataGrid1.EditCommand
        ' No row switch while another row is open; hiding the footer during edit is undone by
        ' Update and Cancel.
        If IsEditing Then Exit Sub

        DataGrid1.ShowFooter = False
        DataGrid1.EditItemIndex = e.Item.ItemIndex

        BindDataGrid()
    End Sub

    Private Sub DataGrid1_UpdateCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles DataGrid1.UpdateCommand
        ' Editable bound columns 1 to 3 hold a TextBox as their first control in edit mode; the
        ' implicit conversion from Control needs Option Strict off.
        Dim tbxCompName As TextBox = e.Item.Cells(1).Controls(0)
        Dim tbxContName As TextBox = e.Item.Cells(2).Controls(0)
        Dim tbxPhone As TextBox = e.Item.Cells(3).Controls(0)

        ' A pending new row is inserted without a key or concurrency value; an existing row is
        ' updated only if its version is unchanged.
        If AddingNew Then
            InsertRecord(tbxCompName.Text, tbxContName.Text, tbxPhone.Text)
        Else
            ' Column 4 must render the ConcurrencyID as plain text even in edit mode, because
            ' Convert.ToInt32 throws on non-numeric text such as an empty cell; the value is the
            ' one shown when the grid was last bound.
            Dim intConcurrencyID As Integer = Convert.ToInt32(e.Item.Cells(4).Text)
            Dim intPKID As Integer = DataGrid1.DataKeys(e.Item.ItemIndex)
            ' If someone saved this row after it was loaded, its ConcurrencyID no longer matches
            ' and nothing changes; the reload below then shows their values.
            UpdateRecord(tbxCompName.Text, tbxContName.Text, tbxPhone.Text, intPKID, intConcurrencyID)
        End If

        ' AddingNewフラグをリセット

        AddingNew = False
        DataGrid1.ShowFooter = True
        DataGrid1.EditItemIndex = -1
        ' Reloading is needed because mdt was filled in Page_Load, before this write.
        CreateDataTable()
        BindDataGrid()
    End Sub

    Private Sub DataGrid1_CancelCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles DataGrid1.CancelCommand

        ' Guards against indexing row -1 on an empty table; mdt was reloaded in Page_Load, so the
        ' blank row from btnAddRow is not in it.
        If AddingNew AndAlso mdt.Rows.Count > 0 Then
            mdt.Rows(mdt.Rows.Count - 1).RejectChanges()
            Session(conSessionKey) = mdt
            '行を追加しただけなので、Cancelでは更新ないので、それをもとに戻す
            '更新は操作者に行なって欲しいから
        End If

        ' AddingNewフラグをリセット
        AddingNew = False

        DataGrid1.ShowFooter = True
        DataGrid1.EditItemIndex = -1

        BindDataGrid()
    End Sub

    Private Sub DataGrid1_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles DataGrid1.DeleteCommand
        If IsEditing Then Exit Sub

        ' The same column-4 text rule applies here: non-numeric text makes Convert.ToInt32 throw
        ' before any delete is attempted.
        Dim intConcurrencyID As Integer = Convert.ToInt32(e.Item.Cells(4).Text)
        Dim intPKID As Integer = DataGrid1.DataKeys(e.Item.ItemIndex)
        ' A stale ConcurrencyID makes the delete match no row, so the row stays and reappears
        ' after the reload.
        DeleteRecord(intPKID, intConcurrencyID)
        CreateDataTable()
        BindDataGrid()
    End Sub

    Public Sub btnAddRow_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddRow.Click
        ' AddRow is neither Cancel nor Update, so an open edit sets IsEditing and the add is
        ' skipped.
        CheckIsEditing("AddRow")
        If IsEditing = True Then Exit Sub

        ' The auto-increment set in CreateDataTable gives this row CustomerID -1, which cannot
        ' equal a positive key from the database.
        Dim dr As DataRow = mdt.NewRow
        mdt.Rows.Add(dr)

        ' 新しい行を追加したことを示すAddingNewフラグをセット
        AddingNew = True

        Session(conSessionKey) = mdt
        DataGrid1.ShowFooter = False
        ' Items still reflects the last render, so its count is the index of the appended row;
        ' with 5 rows at 0 to 4, the new row opens at index 5.
        DataGrid1.EditItemIndex = DataGrid1.Items.Count

        ' 表示をリフレッシュ
        BindDataGrid()
    End Sub

    Public Sub BindDataGrid()
        With DataGrid1
            ' Set before each bind so DataKeys carries CustomerID for Update and Delete.
            .DataKeyField = "CustomerID"
            .DataSource = mdt
            .DataBind()
        End With
    End Sub

    ''' <summary>
    ''' Applies the new values and raises ConcurrencyID by one only when both key and expected
    ''' version match. Example: loaded at 3, another save makes it 4, so WHERE ConcurrencyID=3 finds
    ''' nothing and 0 is returned. OLE DB binds by position, so the five Add calls follow the ?
    ''' order: three SET values, then key, then version.
    ''' </summary>
    Private Function UpdateRecord(ByVal strCompanyName As String, ByVal strContactName As String, _
                                  ByVal strPhone As String, ByVal intCustomerID As Integer, _
                                  ByVal intConcurrencyID As Integer) As Integer

        Const strSQL As String = "UPDATE Customers " & _
            "SET CompanyName=?, ContactName=?, " & _
            "Phone=?, ConcurrencyID=ConcurrencyID+1 " & _
            "WHERE CustomerID=? And ConcurrencyID=?"

        ' update the Customers table using the passed-in values
        Dim strConnect As String = String.Format("PROVIDER=Microsoft.Jet.OLEDB.4.0;DATA Source={0}", _
            Server.MapPath("~/webdb/Nwind.mdb"))
        Dim cn As New OleDbConnection(strConnect)
        Dim cmd As New OleDbCommand(strSQL, cn)
        cmd.Parameters.Add(New OleDbParameter("@CompanyName", strCompanyName))
        cmd.Parameters.Add(New OleDbParameter("@ContactName", strContactName))
        cmd.Parameters.Add(New OleDbParameter("@Phone", strPhone))
        cmd.Parameters.Add(New OleDbParameter("@CustomerID", intCustomerID))
        cmd.Parameters.Add(New OleDbParameter("@ConcurrencyID", intConcurrencyID))

        cn.Open()
        Dim intRowsAffected As Integer
        Try
            intRowsAffected = cmd.ExecuteNonQuery
        Finally
            ' Finally closes the connection whether or not the command throws.
            cn.Close()
        End Try
        Return intRowsAffected

    End Function

    ''' <summary>
    ''' Formats both integers into the SQL text; the row is removed only if its ConcurrencyID is
    ''' unchanged, and the count comes back as a string, "0" when nothing matched.
    ''' </summary>
    Private Function DeleteRecord( _
            ByVal intCustomerID As Integer, _
            ByVal intConcurrencyID As Integer) As String

        Const strSQL As String = "DELETE FROM Customers " & _
            "WHERE CustomerID={0} And ConcurrencyID={1}"
        Dim strRealSQL As String = String.Format(strSQL, _
            intCustomerID, intConcurrencyID)
        Dim strConnect As String = String.Format("PROVIDER=Microsoft.Jet.OLEDB.4.0;DATA Source={0}", _
            Server.MapPath("~/webdb/Nwind.mdb"))
        Dim cn As New OleDbConnection(strConnect)
        Dim cmd As New OleDbCommand(strRealSQL, cn)

        cn.Open()
        Dim intRowsAffected As Integer
        Try
            intRowsAffected = cmd.ExecuteNonQuery
        Finally
            cn.Close()
        End Try

        Return CStr(intRowsAffected)

    End Function

    ''' <summary>
    ''' Neither CustomerID nor ConcurrencyID is supplied; the three parameters follow the order of
    ''' the ? markers.
    ''' </summary>
    Private Function InsertRecord(ByVal strCompanyName As String, ByVal strContactName As String, _
            ByVal strPhone As String) As Integer
        Dim strRealSQL As String = "INSERT INTO Customers " & _
            "(CompanyName, ContactName, Phone) " & _
            "VALUES (?,?,?)"
        Dim strConnect As String = String.Format("PROVIDER=Microsoft.Jet.OLEDB.4.0;DATA Source={0}", _
            Server.MapPath("~/webdb/Nwind.mdb"))
        Dim cn As New OleDbConnection(strConnect)
        Dim cmd As New OleDbCommand(strRealSQL, cn)
        cmd.Parameters.Add(New OleDbParameter("@CompanyName", strCompanyName))
        cmd.Parameters.Add(New OleDbParameter("@ContactName", strContactName))
        cmd.Parameters.Add(New OleDbParameter("@Phone", strPhone))

        cn.Open()
        Dim intRowsAffected As Integer
        Try
            intRowsAffected = cmd.ExecuteNonQuery
        Finally
            cn.Close()
        End Try

        Return intRowsAffected

    End Function

    Public Sub CreateDataTable()

        ' Select * brings ConcurrencyID to the grid along with the editable columns; only keys
        ' above 45 are loaded, in key order.
        Dim strSQL As String = _
           "Select * From Customers Where CustomerID > 45 Order by CustomerID"

        Dim cn As New OleDbConnection(String.Format("PROVIDER=Microsoft.Jet.OLEDB.4.0;DATA Source={0}", _
                                Server.MapPath("~/webdb/Nwind.mdb")))

        Dim da As New OleDbDataAdapter(strSQL, cn)

        mdt = New DataTable

        ' Fill opens and closes the connection on its own.
        da.Fill(mdt)

        ' CustomerIDカラムをオートインクリメントカラムそしてプライマリキーに設定
        Dim col As DataColumn = mdt.Columns("CustomerID")
        With col
            .AutoIncrement = True
            .AutoIncrementSeed = -1
            ' Seed and step of -1 number rows from NewRow as -1, -2 and so on, clear of the
            ' positive database keys.
            .AutoIncrementStep = -1
        End With

        Dim keys(0) As DataColumn
        keys(0) = col
        ' As primary key, CustomerID must be unique within mdt.
        mdt.PrimaryKey = keys

        Session(conSessionKey) = mdt
    End Sub

    ''' <summary>
    ''' Cancel and Update are let through so the open row can be saved or abandoned; with no row in
    ''' edit mode, nothing is changed.
    ''' </summary>
    Public Sub CheckIsEditing(ByVal strCommandName As String)
        If DataGrid1.EditItemIndex <> -1 Then
            If strCommandName <> "Cancel" AndAlso strCommandName <> "Update" Then
                lblMessage.Text = "編集中のデータがまだ保存されていません！"
                IsEditing = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stored in ViewState so it lasts from the add-row postback to the following Update or Cancel;
    ''' an absent entry reads as False.
    ''' </summary>
    Public Property AddingNew() As Boolean
        Get
            Dim obj As Object = ViewState("AddingNew")

            If obj Is Nothing Then
                Return False
            Else
                Return CBool(obj)
            End If
        End Get

        Set(ByVal Value As Boolean)
            ' AddingNewフラグをビューステートにセット
            ViewState("AddingNew") = Value
        End Set
    End Property


End Class
