Imports WelvoVia.WindowsHooks

Public Class WindowsHookTests

    ' User32's CBT hooks do not exist under Mono on Linux: Hook() fails and the hook stays off.
    <Fact>
    Public Sub HookFailsWithoutUser32AndStaysUnhooked()
        Dim hook As New WindowsHook()
        Assert.ThrowsAny(Of Exception)(Sub() hook.Hook())
        Assert.False(hook.IsHooked)
    End Sub

End Class
