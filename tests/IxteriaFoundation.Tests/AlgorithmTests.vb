Public Class AlgorithmTests

    <Fact>
    Public Sub RandomBetween_StaysFromMinUpToMax()
        For i = 1 To 200
            Dim v = Ixteria.Foundation.Algorithm.Math.RandomBetween(2.0F, 5.0F)
            Assert.True(v >= 2.0F AndAlso v < 5.0F, v.ToString())
        Next
    End Sub

End Class
