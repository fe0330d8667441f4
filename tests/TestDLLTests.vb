Imports TestDLL
Imports Xunit

Public Class TestDLLTests

    <Fact>
    Sub Prop2FollowsProp1()
        Dim obj As New DllClass1()

        ' "hello" is expected to give value2, and any other text the enum's zero value.
        obj.prop1 = "hello"
        Assert.Equal(sampleEnum.value2, obj.prop2)

        obj.prop1 = "other"
        Assert.Equal(0, CInt(obj.prop2))
    End Sub

End Class
