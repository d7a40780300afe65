Imports System.Web
Imports System.Web.SessionState

''' <summary>
''' Hooks the ASP.NET application and session events for the service site, but every handler body
''' below is empty, so requests reach the web methods with no extra work here.
''' </summary>
Public Class [Global]
    Inherits System.Web.HttpApplication

#Region " Web Form Designer Generated Code "

    '该调用是 Web 窗体设计器所必需的。
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Creates the designer container that holds any designer-added components for this application
    ''' object.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        '该调用是 Web 窗体设计器所必需的。
        InitializeComponent()

        '在 InitializeComponent() 调用之后添加任何初始化
    End Sub

    'Web 窗体设计器所必需的
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

#End Region

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' 在应用程序启动时执行代码
    End Sub

    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' 在会话启动时执行代码
    End Sub

    Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' 在每个请求开始时执行代码
    End Sub

    Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' 在试图进行安全使用时执行代码
    End Sub

    ''' <summary>
    ''' Unhandled errors are not logged or changed here; each web method catches its own errors and
    ''' returns a code.
    ''' </summary>
    Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
        ' 在错误发生时执行代码
    End Sub

    Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
        ' 在会话结束时执行代码
    End Sub

    Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)
        ' 在应用程序结束时执行代码
    End Sub

End Class
