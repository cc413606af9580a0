Namespace SplashScreen_ProcessCommand

''' <summary>
''' Moves the splash screen's progress bar on a SetProgress command, after first passing every
''' command to the base handler.
''' </summary>
Public Class SplashProgress

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Overrides Sub ProcessCommand(ByVal cmd As [Enum], ByVal arg As Object)
        MyBase.ProcessCommand(cmd, arg)
        If CType(cmd, SplashScreenCommand) = SplashScreenCommand.SetProgress Then
            ' Fix truncates toward zero, so 42.9 sets position 42; a non-numeric arg throws.
            Dim progress As Integer = CType(Fix(arg), Integer)
            progressBarControl1.Position = progress
        End If

    End Sub

    ''' <summary>
    ''' Command2 and Command3 get no handling of their own here beyond the base call.
    ''' </summary>
    Public Enum SplashScreenCommand
        SetProgress
        Command2
        Command3
    End Enum

End Class
End Namespace
