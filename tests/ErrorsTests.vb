Imports PocketPC.Intersoft.Errors

Public Class ErrorsTests
    <Fact>
    Public Sub NewErrorIsEmpty()
        Dim objError As New CErrorDesc
        Assert.False(objError.IsError)
        ' A fresh error reports no error, MsgBoxError returns False, and its text is empty.
        Assert.False(objError.MsgBoxError())
        Assert.Equal("", objError.ToString())
    End Sub

    <Fact>
    Public Sub PublishRecordsTheException()
        Dim objError As New CErrorDesc
        ' A Nothing second argument still records the exception: its message becomes the error
        ' text, and the exception is kept as InnerException.
        objError.Publish(New Exception("disco lleno"), Nothing)
        Assert.True(objError.IsError)
        Assert.Equal("disco lleno", objError.ToString())
        Assert.Equal("disco lleno", CType(objError, IErrorDesc).InnerException.Message)
    End Sub

    <Fact>
    Public Sub NotAssertRecordsOnlyAFalseCondition()
        Dim objError As New CErrorDesc
        ' NotAssert returns True only for a false condition, and it records the condition's text
        ' only in that case.
        Assert.False(objError.NotAssert(True, "x > 0", "CTest::F"))
        Assert.False(objError.IsError)
        Assert.True(objError.NotAssert(False, "x > 0", "CTest::F"))
        Assert.True(objError.IsError)
        Assert.Contains("x > 0", objError.ToString())
    End Sub
End Class
