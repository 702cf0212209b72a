''' <summary>A one-shot delay: calls back once, on the UI thread, after the given milliseconds.</summary>
Public NotInheritable Class 延迟
    Public Shared Sub init(ByVal ms As Integer, ByVal callback As Action)
        Dim timer As New Timer With {.Interval = ms}
        AddHandler timer.Tick, Sub()
                                   timer.Dispose()
                                   callback()
                               End Sub
        timer.Start()
    End Sub
End Class
