' Shows customers in an editable DataGrid and writes edits, inserts and deletes back to the Jet
' database through an OleDbDataAdapter whose commands come from an OleDbCommandBuilder. The
' DataTable is the shared state: CreateDataTable loads it once and keeps it in Session, and each
' postback works on that same table until an insert or a failed save sets it to Nothing, so the
' next bind reloads it. Grid commands pass through ItemCommand first, where CheckIsEditing flags a
' second edit attempt, and the specific Edit, Update, Cancel or Delete handler then acts or stops.
' Adding appends a blank DataRow, opens it for editing with the footer hidden, and records the
' mode in the AddingNew ViewState flag.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web.UI.WebControls

Public Class CustomerGridPage
	Inherits System.Web.UI.Page

    ' コントロール
    Protected WithEvents btnAddRow As System.Web.UI.WebControls.Button
    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents lblMessage As System.Web.UI.WebControls.Label

    ' 定数
    Private Const conSessionKey As String = "dg3DataTable"

    ' DataSynchronization
    Private mcon As OleDbConnection
    ''' <summary>
    ''' Generates the INSERT, UPDATE and DELETE commands for mda from its SELECT, so the query must
    ''' keep returning the CustomerID key column.
    ''' </summary>
    Private mcb As OleDbCommandBuilder
    Private mda As OleDbDataAdapter
    ''' <summary>
    ''' Working table shared with Session under conSessionKey; Nothing means the next
    ''' CreateDataTable call reloads it from the database.
    ''' </summary>
    Private mdt As DataTable

    ' フラグ
    Private IsEditing As Boolean = False

#Region " Web フォーム デザイナで生成されたコード "

    '呼び出しが必要な Web フォーム デザイナです。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    '注意: 次のプレースホルダ宣言は Web フォーム デザイナで必要です。
    '      削除または移動しないでください。
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: この呼び出しは Web フォーム デザイナで 必要です。
        'この場所にユーザー コードをビルドする場合、コード エディタを
        '使用して、変更してください。
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' The adapter and builder are rebuilt on every request; only the table carries over, through
    ''' Session. If that entry is gone, a postback refills it, with a new row again while adding.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' データベースへの接続情報や SQL文
        Dim strSQL As String = "Select CustomerID, CompanyName, ContactName, Phone From Customers Where CustomerID > 45 Order by CustomerID"
        Dim strConnection As String = String.Format("PROVIDER=Microsoft.Jet.OLEDB.4.0;DATA Source={0}", Server.MapPath("~/webdb/Nwind.mdb"))

        ' データオブジェクトを生成する
        mcon = New OleDbConnection(strConnection)
        mda = New OleDbDataAdapter(strSQL, mcon)

        ' DataAdapterをDataGridに対応させるため、CommandBuilderを生成する
        mcb = New OleDbCommandBuilder(mda)

        ' 初回ロードのみ、データーバインドする
        If Not IsPostBack Then
            BindDataGrid()
        Else
            ' ポスト バックの場合、dtをsessionから再取得する
            mdt = DirectCast(Session(conSessionKey), DataTable)
            ' sessionが切れていれば、dbから再取得し、追加中の行も作り直す
            If mdt Is Nothing Then
                CreateDataTable()
                ' Re-adding the blank row keeps the edit index restored from ViewState pointing at
                ' a real row, and leaves that row last, where InsertRecord looks for it.
                If AddingNew Then mdt.Rows.Add(mdt.NewRow())
            End If
        End If

    End Sub


    ''' <summary>
    ''' Runs as each grid item binds: data rows get a delete confirmation and the footer is
    ''' collapsed into one cell.
    ''' </summary>
    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs) Handles DataGrid1.ItemDataBound

        If e.Item.ItemType = ListItemType.Item OrElse e.Item.ItemType = ListItemType.AlternatingItem Then

            ' グリッドの行をクリックした時に Delete ボタンにも反応してしまうバグへの対処
            Dim btn As Button = e.Item.Cells(5).Controls(0)
            ' When confirm returns false the button's postback is cancelled, so DeleteCommand only
            ' runs when the user agrees.
            btn.Attributes.Add("onclick", "return confirm('削除してよろしいですか？')")

        ElseIf e.Item.ItemType = ListItemType.Footer Then
            ' フッター列に追加行を入れる
            If DataGrid1.ShowFooter Then

                ' Cells are removed from the highest index down so each remaining index stays
                ' valid; removing cell 1 first would shift the old cell 5 to index 4, and
                ' RemoveAt(5) would then fail.
                e.Item.Cells.RemoveAt(5)
                e.Item.Cells.RemoveAt(4)
                e.Item.Cells.RemoveAt(3)
                e.Item.Cells.RemoveAt(2)
                e.Item.Cells.RemoveAt(1)
                e.Item.Cells(0).ColumnSpan = 6

            End If

        End If

    End Sub

    ''' <summary>
    ''' DataGrid raises ItemCommand before the specific Edit, Update, Cancel or Delete event, so
    ''' IsEditing is set here before those handlers test it.
    ''' </summary>
    Private Sub DataGrid1_ItemCommand(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles DataGrid1.ItemCommand

        ' 他の行が編集中なのかチェック
        CheckIsEditing(e.CommandName)

    End Sub

    Private Sub DataGrid1_UpdateCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles DataGrid1.UpdateCommand

        ' Cells 1 to 3 are bound columns whose edit TextBox is control 0; changing the column
        ' layout breaks these casts.
        Dim strCompanyName As String = CType(e.Item.Cells(1).Controls(0), TextBox).Text
        Dim strContactName As String = CType(e.Item.Cells(2).Controls(0), TextBox).Text
        Dim strPhone As String = CType(e.Item.Cells(3).Controls(0), TextBox).Text

        ' InsertRecord returns 0 when the save throws; leaving here skips the rebind, so the edit
        ' row and the message in lblMessage stay on screen.
        If AddingNew Then
            ' 追加 (失敗した時は、編集状態のままにする)
            If InsertRecord(strCompanyName, strContactName, strPhone) = 0 Then Exit Sub
        Else
            ' aspx側で、DataKeyFieldをViewStateに保持するようにしているので、
            ' CustomerIDはサーバー上に存在する
            Dim intCustomerID As Integer = CInt(DataGrid1.DataKeys(e.Item.ItemIndex))
            ' 更新
            UpdateRecord(strCompanyName, strContactName, strPhone, intCustomerID)
        End If

        ' Both paths end here; a failed UpdateRecord also falls through, and the Nothing table it
        ' leaves makes BindDataGrid reload.
        AddingNew = False
        DataGrid1.ShowFooter = True ' 追加行を設定する
        DataGrid1.EditItemIndex = -1 ' 編集状態を終了する
        BindDataGrid()

    End Sub


    Public Sub btnAddRow_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddRow.Click

        ' 他の行が編集中なのかチェック
        CheckIsEditing("AddRow")
        If IsEditing Then Exit Sub

        ' 新規行を追加する
        Dim dr As DataRow = mdt.NewRow()
        ' The new row takes the next negative CustomerID from the auto-increment set up in
        ' CreateDataTable.
        mdt.Rows.Add(dr)

        AddingNew = True ' 追加状態に移行する
        Session(conSessionKey) = mdt ' フォームの描画中は、セッションを使う
        DataGrid1.ShowFooter = False ' 追加行を解除する
        ' Items.Count is the row count of the last bind, which is the index the appended row gets:
        ' with rows 0 to 9 shown, the new row is edited at index 10.
        DataGrid1.EditItemIndex = DataGrid1.Items.Count ' 編集状態を開始する
        BindDataGrid()

    End Sub

    ''' <summary>
    ''' Cancel is exempt from CheckIsEditing, so it always ends edit mode; in adding mode it also
    ''' discards the blank row.
    ''' </summary>
    Private Sub DataGrid1_CancelCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles DataGrid1.CancelCommand

        ' 追加が中断された時
        If AddingNew Then
            ' 追加行は登録せず、棄却する
            Dim dr As DataRow = mdt.Rows(mdt.Rows.Count - 1)
            ' RejectChanges on a row in the Added state removes it from the table, so the blank
            ' row no longer binds.
            dr.RejectChanges()
            Session(conSessionKey) = mdt
        End If

        AddingNew = False ' 追加状態を解除
        DataGrid1.ShowFooter = True ' 追加行を設定する
        DataGrid1.EditItemIndex = -1 ' 編集状態を終了する

        BindDataGrid()

    End Sub


    ''' <summary>
    ''' The key comes from DataKeys at the clicked item's index; the rebind then shows the session
    ''' table, or a fresh load if the save failed.
    ''' </summary>
    Private Sub DataGrid1_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles DataGrid1.DeleteCommand

        ' 他の行が編集中ならば、処理を中止する
        If IsEditing Then Exit Sub

        Dim intCustomerID As Integer = CInt(DataGrid1.DataKeys(e.Item.ItemIndex))
        DeleteRecord(intCustomerID)  ' レコードを削除
        BindDataGrid()

    End Sub


    Private Sub DataGrid1_EditCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles DataGrid1.EditCommand

        ' 他の行が編集中ならば、コンテンツの再描画はしない
        If IsEditing Then Exit Sub

        DataGrid1.ShowFooter = False ' 追加行を解除する
        DataGrid1.EditItemIndex = e.Item.ItemIndex ' 編集状態を開始する
        BindDataGrid()

    End Sub


    ''' <summary>
    ''' Every handler that changes grid state ends by calling this; mdt is loaded first only when it
    ''' is Nothing.
    ''' </summary>
    Public Sub BindDataGrid()

        '最初か、sessionがクリアされている時に、sessionへDataTableを保存する
        CreateDataTable()

        With DataGrid1
            ' DataKeyField must be set before DataBind so DataKeys holds each row's CustomerID for
            ' the Update and Delete handlers.
            .DataKeyField = "CustomerID" ' テーブルにDataTableを保存する時用
            .DataSource = mdt
            .DataBind()
        End With

    End Sub


    ''' <summary>
    ''' Finds the row by primary key, overwrites its three columns and saves through the adapter;
    ''' returns 1 on success and 0 when the key is absent or the save throws.
    ''' </summary>
    Private Function UpdateRecord(ByVal strCompanyName As String, _
                                  ByVal strContactName As String, _
                                  ByVal strPhone As String, _
                                  ByVal intCustomerID As Integer) As Integer

        Dim drFind As DataRow
        Dim intRowsAffected As Integer = 0

        ' キーをたよりに、DataTableの中から更新したい行を探し当てる
        ' 行の値を更新する
        drFind = mdt.Rows.Find(intCustomerID)
        If Not drFind Is Nothing Then

            drFind.Item("CompanyName") = strCompanyName
            drFind.Item("ContactName") = strContactName
            drFind.Item("Phone") = strPhone

            ' The builder's UPDATE matches on the row's original values, so a row changed
            ' elsewhere affects nothing and Update throws DBConcurrencyException.
            Try
                ' sessionからDataTableを取得し、データベースへ行を更新する
                mda.Update(mdt)
                intRowsAffected = 1
            Catch ex As DBConcurrencyException
                lblMessage.Text = "他のユーザーから変更されています！ 再試行してください..."
                mdt = Nothing  ' 次回、dbから再取得するため
            Catch ex As Exception
                lblMessage.Text = ex.Message
                mdt = Nothing  ' 次回、dbから再取得するため
            Finally
                ' ポスト バックの場合、dtをsessionから再取得するので、ここで保存は必須
                Session(conSessionKey) = mdt
            End Try

        End If

        Return intRowsAffected

    End Function


    ''' <summary>
    ''' Same flow as UpdateRecord, but the row is marked Deleted so Update issues a DELETE; the
    ''' count comes back as a string and the caller ignores it.
    ''' </summary>
    Private Function DeleteRecord(ByVal intCustomerID As Integer) As String

        Dim drFind As DataRow
        Dim intRowsAffected As Integer = 0

        ' キーをたよりに、DataTableの中から更新したい行を探し当てる
        ' 行を削除する
        drFind = mdt.Rows.Find(intCustomerID)
        If Not drFind Is Nothing Then

            drFind.Delete()

            Try
                ' sessionからDataTableを取得し、データベースへ行を更新する
                mda.Update(mdt)
                intRowsAffected = 1
            Catch ex As DBConcurrencyException
                lblMessage.Text = "他のユーザーから変更されています！ 再試行してください..."
                mdt = Nothing  ' 次回、dbから再取得するため
            Catch ex As Exception
                lblMessage.Text = ex.Message
                mdt = Nothing  ' 次回、dbから再取得するため
            Finally
                Session(conSessionKey) = mdt
            End Try

        End If

        Return CStr(intRowsAffected)

    End Function


    ''' <summary>
    ''' Fills the last row of the table, which is the blank row added by btnAddRow_Click or
    ''' Page_Load, and saves it as an INSERT.
    ''' </summary>
    Private Function InsertRecord(ByVal strCompanyName As String, _
                                  ByVal strContactName As String, _
                                  ByVal strPhone As String) As Integer

        Dim drFind As DataRow
        Dim intRowsAffected As Integer = 0

        ' 追加した最後の行の値を更新する
        drFind = mdt.Rows(mdt.Rows.Count - 1)

        drFind.Item("CompanyName") = strCompanyName
        drFind.Item("ContactName") = strContactName
        drFind.Item("Phone") = strPhone

        Try
            ' sessionからDataTableを取得し、データベースへ行を更新する
            mda.Update(mdt)
            intRowsAffected = 1
        Catch ex As Exception
            lblMessage.Text = ex.Message
        Finally
            ' Clearing mdt after success or failure makes the next bind reload the rows as stored,
            ' replacing the negative key the new row held locally; Session still holds the old
            ' table, so a postback after a failure finds the pending row.
            mdt = Nothing  ' 次回、dbから再取得するため
        End Try

        Return intRowsAffected

    End Function


    ''' <summary>
    ''' Loads the query result only when mdt is Nothing, makes CustomerID the primary key, and
    ''' stores the table in Session.
    ''' </summary>
    Public Sub CreateDataTable()

        ' 一方を更新すると他方も反映するように、DataTableをsessionに保持する
        If mdt Is Nothing Then
            ' DataTableの生成
            mdt = New DataTable()
            mda.Fill(mdt)

            ' 登録を容易にするため、CustomerIDをキーとする
            With mdt.Columns("CustomerID")
                ' New rows count down from -1, so the first added row gets -1 and the second -2,
                ' keys that cannot clash with the loaded IDs, all above 45 by the query.
                .AutoIncrement = True
                .AutoIncrementSeed = -1
                .AutoIncrementStep = -1
            End With

            ' mdt.PrimaryKey Property は、DataColumnの配列を取る
            Dim cols(0) As DataColumn
            cols(0) = mdt.Columns("CustomerID")
            ' Rows.Find in UpdateRecord and DeleteRecord depends on this primary key and throws
            ' without one.
            mdt.PrimaryKey = cols

            ' セッションに保持
            Session(conSessionKey) = mdt
        End If

    End Sub


    ''' <summary>
    ''' IsEditing is a page field, so it starts False on every request and is only set here or by
    ''' the handlers that call this.
    ''' </summary>
    Public Sub CheckIsEditing(ByVal strCommandName As String)

        ' Editは、Cancel,Update以外の時にチェックする
        If DataGrid1.EditItemIndex <> -1 Then
            If strCommandName <> "Cancel" AndAlso strCommandName <> "Update" Then
                lblMessage.Text = "編集中のデータがまだ保存されていません！"
                IsEditing = True
            End If
        End If

    End Sub


    ''' <summary>
    ''' Kept in ViewState so adding mode survives postbacks of this page; an unset entry reads as
    ''' False.
    ''' </summary>
    Public Property AddingNew() As Boolean
        Get
            Dim o As Object = ViewState("AddingNew")
            If o Is Nothing Then Return False
            Return CBool(o)
        End Get
        Set(ByVal Value As Boolean)
            ViewState("AddingNew") = Value
        End Set
    End Property

End Class
