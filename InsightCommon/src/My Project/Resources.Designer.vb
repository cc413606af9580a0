Namespace My.Resources

    ''' <summary>
    ''' The project's resources (My Project\Resources.resx): EPOS queries and database upgrade scripts, read by name.
    ''' </summary>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then resourceMan = New Global.System.Resources.ResourceManager("InsightCommon.Resources", GetType(Resources).Assembly)
                Return resourceMan
            End Get
        End Property

    End Module

End Namespace
