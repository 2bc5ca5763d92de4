Imports Xunit
Imports ESWeb

Public Class CoreTests
    ''' <summary>The book's XML is kept encrypted in the session: each kind must come back as it went in.</summary>
    <Fact>
    Public Sub SessionDataEncryptsAndDecryptsForEveryKind()
        For Each op As publicCls.esSec_op In [Enum].GetValues(GetType(publicCls.esSec_op))
            Dim data() As Byte = publicCls.Encrypt("<rc i=""7"">Ünï</rc>", op)
            Assert.Equal("<rc i=""7"">Ünï</rc>", publicCls.Decrypt(data, op))
        Next
    End Sub
End Class
