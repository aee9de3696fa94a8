Imports System.Runtime.CompilerServices

Public Interface ILogger
  ''' <summary>
  ''' If the argument is omitted, the compiler supplies the calling member's name through
  ''' CallerMemberName, so calls from different members pass different names unless one is given
  ''' explicitly.
  ''' </summary>
  Sub StoppUhrStarten(<CallerMemberName> Optional uniqueName As String = "")
  Sub StoppUhrStoppen(<CallerMemberName> Optional uniqueName As String = "")
  Sub TraceStart(<CallerMemberName> Optional memberName As String = "")
  Sub TraceStop(<CallerMemberName> Optional memberName As String = "")

  ''' <summary>
  ''' The overloads take a format placeholder with arguments, an exception alone, or an exception
  ''' with a message and optional format arguments.
  ''' </summary>
  Sub [Error](placeholder As String, ParamArray args() As Object)
  Sub [Error](er As Exception)
  Sub [Error](er As Exception, message As Object)
  Sub [Error](er As Exception, message As Object, ParamArray args() As Object)

  Sub Debug(placeholder As String, ParamArray args() As Object)
  Sub Information(placeholder As String, ParamArray args() As Object)

  ''' <summary>
  ''' Returns a Task so that callers can await it before they exit.
  ''' </summary>
  Function WaitForLoggerFinishAsync() As Task
End Interface
