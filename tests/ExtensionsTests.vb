''' <summary>
''' Checks that IsBetween counts both bounds as inside, for whole and decimal values.
''' </summary>
Public Class ExtensionsTests

    <Fact>
    Public Sub IsBetweenIncluiAmbosOsLimites()
        Assert.True(Extensions.IsBetween(5, 5, 10))
        Assert.True(Extensions.IsBetween(10.0, 5, 10))
        Assert.False(Extensions.IsBetween(10.5, 5, 10))
        Assert.False(Extensions.IsBetween(4, 5, 10))
    End Sub

End Class
