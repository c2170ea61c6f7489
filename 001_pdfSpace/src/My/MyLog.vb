Namespace My

    ''' <summary>
    ''' My.Log for this WPF program, whose MyType supplies none. clsFunction.ErrLog writes to it.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Friend Module MyLog

        Private ReadOnly objLog As New Global.Microsoft.VisualBasic.Logging.Log

        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return objLog
            End Get
        End Property

    End Module

End Namespace
