Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks

''' <summary>
''' Handler global de exceções — instala hooks para capturar TODAS as exceções não tratadas.
''' </summary>
Public Module GlobalExceptionHandler

    Private ReadOnly _logLock As New Object()
    Private _installed As Boolean = False

    ''' <summary>Instala os hooks de exceção global. Chame uma vez no início da aplicação.</summary>
    Public Sub Install()
        ' The guard keeps the handlers from being subscribed twice, which would log every
        ' exception twice.
        If _installed Then Exit Sub
        _installed = True

        ' WinForms — thread UI
        AddHandler Application.ThreadException, AddressOf OnThreadException
        ' AppDomain — exceções não tratadas em qualquer thread
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnAppDomainUnhandledException
        ' Tasks assíncronas (TPL)
        AddHandler TaskScheduler.UnobservedTaskException, AddressOf OnUnobservedTaskException
    End Sub

    ''' <summary>Loga a exceção no crash.log (thread-safe).</summary>
    Public Sub Log(ex As Exception)
        If ex Is Nothing Then Exit Sub
        Try
            ' The lock serializes appends from different threads so entries do not interleave in
            ' the file.
            SyncLock _logLock
                ' The log file sits in the application's base directory.
                Dim logPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "crash.log")
                Dim msg = $"[{Now:yyyy-MM-dd HH:mm:ss}] {ex.GetType().FullName}{Environment.NewLine}{ex.ToString()}{Environment.NewLine}----{Environment.NewLine}"
                File.AppendAllText(logPath, msg, Encoding.UTF8)
            End SyncLock
        Catch
            ' Silencioso — não deixar o crash do logger crashar
        End Try
    End Sub

    Public Sub OnThreadException(sender As Object, e As ThreadExceptionEventArgs)
        Log(e.Exception)
    End Sub

    Public Sub OnAppDomainUnhandledException(sender As Object, e As UnhandledExceptionEventArgs)
        ' ExceptionObject is typed Object and may not be an Exception. Such objects are not
        ' logged.
        Dim ex = TryCast(e.ExceptionObject, Exception)
        If ex IsNot Nothing Then Log(ex)
    End Sub

    Public Sub OnUnobservedTaskException(sender As Object, e As UnobservedTaskExceptionEventArgs)
        Log(e.Exception)
        ' Marking the exception observed stops the runtime's unobserved-task policy from
        ' escalating it after it has been logged.
        e.SetObserved()
    End Sub

End Module
