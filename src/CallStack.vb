''' <summary>
''' Returns the current call chain as method names joined by " &lt; ", starting from the nearest
''' caller, with GetSource itself and the final separator removed.
''' </summary>
Module CallStack
    Function GetSource() As String
        Dim trace = New StackTrace
        Dim frame As StackFrame = trace.GetFrame(1)
        Dim str As String = ""
        For Each frame In trace.GetFrames
            str &= frame.GetMethod.Name & " < "
        Next
        str = str.Substring(0, str.LastIndexOf(" < "))
        str = str.Substring(str.IndexOf(" < ") + 3)
        Return str
    End Function

End Module
