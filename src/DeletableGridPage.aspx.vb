' Shows customer rows in a DataGrid and lets the user edit or delete one row at a time, saving
' through an OleDbDataAdapter whose UPDATE and DELETE commands come from an OleDbCommandBuilder.
' The filled DataTable is cached in Session, so postbacks reuse it. Page_Load rebuilds the adapter
' on every request, and CreateDataTable refills the table only when Session holds none. Each grid
' command passes DataGrid1_ItemCommand first, which sets IsEditing when another command arrives
' while a row is open, and the Edit and Delete handlers then stop early. After a failed save the
' cached table is dropped, so the following BindDataGrid reloads from the database.
Imports System.Data.OleDb
Imports System.Web.UI.WebControls

Public Class DeletableGridPage
    Inherits System.Web.UI.Page

#Region " Web フォーム デザイナで生成されたコード "

    'この呼び出しは ASP.NET Web フォーム デザイナで必要です
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    Protected WithEvents lblMessage As System.Web.UI.WebControls.Label
    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid

    Private designerPlaceholderDeclaration As System.Object
    Dim mcon As OleDbConnection
    Dim mcb As OleDbCommandBuilder
    Dim mda As OleDbDataAdapter
    Dim mdt As DataTable
    ''' <summary>
    ''' Starts as False on every request, because ASP.NET creates a new page instance for each one;
    ''' only CheckIsEditing sets it.
    ''' </summary>
    Dim IsEditing As Boolean = False


    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: この呼び出しは ASP.NET Web フォーム デザイナで必要です。
        'この場所にユーザー コードで初期化を追加してください。
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' The editable grid page uses a different key, so the two cached tables never overwrite each
    ''' other in one session.
    ''' </summary>
    Private Const conSessionKey As String = "dg2DataTable"

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim strSQL As String = "Select CustomerID, CompanyName, ContactName, Phone " & _
                        "From Customers Where CustomerID > 45 Order by CustomerID"
        Dim strConnection As String = String.Format("PROVIDER=Microsoft.Jet.OLEDB.4.0;" & _
                                                    "DATA Source={0}", Server.MapPath("~/webdb/Nwind.mdb"))

        mcon = New OleDbConnection(strConnection)
        mda = New OleDbDataAdapter(strSQL, mcon)
        ' The builder derives the UPDATE and DELETE statements used by mda.Update from the SELECT
        ' above, which is why CustomerID must stay in that query.
        mcb = New OleDbCommandBuilder(mda)

        If Not IsPostBack Then

            'バインド
            BindDataGrid()

        Else
            ' If the session expired or a failed save stored Nothing, mdt is Nothing here and
            ' CreateDataTable refills it. The grid is not rebound, since its rows come back from
            ' view state and the handlers rebind when needed.
            mdt = CType(Session(conSessionKey), DataTable)
            ' Sessionが切れていれば、DataTableを作り直す
            CreateDataTable()

        End If

    End Sub

#Region " コマンド　イベントプロシージャー "

    ''' <summary>
    ''' Only data rows get the confirm script, so header, footer and edit rows are skipped. The cast
    ''' needs the sixth cell's first control to be a Button. When confirm returns false, the
    ''' postback is cancelled and DeleteCommand never fires.
    ''' </summary>
    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound

        '確認メッセージを出力するコード
        If e.Item.ItemType = ListItemType.Item OrElse _
                e.Item.ItemType = ListItemType.AlternatingItem Then

            'ボタンを取り出す
            Dim btnDel As Button = CType( _
                            e.Item.Cells(5).Controls(0), Button)

            '確認用のダイアログボックスに文字列を指定する
            btnDel.Attributes.Add("onclick", "return confirm('削除してよろしいですか？')")

        End If

    End Sub

    ''' <summary>
    ''' DataGrid raises ItemCommand before the specific Edit, Update, Cancel or Delete event, so
    ''' IsEditing is already set when those handlers test it.
    ''' </summary>
    Private Sub DataGrid1_ItemCommand(ByVal source As Object, _
            ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) _
            Handles DataGrid1.ItemCommand

        '編集中なのかチェック
        CheckIsEditing(e.CommandName)

    End Sub

    Private Sub DataGrid1_EditCommand(ByVal source As Object, _
            ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) _
            Handles DataGrid1.EditCommand

        '既に編集中なら処理を終える
        If IsEditing Then Exit Sub '処理終える

        '現在選択されている行が編集モードになることを指定
        DataGrid1.EditItemIndex = e.Item.ItemIndex

        '再度バインド
        BindDataGrid()

    End Sub

    Private Sub DataGrid1_UpdateCommand(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) _
                Handles DataGrid1.UpdateCommand

        '値を取り出す
        '◆TextBoxオブジェクトから値を取り出す
        Dim strCompanyName As String = CType( _
                        e.Item.Cells(1).Controls(0), TextBox).Text    'TextBoxに変換
        Dim strContactName As String = CType( _
                        e.Item.Cells(2).Controls(0), TextBox).Text    'TextBoxに変換
        Dim strPhone As String = CType( _
                        e.Item.Cells(3).Controls(0), TextBox).Text    'TextBoxに変換

        ' DataKeys holds each row's CustomerID because BindDataGrid sets DataKeyField, and the
        ' same item index selects both the text boxes and the key.
        Dim intCustomerID As Integer = CInt(DataGrid1.DataKeys(e.Item.ItemIndex))

        '◆更新用メソッドを呼ぶ
        UpdateRecord(strCompanyName, strContactName, strPhone, intCustomerID)

        '◆アイテムを非編集モードにする
        DataGrid1.EditItemIndex = -1

        '◆再度作成し直す
        BindDataGrid()

    End Sub
    ''' <summary>
    ''' CheckIsEditing never flags Cancel, so this always closes the edit row; the typed values are
    ''' dropped simply by not being read.
    ''' </summary>
    Private Sub DataGrid1_CancelCommand(ByVal source As Object, _
            ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) _
            Handles DataGrid1.CancelCommand

        '◆非編集モードにする
        DataGrid1.EditItemIndex = -1

        '◆再度作成し直す
        BindDataGrid()

    End Sub

    Private Sub DataGrid1_DeleteCommand(ByVal source As Object, _
            ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) _
            Handles DataGrid1.DeleteCommand

        '既に編集中なら処理を終える
        If IsEditing Then Exit Sub '処理終える

        'データキーを取り出す
        Dim intCustomerID As Integer = CInt(DataGrid1.DataKeys(e.Item.ItemIndex))

        '行を削除する
        DeleteRecord(intCustomerID)

        '再度作成し直す
        BindDataGrid()

    End Sub

#End Region

#Region " 独自プロシージャー "

    ''' <summary>
    ''' CreateDataTable runs first so mdt is never Nothing when bound, and DataKeyField is set
    ''' before DataBind so DataKeys is filled.
    ''' </summary>
    Public Sub BindDataGrid()

        'DataTableを作る
        CreateDataTable()

        'データをバインド
        With DataGrid1
            .DataKeyField = "CustomerID"
            .DataSource = mdt
            .DataBind()
        End With

    End Sub

    Private Function UpdateRecord(ByVal strCompanyName As String, _
                                ByVal strContactName As String, _
                                ByVal strPhone As String, _
                                ByVal intCustomerID As Integer) As Integer

        Dim intRC As Integer = 0

        ' Find searches the primary key set in CreateDataTable. A CustomerID absent from the
        ' cached table leaves everything unchanged and returns 0.
        Dim dr As DataRow = mdt.Rows.Find(intCustomerID)
        If Not dr Is Nothing Then

            '新しい値を代入する
            dr("CompanyName") = strCompanyName
            dr("ContactName") = strContactName
            dr("Phone") = strPhone

            Try
                '更新する
                mda.Update(mdt)
                ' The method returns 1 only after a successful Update; UpdateCommand ignores the
                ' result.
                intRC = 1

            Catch ex As DBConcurrencyException
                'エラー処理
                lblMessage.Text = "他のユーザーから変更されています！ 再試行してください..."
                ' The adapter raises this when the UPDATE matched no row, for example after
                ' another user changed the row since the fill. Dropping the table makes the
                ' following BindDataGrid reload current values.
                mdt = Nothing

            Catch ex As Exception
                'エラー処理
                lblMessage.Text = ex.Message
                mdt = Nothing

            Finally
                ' This runs on success and on failure. On success Session keeps the same table
                ' with its changes accepted; on failure it stores Nothing, so later postbacks also
                ' refill.
                Session(conSessionKey) = mdt

            End Try

        End If
        Return intRC

    End Function

    Private Function DeleteRecord(ByVal intCustomerID As Integer) As String

        Dim intRC As Integer = 0

        Dim dr As DataRow = mdt.Rows.Find(intCustomerID)
        'DataRowがあるなら
        If Not dr Is Nothing Then
            ' Delete only marks the row as Deleted; mda.Update then sends the DELETE and removes
            ' the row from the table once it succeeds.
            dr.Delete()

            Try
                '更新する
                mda.Update(mdt)
                intRC = 1

            Catch ex As DBConcurrencyException
                'エラー処理
                lblMessage.Text = "他のユーザーから変更されています！ 再試行してください..."
                'Nothingに変える
                mdt = Nothing
            Catch ex As Exception
                'エラー処理
                lblMessage.Text = ex.Message
                mdt = Nothing
            Finally
                Session(conSessionKey) = mdt

            End Try

        End If


        ' The method returns "1" after a successful delete and "0" otherwise; DeleteCommand
        ' discards it.
        Return CStr(intRC)
    End Function

    Public Sub CheckIsEditing(ByVal strCommandName As String)

        '編集されているかチェックする
        If DataGrid1.EditItemIndex <> -1 Then

            ' EditItemIndex survives postbacks in view state, so a row opened earlier still
            ' counts. Any command name other than Cancel or Update, such as Edit or Delete, gets
            ' the warning.
            If strCommandName <> "Cancel" AndAlso strCommandName <> "Update" Then

                lblMessage.Text = "編集中のデータがまだ保存されていません！"
                IsEditing = True

            End If

        End If

    End Sub

    Public Sub CreateDataTable()

        'NothingならDataTableを作る
        If mdt Is Nothing Then

            'DataTableを作る
            mdt = New DataTable

            mda.Fill(mdt)

            ' The key is set after Fill, on the CustomerID column that Fill created, so Rows.Find
            ' can look rows up by that value.
            mdt.PrimaryKey = New DataColumn() {mdt.Columns("CustomerID")}

            'Sessionに保存する
            Session(conSessionKey) = mdt

        End If

    End Sub


#End Region

End Class
