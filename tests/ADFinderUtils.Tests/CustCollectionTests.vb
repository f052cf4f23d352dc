Imports ADFinder.Utils

Public Class CustCollectionTests

    <Fact>
    Public Sub LookupIgnoresCaseAndRepeatedKeyReplacesItem()
        ' Keys are compared without regard to case.
        Dim items As New CustCollection()
        items.Add("Mail", "ann@corp.example")
        ' This key differs from the one above only in case, so the new value replaces the old item
        ' instead of adding a second.
        items.Add("MAIL", "ann.lee@corp.example")

        Assert.Equal(1, items.Count)
        Assert.True(items.CheckIfExists("mail"))
        Assert.Equal("ann.lee@corp.example", items("mail").Value)
        Assert.False(items.CheckIfExists("phone"))
    End Sub

    <Fact>
    Public Sub ErrorCodesKeepTheLibraryNumbers()
        ' The enum values must equal the library's own numbers, and ErrorNumber carries the code
        ' given to the constructor.
        Assert.Equal(Constants.ERROR_CANT_OPEN_OLEDB_CONNECTION, CInt(ADException.ADErrorCode.ErrorOpeningConnection))
        Assert.Equal(-114, CInt(ADException.ADErrorCode.ADFinderConfigurationError))
        Assert.Equal(-118, CInt(ADException.ADErrorCode.NotSupported))
        Dim ex As New ADException("no", ADException.ADErrorCode.NotSupported)
        Assert.Equal(-118, ex.ErrorNumber)
    End Sub

End Class
