Option Strict On
Option Explicit On 

' Stand-in for the outside library ICS.Libraries.EventLog, which no registry serves. It holds only
' the member that the communication model calls: warnings are written to standard error.

Namespace EventLog

  Public Class CTraceLog

    Public Shared Sub TraceWarning(ByVal astrFormat As String, ByVal aArgs() As Object)
      Console.Error.WriteLine("Warning: " & String.Format(astrFormat, aArgs))
    End Sub

  End Class

End Namespace
