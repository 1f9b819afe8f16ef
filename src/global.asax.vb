''' <summary>
''' Holds the application-wide and session-wide event handlers, none of which run code of their own.
''' </summary>
Public Class [Global]
    Inherits System.Web.HttpApplication

#Region " コンポーネント デザイナで生成されたコード "

    ''' <summary>
    ''' The constructor only creates the components container through InitializeComponent.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'この呼び出しはコンポーネント デザイナで必要です。
        InitializeComponent()

    End Sub

    'メモ: 以下のプロシージャは、コンポーネント デザイナで必要です。
    'コンポーネント デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

#End Region

    ''' <summary>
    ''' Every handler from here to the end is empty, so startup, requests, authentication, errors
    ''' and session events get only the framework's default handling.
    ''' </summary>
    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' アプリケーションが起動されたときに発生します。
    End Sub

    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' セッションが開始したときに発生します。
    End Sub

    Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' 要求が行われるたびに発生します。
    End Sub

    Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' ユーザーを認証しようとしたときに発生します。
    End Sub

    Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
        ' エラーが発生したときに発生します。
    End Sub

    Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
        ' セッションの終了時に発生します。
    End Sub

    Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)
        ' アプリケーションの終了時に発生します。
    End Sub

End Class
