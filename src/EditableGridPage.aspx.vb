' Shows customer rows in a DataGrid whose rows can be edited one at a time, saving through an
' OleDbDataAdapter whose UPDATE comes from an OleDbCommandBuilder. The DataTable is cached in
' Session under its own key. CreateDataTable rebuilds it only when it is missing, which includes
' after a failed save set it to Nothing. Each command passes DataGrid1_ItemCommand first, where
' CheckIsEditing flags an Edit while a row is already open, and the Edit handler then does
' nothing.
Imports System.Data.OleDb
Imports System.Web.UI.WebControls

Public Class EditableGridPage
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
    ''' This is fresh on each request and set only by CheckIsEditing during the same postback.
    ''' </summary>
    Dim IsEditing As Boolean = False

    ''' <summary>
    ''' This key differs from the deletable grid page, so each page keeps its own cached table.
    ''' </summary>
    Private Const conSessionKey As String = "dg1DataTable"

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: この呼び出しは ASP.NET Web フォーム デザイナで必要です。
        'この場所にユーザー コードで初期化を追加してください。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim strSQL As String = "Select CustomerID, CompanyName, ContactName, Phone " & _
                        "From Customers Where CustomerID > 45 Order by CustomerID"
        Dim strConnection As String = String.Format("PROVIDER=Microsoft.Jet.OLEDB.4.0;" & _
                                                    "DATA Source={0}", Server.MapPath("~/webdb/Nwind.mdb"))

        mcon = New OleDbConnection(strConnection)
        mda = New OleDbDataAdapter(strSQL, mcon)
        mcb = New OleDbCommandBuilder(mda)

        If Not IsPostBack Then

            'バインド
            BindDataGrid()

        Else
            ' The grid is not rebound on postback. If Session lost the table, or a failed save
            ' stored Nothing, CreateDataTable refills it here.
            mdt = CType(Session(conSessionKey), DataTable)
            ' Sessionが切れていれば、DataTableを作り直す
            CreateDataTable()

        End If

    End Sub

#Region " コマンドイベントプロシージャー "

    ''' <summary>
    ''' DataGrid raises ItemCommand before EditCommand, so IsEditing is set before
    ''' DataGrid1_EditCommand checks it.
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

    Private Sub DataGrid1_UpdateCommand(ByVal source As Object, _
            ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) _
            Handles DataGrid1.UpdateCommand

        '◆TextBoxオブジェクトから値を取り出す
        Dim strCompanyName As String = CType( _
                        e.Item.Cells(1).Controls(0), TextBox).Text    'TextBoxに変換
        Dim strContactName As String = CType( _
                        e.Item.Cells(2).Controls(0), TextBox).Text    'TextBoxに変換
        Dim strPhone As String = CType( _
                        e.Item.Cells(3).Controls(0), TextBox).Text    'TextBoxに変換

        ' The key lookup works only because BindDataGrid set DataKeyField to CustomerID.
        Dim intCustomerID As Integer = CInt(DataGrid1.DataKeys(e.Item.ItemIndex))

        '◆更新用メソッドを呼ぶ
        UpdateRecord(strCompanyName, strContactName, strPhone, intCustomerID)

        '◆アイテムを非編集モードにする
        DataGrid1.EditItemIndex = -1

        '◆再度作成し直す
        BindDataGrid()

    End Sub
    Private Sub DataGrid1_CancelCommand(ByVal source As Object, _
            ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) _
            Handles DataGrid1.CancelCommand

        '◆非編集モードにする
        DataGrid1.EditItemIndex = -1

        '◆再度作成し直す
        BindDataGrid()

    End Sub


#End Region

#Region " 独自プロシージャー "

    ''' <summary>
    ''' The table is filled only when mdt is Nothing. DataKeyField must be set before DataBind so
    ''' DataKeys gets the CustomerID values.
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

        ' Find relies on the primary key from CreateDataTable. An unknown CustomerID skips the
        ' save and returns 0.
        Dim dr As DataRow = mdt.Rows.Find(intCustomerID)
        If Not dr Is Nothing Then

            '新しい値を代入する
            dr("CompanyName") = strCompanyName
            dr("ContactName") = strContactName
            dr("Phone") = strPhone

            Try
                '更新する
                mda.Update(mdt)
                ' UpdateCommand discards this result.
                intRC = 1

            Catch ex As DBConcurrencyException
                'エラー処理
                lblMessage.Text = "他のユーザーから変更されています！ 再試行してください..."
                'Nothingに変える
                mdt = Nothing

            Catch ex As Exception
                'エラー処理
                lblMessage.Text = ex.Message
                ' Either failure clears the table, so the BindDataGrid after the save reloads rows
                ' from the database.
                mdt = Nothing

            Finally
                ' Session receives the same table after success, or Nothing after a failure.
                Session(conSessionKey) = mdt

            End Try

        End If
        Return intRC

    End Function

    Public Sub CheckIsEditing(ByVal strCommandName As String)

        '編集されているかチェックする
        If DataGrid1.EditItemIndex <> -1 Then

            ' A row left open from an earlier request still counts, because EditItemIndex is kept
            ' in view state. Only Cancel and Update pass without the warning.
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

            ' Setting the key after Fill lets Rows.Find locate rows by CustomerID.
            mdt.PrimaryKey = New DataColumn() {mdt.Columns("CustomerID")}

            'Sessionに保存する
            Session(conSessionKey) = mdt

        End If

    End Sub


#End Region

End Class
