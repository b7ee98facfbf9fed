' A web page for viewing, adding, editing and deleting Customers rows of an Access database in a
' DataGrid. Page_Load rebuilds the connection and the adapter's insert, update and delete commands
' on every request, then takes the bound DataTable from session or refills it from the database.
' Grid commands pass through CheckIsEditing first, which sets IsEditing when a row is already
' open, so the edit, delete and add handlers stop. Adding appends a blank row, records AddingNew
' in view state and opens the last grid item; Update then inserts or updates, and Cancel drops the
' pending row. Updates and deletes match on the originally loaded ConcurrencyID, so a row changed
' by someone else is not overwritten.
Imports System.Data
Imports System.Data.OleDb
Imports System.Text
Imports System.Web.UI.WebControls

Public Class dg3tips
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Shows concurrency, database and still-editing messages set by the handlers below.
    ''' </summary>
    Protected WithEvents lblMessage As System.Web.UI.WebControls.Label
    Protected WithEvents btnAddRow As System.Web.UI.WebControls.Button
    ''' <summary>
    ''' The handlers read cells by position: in edit mode cells 1 to 3 hold TextBoxes for
    ''' CompanyName, ContactName and Phone, and cell 5 holds the delete button.
    ''' </summary>
    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid

#Region " Web フォーム デザイナによって生成されたコード "

    'この呼び出しは、Web フォーム デザイナで必要です。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: この呼び出しは ASP.NET Web フォーム デザイナで必要です。
        InitializeComponent()
    End Sub

#End Region

    ' Private declarations
    Private mcon As OleDbConnection
    ''' <summary>
    ''' Built anew on each request and not kept in session. Its commands all share mcon, and Update
    ''' opens and closes that connection itself when it is closed.
    ''' </summary>
    Private mda As OleDbDataAdapter
    ''' <summary>
    ''' The same instance is stored in Session under conSessionKey, and every method that changes it
    ''' writes it back so pending rows survive postbacks.
    ''' </summary>
    Private mdt As DataTable
    ''' <summary>
    ''' A new page object is created per request, so this starts False each time and is set only by
    ''' CheckIsEditing.
    ''' </summary>
    Private IsEditing As Boolean = False
    Private Const conSessionKey = "dg3DataTable"

    ''' <summary>
    ''' Page_Loadイベントハンドラ
    ''' </summary>
    ''' <remarks>
    ''' ページが最初にロードされた時の初期設定を実行します
    ''' </remarks>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' SQL文の設定
        Dim strSQL As String = _
                "Select * From Customers Where CustomerID > 45 Order by CustomerID"

        ' 接続文字列の設定
        Dim strCon As String = _
                String.Format("PROVIDER=Microsoft.Jet.OLEDB.4.0;DATA Source={0}", _
                Server.MapPath("~/webdb/Nwind.mdb"))

        ' OleDbコネクション/アダプタオブジェクトの初期化
        mcon = New OleDbConnection(strCon)
        ' Fill uses this query, so the grid only ever holds customers with IDs above 45, in ID
        ' order.
        mda = New OleDbDataAdapter(strSQL, mcon)

        ' OleDbアダプタの各コマンドオブジェクトの設定
        mda.InsertCommand = CreateInsertCommand()
        ' The Create*Command functions pass mcon into their commands, so they must run after the
        ' connection is created above.
        mda.UpdateCommand = CreateUpdateCommand()
        mda.DeleteCommand = CreateDeleteCommand()

        ' DataTableの作成（ポストバックの場合は、セッションから取得）
        If IsPostBack Then mdt = CType(Session(conSessionKey), DataTable)
        ' Nothing here means a first request or an expired session. If AddingNew is still True in
        ' view state, a blank row is re-added so the open edit item still has a row behind it.
        If mdt Is Nothing Then
            CreateDataTable()
            ' セッションが切れていた場合、追加中の行も作り直す
            If AddingNew Then mdt.Rows.Add(mdt.NewRow())
        End If

        ' ページが最初にロードされた時の処理
        If Not IsPostBack Then
            ' On postbacks the grid restores itself from view state, and each handler rebinds
            ' after it changes data.
            BindDataGrid()
        End If
    End Sub

#Region "DataGrid1 event handlers"

    ''' <summary>
    ''' ItemDataBoundイベントハンドラ 
    ''' </summary>
    ''' <remarks>
    ''' データバインド時に、アイテムの種類によって処理を行います
    ''' </remarks>
    Private Sub DataGrid1_ItemDataBound(ByVal sender As System.Object, _
                            ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) _
                            Handles DataGrid1.ItemDataBound

        ' 現在のアイテムがデータアイテムの場合
        If e.Item.ItemType = ListItemType.Item OrElse _
                e.Item.ItemType = ListItemType.AlternatingItem Then

            ' クライアントスクリプトの設定
            Dim btn As Button = CType(e.Item.Cells(5).Controls(0), Button)
            ' If the user cancels the confirm dialog, the handler returns false and the postback,
            ' and with it the delete, does not happen.
            btn.Attributes.Add("onclick", _
                    "return confirm('削除してよろしいですか？')")

            ' 現在のアイテムがフッターアイテムの場合
        ElseIf e.Item.ItemType = ListItemType.Footer Then

            ' データバインド時のみ実行
            If DataGrid1.ShowFooter Then
                ' フッタに必要でないコントロールを削除し、
                ' 1列で表示（列幅を調整）
                e.Item.Cells.RemoveAt(5)
                e.Item.Cells.RemoveAt(4)
                e.Item.Cells.RemoveAt(3)
                e.Item.Cells.RemoveAt(2)
                e.Item.Cells.RemoveAt(1)
                ' Cells are removed from index 5 down to 1, highest first, so earlier removals
                ' never shift the ones still to go. The single remaining cell then spans all six
                ' columns.
                e.Item.Cells(0).ColumnSpan = 6
            End If
        End If
    End Sub

    ''' <summary>
    ''' ItemCommandイベントハンドラ
    ''' </summary>
    ''' <remarks>
    ''' 編集中データがない場合にのみ実行する処理を実装
    ''' 編集中データがある場合、メッセージ表示
    ''' </remarks>
    Private Sub DataGrid1_ItemCommand(ByVal source As Object, _
            ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) _
            Handles DataGrid1.ItemCommand

        ' IsEditingプロパティをチェック
        CheckIsEditing(e.CommandName)

    End Sub

    ''' <summary>
    ''' EditCommandイベントハンドラ
    ''' </summary>
    ''' <remarks>
    ''' 編集中アイテムがない場合に、編集可能なアイテムを表示 
    ''' また、フッタ非表示に設定
    ''' </remarks>
    Private Sub DataGrid1_EditCommand(ByVal source As System.Object, _
            ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) _
            Handles DataGrid1.EditCommand

        ' 編集中の場合、処理を中止
        If IsEditing Then
            ' ItemCommand has already run CheckIsEditing for this click, so its message stays
            ' shown and the open row is kept.
            Return
        End If
        ' The footer is hidden while a row is in edit mode and shown again by Update and Cancel.
        DataGrid1.ShowFooter = False
        DataGrid1.EditItemIndex = e.Item.ItemIndex
        ' データバインド
        BindDataGrid()

    End Sub

    ''' <summary>
    ''' UpdateCommandイベントハンドラ
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DataGrid1_UpdateCommand(ByVal source As System.Object, _
            ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) _
            Handles DataGrid1.UpdateCommand

        ' 編集中のTextBoxのテキストを取得
        Dim CompanyName As String = CType(e.Item.Cells(1).Controls(0), TextBox).Text
        ' Each edit-mode cell holds its TextBox as its first control; a change to the column order
        ' breaks these casts.
        Dim ContactName As String = CType(e.Item.Cells(2).Controls(0), TextBox).Text
        Dim Phone As String = CType(e.Item.Cells(3).Controls(0), TextBox).Text


        ' A failed insert returns before the flags below are reset, so the new row stays open with
        ' its entered text.
        If AddingNew Then ' 新規アイテムの場合
            ' 登録に失敗した場合、編集中のまま処理を中止
            If InsertRecord(CompanyName, ContactName, Phone) = 0 Then Return


        Else ' 新規アイテムでない場合
            ' DataKeys is filled from CustomerID because BindDataGrid sets DataKeyField before
            ' every bind.
            Dim CustomerID As Int32 = DataGrid1.DataKeys.Item(e.Item.ItemIndex)
            ' The return value is not checked, so the row leaves edit mode whether or not the save
            ' succeeded; a failure is reported only through lblMessage.
            UpdateRecord(CompanyName, ContactName, Phone, CustomerID)

        End If

        ' 処理終了後、重要なフラグ・プロパティの初期化
        AddingNew = False                       ' 新規追加フラグ初期化
        DataGrid1.ShowFooter = True             ' フッタ表示
        DataGrid1.EditItemIndex = -1            ' 編集中アイテムをクリア

        ' 最後に、データバインドオブジェクトとしてのDataTableを更新（※必須）
        CreateDataTable()
        ' The table is refilled just above. The refill gives inserted rows their database
        ' CustomerID in place of the negative temporary one. It also loads the incremented
        ' ConcurrencyID, which the next update must match.
        BindDataGrid()

    End Sub

    ''' <summary>
    ''' CancelCommandイベントハンドラ
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DataGrid1_CancelCommand(ByVal source As System.Object, _
            ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) _
            Handles DataGrid1.CancelCommand

        ' 新規アイテム追加中(AddRowボタンをクリックした場合)の場合
        ' テーブルから現在の編集行を削除してから、表示処理実行
        If AddingNew Then
            ' 現在編集中のレコード(DataRow)を取得
            Dim dr As DataRow
            ' btnAddRow_Click appended the pending row, so it is always the last one.
            ' RejectChanges on a row still in Added state removes it from the table.
            dr = mdt.Rows(mdt.Rows.Count - 1)

            ' DeleteメソッドではなくRejectChangesメソッドを使用※重要
            dr.RejectChanges()
            ' アプリケーションレベルのキャッシュの場合 
            Session(conSessionKey) = mdt
        End If

        ' 処理終了後、重要なフラグ・プロパティの初期化
        AddingNew = False                       ' 新規追加フラグ初期化
        ' These resets match UpdateCommand, so the grid returns to read-only display with the
        ' footer shown.
        DataGrid1.ShowFooter = True             ' フッタ表示
        DataGrid1.EditItemIndex = -1            ' 編集中アイテムをクリア

        ' DataGridをカレントデータをバインディング
        ' レコード削除を反映するため、再描画
        BindDataGrid()
    End Sub

    ''' <summary>
    ''' DeleteCommandイベントハンドラ
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DataGrid1_DeleteCommand(ByVal source As System.Object, _
            ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) _
            Handles DataGrid1.DeleteCommand

        ' 編集中の場合、処理を中止
        If IsEditing Then
            ' As with Edit, deleting is refused while another row is open; CheckIsEditing has
            ' already set the message.
            Return
        End If
        ' 削除するレコードの主キーを取得
        Dim CustomerID As Int32 = DataGrid1.DataKeys.Item(e.Item.ItemIndex)

        ' レコード削除処理
        DeleteRecord(CustomerID)

        ' データグリッドに設定するテーブル再設定
        CreateDataTable()

        ' DataGridをカレントデータをバインディング
        ' レコード削除を反映するため、再描画
        BindDataGrid()
    End Sub

#End Region

    ''' <summary>
    ''' データグリッドに新しいアイテムを追加します。
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub btnAddRow_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddRow.Click
        ' IsEditingプロパティをチェック
        CheckIsEditing("AddRow")
        ' 編集中の場合、処理を中止
        If IsEditing Then
            ' CheckIsEditing was called directly with "AddRow", which is neither Cancel nor
            ' Update, so an open row blocks adding.
            Return
        End If

        ' 新しいレコードを作成
        Dim ndr As DataRow = mdt.NewRow()

        ' DataTableに新しいレコード追加
        mdt.Rows.Add(ndr)

        ' 新規追加フラグをON
        AddingNew = True

        ' セッションに値設定
        Session(conSessionKey) = mdt

        ' データグリッドにデータソースとして再表示
        DataGrid1.ShowFooter = False                    ' フッタ非表示
        ' The grid shows every table row, so the item count equals the index of the appended row.
        ' For example, 5 items (0 to 4) opens index 5.
        DataGrid1.EditItemIndex = DataGrid1.Items.Count ' 最後のアイテムに設定
        BindDataGrid()
    End Sub

    ''' <summary>
    ''' ユーザー定義メソッド：
    ''' データグリッドにデータをバインドします。
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub BindDataGrid()
        ' Every data change goes through here so the grid and DataKeys reflect the current mdt.
        With DataGrid1
            ' DataKeyField に 主キーを設定
            .DataKeyField = "CustomerID"

            '  DataGrid ソースの設定
            .DataSource = mdt
            .DataBind()
        End With
    End Sub

    ''' <summary>
    ''' ユーザー定義メソッド：
    ''' データソース(DataTable)のデータを更新します。
    ''' </summary>
    ''' <param name="strCompanyName">会社名</param>
    ''' <param name="strContactName">連絡先氏名</param>
    ''' <param name="strPhone">電話番号</param>
    ''' <param name="intCustomerID">顧客ID</param>
    ''' <returns>行数</returns>
    ''' <remarks>
    ''' 1. 現在編集中の行を取得
    ''' 2. 行に値を設定
    ''' 3. 更新処理実行
    ''' </remarks>
    Private Function UpdateRecord( _
            ByVal strCompanyName As String, _
            ByVal strContactName As String, _
            ByVal strPhone As String, _
            ByVal intCustomerID As Integer) _
            As Integer

        ' 更新行数用
        Dim result As Integer = 0

        ' DataTableから編集中のDataRowを検索し取得
        Dim dr As DataRow
        ' Find depends on the primary key set in CreateDataTable. It returns Nothing if the row is
        ' not in the table, and the method then returns 0 without saving.
        dr = mdt.Rows.Find(intCustomerID)


        ' レコードが取得できた場合、更新処理
        If Not dr Is Nothing Then

            ' 更新するデータを設定
            dr("CompanyName") = strCompanyName
            ' Changing the fields marks the row Modified, so Update runs UpdateCommand for it
            ' using the row's original CustomerID and ConcurrencyID.
            dr("ContactName") = strContactName
            dr("Phone") = strPhone

            ' データの保存
            Try
                ' 更新
                mda.Update(mdt)
                ' Update raises DBConcurrencyException when the WHERE clause matches no row, which
                ' happens when ConcurrencyID changed in the database or the row is gone.
                result = 1
            Catch ex As DBConcurrencyException
                lblMessage.Text = "他のユーザーから変更されています！ 再試行してください..."
                ' The session copy is still refreshed by Finally, so the modified row stays
                ' pending in the table.
                Return result

            Catch ex As Exception
                lblMessage.Text = ex.Message
                Return result

            Finally
                ' アプリケーションレベルのキャッシュの場合 
                Session(conSessionKey) = mdt

            End Try

        End If ' レコード更新処理

        Return result

    End Function

    ''' <summary>
    ''' ユーザー定義メソッド：
    ''' 現在のカレントアイテムのレコードを削除します。
    ''' </summary>
    ''' <returns>String // 終了ステータスコード</returns>
    ''' <remarks>
    ''' 1. カレントアイテムのレコード(DataRow)を取得
    ''' 2. 削除処理実行
    ''' </remarks>
    Private Function DeleteRecord(ByVal intCustomerID As Integer) As String

        ' 終了コード
        Dim result As Integer = 0

        ' DataTableから編集中のDataRowを検索し取得
        Dim dr As DataRow
        ' Find returns Nothing when the row is not in the table, and then no delete is attempted
        ' and 0 is returned. A row another user deleted is still there, and its delete fails with
        ' DBConcurrencyException.
        dr = mdt.Rows.Find(intCustomerID)

        ' Delete処理
        If Not (dr Is Nothing) Then
            ' Delete marks the row Deleted, and Update then sends DeleteCommand with the row's
            ' original key and ConcurrencyID.
            dr.Delete()
            ' データの保存
            Try
                mda.Update(mdt)
                result = 1
            Catch ex As DBConcurrencyException
                lblMessage.Text = "他のユーザーから変更されています！ 再試行してください..."
                Return result

            Catch ex As Exception
                lblMessage.Text = ex.Message
                Return result

            Finally
                ' アプリケーションレベルのキャッシュの場合 
                Session(conSessionKey) = mdt

            End Try

        End If

        ' The Integer result is converted to this function's String return type, giving "1" or
        ' "0"; DeleteCommand ignores it.
        Return result

    End Function

    ''' <summary>
    ''' ユーザー定義メソッド：
    ''' データベースに新しいレコードを登録します。
    ''' </summary>
    ''' <param name="strCompanyName">会社名</param>
    ''' <param name="strContactName">連絡先氏名</param>
    ''' <param name="strPhone">電話番号</param>
    ''' <returns>Int32 // 終了ステータスコード</returns>
    ''' <remarks></remarks>
    Private Function InsertRecord( _
            ByVal strCompanyName As String, _
            ByVal strContactName As String, _
            ByVal strPhone As String) _
            As Integer

        ' 終了コード
        Dim result As Integer = 0

        ' btnAddRow_Clickで追加した最後の行を取得
        Dim dr As DataRow
        ' Only the pending added row is filled here; its CustomerID is the negative temporary
        ' value from CreateDataTable.
        dr = mdt.Rows(mdt.Rows.Count - 1)

        ' 項目を更新
        dr("CompanyName") = strCompanyName
        dr("ContactName") = strContactName
        dr("Phone") = strPhone

        Try
            ' Update sends every pending change in mdt, with the added row going through
            ' InsertCommand, which leaves CustomerID for the database to assign.
            mda.Update(mdt)
            result = 1
        Catch ex As Exception
            ' Any failure, including a value too long for a parameter size, returns 0, so
            ' UpdateCommand keeps the row open.
            lblMessage.Text = ex.Message
        End Try

        Return result
    End Function

    ''' <summary>
    ''' ユーザー定義メソッド：
    ''' DataAdapterオブジェクトのInsertCommandプロパティを初期化します。
    ''' </summary>
    ''' <returns>OleDbCommand オブジェクト</returns>
    Private Function CreateInsertCommand() As OleDbCommand

        ' StringBuilderクラスを使用してSQL文を作成
        Dim strInsertCmd As New StringBuilder()

        ' The column list names no CustomerID, so the database supplies the key.
        With strInsertCmd
            .Append("INSERT INTO Customers " & vbCrLf)
            .Append("(CompanyName, " & vbCrLf)
            .Append("ContactName, " & vbCrLf)
            .Append("Phone) " & vbCrLf)
            .Append("VALUES (?, ?, ?)")
        End With

        ' OleDbCommandオブジェクトを生成し、
        Dim insertCommand As New OleDbCommand(strInsertCmd.ToString(), mcon)

        ' SQL文のパラメータを設定
        With insertCommand.Parameters
            ' OLE DB binds ? placeholders by position, so the order of these Adds must match the
            ' SQL. The names are only labels, and the last argument maps each parameter to its
            ' DataTable column.
            .Add("1", OleDbType.WChar, 40, "CompanyName")
            .Add("2", OleDbType.WChar, 30, "ContactName")
            .Add("3", OleDbType.WChar, 24, "Phone")
        End With

        ' 作成したオブジェクトを返します。
        Return insertCommand
    End Function

    ''' <summary>
    ''' ユーザー定義メソッド：
    ''' DataAdapterオブジェクトのCreateUpdateCommandプロパティを初期化します。
    ''' </summary>
    ''' <returns>OleDbCommand オブジェクト</returns>
    Private Function CreateUpdateCommand() As OleDbCommand

        ' StringBuilderクラスを使用してSQL文を作成
        ' ※同時更新を考慮して競合検出用のフィールドを設定
        Dim strUpdateCmd As New StringBuilder()

        ' Every update bumps ConcurrencyID, so a row loaded before someone else's update no longer
        ' matches this WHERE clause.
        With strUpdateCmd
            .Append("UPDATE Customers " & vbCrLf)
            .Append("SET CompanyName=?, " & vbCrLf)
            .Append("ContactName=?, " & vbCrLf)
            .Append("Phone=?, " & vbCrLf)
            ' For example, a row loaded with ConcurrencyID 3 updates only while the database still
            ' holds 3, and then leaves 4.
            .Append("ConcurrencyID=ConcurrencyID+1 " & vbCrLf)
            .Append("WHERE CustomerID=? AND " & vbCrLf)
            .Append("ConcurrencyID=?")
        End With

        ' OleDbCommandオブジェクトを生成し、
        Dim updateCommand As New OleDbCommand(strUpdateCmd.ToString(), mcon)

        ' SQL文のパラメータを設定
        With updateCommand.Parameters
            .Add("1", OleDbType.WChar, 40, "CompanyName")
            .Add("2", OleDbType.WChar, 30, "ContactName")
            .Add("3", OleDbType.WChar, 24, "Phone")

            ' 条件指定：楽天的排他制御
            Dim prm As OleDbParameter
            prm = .Add("4", OleDbType.Integer, 10, "CustomerID")
            ' Original values are used so the key and stamp match what was loaded, not any edited
            ' current value.
            prm.SourceVersion = DataRowVersion.Original

            prm = .Add("5", OleDbType.Integer, 10, "ConcurrencyID")
            prm.SourceVersion = DataRowVersion.Original
        End With

        ' 作成したオブジェクトを返します。
        Return updateCommand

    End Function

    ''' <summary>
    ''' ユーザー定義メソッド：
    ''' DataAdapterオブジェクトのCreateDeleteCommandプロパティを初期化します。
    ''' </summary>
    ''' <returns>OleDbCommand オブジェクト</returns>
    Private Function CreateDeleteCommand() As OleDbCommand

        ' StringBuilderクラスを使用してSQL文を作成
        Dim strDeleteCmd As New StringBuilder()

        ' The row is deleted only if its ConcurrencyID is unchanged since loading; otherwise zero
        ' rows are affected and Update raises DBConcurrencyException.
        With strDeleteCmd
            .Append("DELETE FROM Customers " & vbCrLf)
            .Append("WHERE CustomerID=? AND " & vbCrLf)
            .Append("ConcurrencyID=?")

        End With

        ' OleDbCommandオブジェクトを生成し、
        Dim deleteCommand As New OleDbCommand(strDeleteCmd.ToString(), mcon)

        ' SQL文のパラメータを設定
        With deleteCommand.Parameters
            ' 条件指定：楽天的排他制御
            Dim prm As OleDbParameter
            ' Positional parameters in WHERE order, both taken from the row's original version
            ' because a Deleted row has no current values.
            prm = .Add("1", OleDbType.Integer, 10, "CustomerID")
            prm.SourceVersion = DataRowVersion.Original

            prm = .Add("2", OleDbType.Integer, 10, "ConcurrencyID")
            prm.SourceVersion = DataRowVersion.Original
        End With

        ' 作成したオブジェクトを返します。
        Return deleteCommand
    End Function

    ''' <summary>
    ''' ユーザー定義メソッド：
    ''' メモリ上にデータテーブルを作成します。
    ''' </summary>
    Public Sub CreateDataTable()

        ' 新しい DataTable を作成します。
        mdt = New DataTable()

        ' DataAdapter オブジェクトの Fill メソッドに DataTable を設定します。
        mda.Fill(mdt)

        ' レコードが新たに追加される際に IDENTITY フィールドに設定する値の定義、
        ' また Delete 実行される場合に備えて主キーの設定を行います。
        Dim dc As DataColumn = mdt.Columns("CustomerID")

        ' Seed -1 and step -1 give added rows -1, -2 and so on, which cannot collide with the
        ' positive IDs this query loads.
        With dc
            ' 常に自動採番開始番号：-1（終了番号：なし）、増分： -1 であるフィールド

            .AutoIncrement = True
            ' The primary key set below is what Rows.Find in UpdateRecord and DeleteRecord needs.
            .AutoIncrementSeed = -1
            .AutoIncrementStep = -1
        End With

        ' テーブルに主キーを設定
        mdt.PrimaryKey = New DataColumn() {dc}

        ' Session オブジェクトに DataTable を格納します。
        Session(conSessionKey) = mdt
    End Sub

    ''' <summary>
    ''' ユーザー定義メソッド：
    ''' 編集中アイテムがある場合と無い場合で、処理を切り分けます。
    ''' </summary>
    ''' <param name="strCommandName">
    ''' クライアント側から送られたコマンド名（e.CommandName)
    ''' </param>
    Public Sub CheckIsEditing(ByVal strCommandName As String)

        ' EditItemIndex is -1 when no row is open. For example, clicking Edit on another row while
        ' row 2 is open sets IsEditing, and EditCommand then returns. Update and Cancel must still
        ' pass so the open row can be closed.
        If DataGrid1.EditItemIndex <> -1 Then
            ' EditItemIndexに何らかの値が代入されている場合、
            ' 編集中アイテムが存在することを表します。
            ' 従ってEditItemIndexの値が初期値(-1)でなければ、
            ' 編集中であるといえます。
            ' ※現在のコマンド：Cancel, Updateは例外

            If strCommandName <> "Cancel" AndAlso _
               strCommandName <> "Update" Then

                ' The page still renders, so this message is what the user sees instead of the
                ' requested action.
                lblMessage.Text = "編集中のデータがまだ保存されていません！"
                IsEditing = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' プロパティ:
    ''' 現在のモードが新規追加か、確認します。
    ''' </summary>
    Public Property AddingNew() As Boolean
        Get
            ' 追加モードプロパティの取得
            Dim obj As Object = ViewState("AddingNew")

            ' View state persists only across postbacks of this page, so a missing value, as on a
            ' first load, means not adding.
            If obj Is Nothing Then
                Return False
            End If
            Return CBool(obj)
        End Get
        Set(ByVal Value As Boolean)
            ' 追加モードプロパティの変更
            ViewState("AddingNew") = Value
        End Set
    End Property

End Class
