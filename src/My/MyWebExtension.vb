' Adds Computer, User, Request, Response and Log to the My namespace for web projects, and is
' compiled only when _MyType is not "Empty". Computer, User and Log come from lazy per-thread
' providers held in read-only fields. Request and Response are read from the current HTTP context
' on every access.
#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' 用來定義 My 命名空間中可用之屬性的模組。
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyWebExtension
        ''' <summary>
        ''' ThreadSafeObjectProvider creates its object on the first GetInstance call and keeps a
        ''' separate one for each thread, so code on different threads does not share one instance.
        ''' </summary>
        Private ReadOnly s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.ServerComputer)
        Private ReadOnly s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.WebUser)
        Private ReadOnly s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.AspLog)
        ''' <summary>
        ''' 傳回目前之主機電腦的資訊。
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.
        SuppressMessageAttribute("Microsoft.Performance", 
        "CA1811:AvoidUncalledPrivateCode")>
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.ServerComputer
            Get
                ' Each read on the same thread returns the same ServerComputer rather than a new
                ' one.
                Return s_Computer.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' 傳回目前的 Web 使用者之資訊。
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.
        SuppressMessageAttribute("Microsoft.Performance", 
        "CA1811:AvoidUncalledPrivateCode")>
        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.WebUser
            Get
                Return s_User.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' 傳回要求物件。
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.
        SuppressMessageAttribute("Microsoft.Performance", 
        "CA1811:AvoidUncalledPrivateCode")> _
        <Global.System.ComponentModel.
        Design.HelpKeyword("My.Request")> _
        Friend ReadOnly Property Request() _
        As Global.System.Web.HttpRequest
            <Global.System.Diagnostics.
            DebuggerHidden()> _
            Get
                ' HttpContext.Current is null outside a request, for example on a background
                ' thread, so the property returns Nothing there instead of throwing.
                Dim CurrentContext As Global.System.Web.HttpContext = Global.System.Web.HttpContext.Current
                If CurrentContext IsNot Nothing Then
                    Return CurrentContext.Request
                End If
                Return Nothing
            End Get
        End Property
        ''' <summary>
        ''' 傳回回應物件。
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.
        SuppressMessageAttribute("Microsoft.Performance", 
        "CA1811:AvoidUncalledPrivateCode")> _
        <Global.System.ComponentModel.
        Design.HelpKeyword("My.Response")> _
        Friend ReadOnly Property Response() _
        As Global.System.Web.HttpResponse
            <Global.System.Diagnostics.
            DebuggerHidden()> _
            Get
                Dim CurrentContext _
                As Global.System.Web.HttpContext = _
                Global.System.Web.HttpContext.Current
                ' Same guard as Request: when there is no current context, the property yields
                ' Nothing, so callers must check the result before writing to it.
                If CurrentContext IsNot Nothing Then
                    Return CurrentContext.Response
                End If
                Return Nothing
            End Get
        End Property
        ''' <summary>
        ''' 傳回 Asp 記錄物件。
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.
        SuppressMessageAttribute("Microsoft.Performance", 
        "CA1811:AvoidUncalledPrivateCode")>
        Friend ReadOnly Property Log() _
        As Global.Microsoft.VisualBasic.Logging.AspLog
            Get
                ' Returns this thread's AspLog, which the provider creates on first access and
                ' reuses afterwards.
                Return s_Log.GetInstance()
            End Get
        End Property
    End Module
End Namespace

#End If
