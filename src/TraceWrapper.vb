''' <summary>
''' Tracing for the library. The switch "EFAST" is read from the config file's system.diagnostics
''' section and is off by default.
''' </summary>
Module TraceWrapper

    Private mySwitch As New TraceSwitch("EFAST", "EFAST trace level", "Off")

    Public Function DoTrace(ByVal level As TraceLevel) As Boolean
        Return mySwitch.Level >= level
    End Function

    Public Sub TracePrintCom(ByVal message As String, ByVal level As TraceLevel, ByVal methodName As String)
        Trace.WriteLine(Now.ToString & " " & level.ToString & " " & methodName & ": " & message)
    End Sub

End Module
