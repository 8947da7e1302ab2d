Public Class GlobalsTests
    <Fact>
    Public Sub GridSquareToLatitudeLongitudeAndBack()
        Dim objPosition As LatitudeLongitude = GridSquareToLatitudeLongitude("FN31PR")
        Assert.Equal(41.729, objPosition.dblLatitude, 2)
        Assert.Equal(-72.708, objPosition.dblLongitude, 2)
        Assert.Equal("FN31PR", LatitudeLongitudeToGridSquare(objPosition.dblLatitude, objPosition.dblLongitude))
    End Sub
End Class
