' Stand-in for the application server's ESSa library, the workflow part of a user: whether the
' user administers processes (the store's table procadmins, data/workflow.xml).

Namespace ESSa

    Partial Public Class User

        Public ReadOnly Property isProcAdmin As Boolean
            Get
                Return FindOne("procadmins", "userId", Id) IsNot Nothing
            End Get
        End Property
    End Class
End Namespace
