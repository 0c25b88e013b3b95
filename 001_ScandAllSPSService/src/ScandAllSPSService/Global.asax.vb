Imports System.Web
Imports System.Web.SessionState

Namespace ScandAllSPSService
''' <summary>
''' Application class whose lifecycle handlers are all empty, so application start, each session and
''' request, authentication, errors and shutdown run with no custom code; ASP.NET binds these
''' handlers by their Application_ and Session_ names.
''' </summary>
Public Class [Global]
    Inherits System.Web.HttpApplication

#Region " コンポーネント デザイナで生成されたコード "

    ''' <summary>
    ''' Only builds the designer's component container; no other state is set up here.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'この呼び出しは、コンポーネント デザイナで必要です。
        InitializeComponent()

        '初期化は InitializeComponent() 呼び出しの後で行ってください。

    End Sub

    'コンポーネント デザイナで必要
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは、コンポーネント デザイナで必要です。
    'コンポーネント デザイナを使用して変更可能です。 
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

#End Region

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' アプリケーションが開始された際に呼び出されるコードをここで設定します。

    End Sub

    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' セッションが開始したときコードを起動します。

    End Sub

    Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' 要求の開始ごとに呼び出されます。

    End Sub

    Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' セキュリティ要求の成功ごとに、呼び出されます。

    End Sub

    ''' <summary>
    ''' Empty, so unhandled errors fall through to the default ASP.NET error handling.
    ''' </summary>
    Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
        ' エラーの発生時に呼び出されます。

    End Sub

    Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
        ' セッションの終了時に呼び出されます。

    End Sub

    Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)
        ' アプリケーションの終了時に呼び出されます。

    End Sub

End Class
End Namespace
