' Stand-in for the SKGL licence library, which no package registry here serves: a key check that
' refuses every key, always, so the program runs as the unregistered trial.
Namespace Global.SKGL
    Public Class Validate
        Public Property secretPhase As String
        Public Property Key As String
        Public ReadOnly Property IsValid As Boolean
            Get
                Return False
            End Get
        End Property
    End Class
End Namespace
