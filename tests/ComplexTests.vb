Imports BasicDSP
Imports Xunit

Public Class ComplexTests
    <Fact>
    Public Sub Arithmetic()
        Dim q As Complex = New Complex(1, 2) / New Complex(3, 4)
        Assert.Equal(0.44, q.Real, 12)
        Assert.Equal(0.08, q.Imag, 12)
    End Sub
End Class
