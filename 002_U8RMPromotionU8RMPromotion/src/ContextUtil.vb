' Stand-in for the COM+ object context (System.EnterpriseServices.ContextUtil), which Mono does not
' implement: the components run outside any COM+ transaction here, so there is never a transaction
' to vote on and each statement commits on its own.
Friend NotInheritable Class ContextUtil

    Public Shared ReadOnly Property IsInTransaction() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Shared Sub SetComplete()
    End Sub

    Public Shared Sub SetAbort()
    End Sub

End Class
