' Application class for the site, with every lifecycle handler left empty, so it adds no behavior
' beyond System.Web.HttpApplication.
Imports System.Web
Imports System.Web.SessionState

Public Class [Global]
    Inherits System.Web.HttpApplication

#Region " コンポーネント デザイナで生成されたコード "
    
    ''' <summary>
    ''' The designer-managed constructor only creates the components container through
    ''' InitializeComponent.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'コンポーネント デザイナで必要なコール
        InitializeComponent()

    End Sub
    
    ''' <summary>
    ''' Container created in InitializeComponent; nothing is added to it.
    ''' </summary>
    Private components As System.ComponentModel.IContainer
    
    'メモ: 次のプロシージャはコンポーネント デザイナで必要です
    'コンポーネント デザイナを使用して変更できます。
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub
    
#End Region

    ''' <summary>
    ''' Application, session and request events all reach empty handlers; code placed in them runs
    ''' for each application start, session or request.
    ''' </summary>
    Public Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' アプリケーションが開始したときのコードをここに記述します
        
    End Sub
 
    Public Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' セッションが開始したときのコードを記述します
        
    End Sub
 
    Public Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' 新しい要求ごとに開始
        
    End Sub
 
    Public Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' セキュリティを使用している場合で、認証を試みるセキュリティ デバイスを使用して
        ' 認証を試みているときに開始します
        
    End Sub
 
    Public Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
        ' エラーが発生したときに開始

    End Sub
 
    Public Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
        ' セッションが終了したときに開始
        
    End Sub
 
    Public Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)
        ' アプリケーションが終了したときに開始
        
    End Sub
       
End Class
