''' <summary>
''' Writes the text of a failed command to the trace listeners.
''' </summary>
Public Module Rastreio

    Public Sub TraceX(ByVal texto As String)
        System.Diagnostics.Trace.WriteLine(texto)
    End Sub

End Module
