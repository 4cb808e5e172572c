Imports Xunit

Public Class CopulaMapTests

    <Fact>
    Public Sub KeysKeepTheirOneBasedPlaceAndUnknownKeysThrow()
        Dim map As New CopulaMap
        map.addElement("'S'!A1:B3", New CopulaArgs With {.CopulaType = "GAUSSIAN"})
        map.addElement("'S'!D1:E3", New CopulaArgs With {.CopulaType = "T"})
        ' Adding a key that already exists replaces its arguments without adding a new place, so
        ' D1:E3 stays second and A1:B3 now holds CLAYTON.
        map.addElement("'S'!A1:B3", New CopulaArgs With {.CopulaType = "CLAYTON"})

        Assert.Equal(1, map.getElementIndex("'S'!A1:B3"))
        Assert.Equal(2, map.getElementIndex("'S'!D1:E3"))
        ' An unknown key gives -1 here, but findElement throws for it.
        Assert.Equal(-1, map.getElementIndex("'S'!G1:H3"))
        Assert.Equal("CLAYTON", map.findElement("'S'!A1:B3").CopulaType)
        Assert.ThrowsAny(Of Exception)(Function() map.findElement("'S'!G1:H3"))
    End Sub

End Class
