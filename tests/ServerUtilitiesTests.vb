<Collection("site")>
Public Class ServerUtilitiesTests
    <Fact>
    Public Sub HelloWorld_answers_hello_world()
        Assert.Equal("Hello World", Site.Call("Service1", "HelloWorld").Value)
    End Sub

    <Fact>
    Public Sub GetString_returns_its_text_in_upper_case()
        Assert.Equal("ABC", Site.Call("WovenService", "GetString", Site.Arg("StrText", "abc")).Value)
    End Sub
End Class
