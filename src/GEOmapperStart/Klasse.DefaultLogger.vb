Imports System.Runtime.CompilerServices
Imports Serilog

Public Class DefaultLogger
    Implements GEOmapper_Start.ILogger

    Private Const NurStopuhren As Boolean = False
    Private trace As Boolean = False

    Sub New(path As String)

        Dim logDirectoryPath = IO.Path.Combine(path, "Logs")

        If IO.Directory.Exists(logDirectoryPath) = False Then
            IO.Directory.CreateDirectory(logDirectoryPath)
        End If

        Log.Logger = New Serilog.LoggerConfiguration() _
            .WriteTo.Async(Sub(c) c.File(New Serilog.Formatting.Compact.CompactJsonFormatter(), IO.Path.Combine(logDirectoryPath, "Protokoll.json"), shared:=True, retainedFileCountLimit:=90)) _
            .MinimumLevel.Verbose() _
            .Enrich.WithProperty("ProcessId", Process.GetCurrentProcess().Id.ToString()) _
            .CreateLogger()

        trace = System.IO.File.Exists("TRACE")
    End Sub

    Sub StoppUhrStarten(<CallerMemberName> Optional name As String = "") Implements ILogger.StoppUhrStarten

    End Sub

    Sub StoppUhrStoppen(Optional name As String = "") Implements ILogger.StoppUhrStoppen

    End Sub

    Sub TraceStart(<CallerMemberName> Optional memberName As String = "") Implements ILogger.TraceStart
        If Not trace Then Return

        Me.Debug("Trace-Start {0}", memberName)
    End Sub

    Sub TraceStop(<CallerMemberName> Optional memberName As String = "") Implements ILogger.TraceStop
        If Not trace Then Return

        Me.Debug("Trace-Stop {0}", memberName)
    End Sub
    'Error
    Sub [Error](placeholder As String, ParamArray args() As Object) Implements ILogger.Error
        Log.Logger.Error(String.Format(placeholder, args))
    End Sub

    Sub [Error](er As Exception) Implements ILogger.Error
        Log.Logger.Error(er.ToString)
    End Sub

    Sub [Error](er As Exception, message As Object) Implements ILogger.Error
        Log.Error(er, CStr(message))
    End Sub

    Sub [Error](er As Exception, message As Object, ParamArray args() As Object) Implements ILogger.Error
        Log.Error(er, String.Format(CStr(message), args))
    End Sub

    'Debug:
    Sub Debug(ByVal placeholder As String, ParamArray args() As Object) Implements ILogger.Debug
        Log.Debug(String.Format(placeholder, args))
    End Sub

    'Info
    Sub Information(placeholder As String, ParamArray args() As Object) Implements ILogger.Information
        Log.Information(String.Format(placeholder, args))
    End Sub

    Async Function WaitForLoggerFinishAsync() As Task Implements ILogger.WaitForLoggerFinishAsync
        Await Task.Run(Sub() Log.CloseAndFlush())
    End Function
End Class
