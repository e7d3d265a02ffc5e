' WinForms and GDI+ under Mono are not thread-safe: the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Tests of the start: the program's main window as My.Application creates it.
Public Class BuildTests

    <Fact>
    Public Sub MainWindowStartsWithItsResourcesAndStaysInPlace()
        ' Form1's designer code loads its icon from Form1.resx and marks the window immoveable.
        Dim form As New Form1()
        Assert.NotNull(form.Icon)
        Assert.False(form.Moveable)
        form.Dispose()
    End Sub

End Class
