''' <summary>
''' xUnit tests for the JSON helpers, each building its own document with GetJSJsonFromString and
''' checking it through GetStringFromJSJson's compact text. They cover parsing, path reads and
''' writes, key listing, deletion, merging, text formatting and time conversion.
''' </summary>
Public Class JSJsonTests
    <Fact>
    Public Sub ParsesJsonAndReportsInvalidText()
        ' Spacing is dropped in the compact text, so parsing and then writing normalises it.
        Assert.Equal("{""a"":[1,""x""]}", GetStringFromJSJson(GetJSJsonFromString("{ ""a"" : [1, ""x""] }")))
        Assert.Null(GetJSJsonFromString(""))
        Assert.Null(GetJSJsonFromString(Nothing))
        ' Console.Error is captured so the parse-failure report can be checked; the Finally
        ' restores it even when the assertion fails.
        Dim objError As New StringWriter()
        Dim objOldError As TextWriter = Console.Error
        Console.SetError(objError)
        Try
            Assert.Null(GetJSJsonFromString("{bad"))
        Finally
            Console.SetError(objOldError)
        End Try
        ' The captured report must contain "JSON" in the type name or the message.
        Assert.Contains("JSON", objError.ToString())
    End Sub

    <Fact>
    Public Sub ReadsValuesByPath()
        Dim j As Object = GetJSJsonFromString("{""a"":{""b"":[1,2,{""c"":""x""}],""n"":null},""m"":[[5,6]]}")
        Assert.Equal("x", GetValueFromJSJson(j, "a.b[2].c"))
        Assert.Equal("x", GetValueFromJSJson(j, "a.b(2).c"))
        ' Index forms chain: m[0] gives [5,6] and (1) then reads 6.
        Assert.Equal(6.0, GetValueFromJSJson(j, "m[0](1)"))
        ' A second path argument continues the first, reaching the same value as a.b[2].c.
        Assert.Equal("x", GetValueFromJSJson(j, "a", "b[2].c"))
        ' A bare digit segment after a dot also indexes an array, and script numbers come back as
        ' Double.
        Assert.Equal(2.0, GetValueFromJSJson(j, "a.b.1"))
        Assert.Null(GetValueFromJSJson(j, "a.n"))
        ' A missing step, a missing index and a path through a missing root give Nothing.
        Assert.Null(GetValueFromJSJson(j, "a.z.c"))
        Assert.Null(GetValueFromJSJson(j, "a.b[7].c"))
        Assert.Null(GetValueFromJSJson(Nothing, "a"))
    End Sub

    <Fact>
    Public Sub ReachesObjectsByPath()
        Dim j As Object = GetJSJsonFromString("{""a"":{""b"":[1,2,{""c"":""x""}]}}")
        Assert.Equal("{""c"":""x""}", GetStringFromJSJson(GetObjectFromJSJson(j, "a.b[2]")))
        Assert.Equal("{""c"":""x""}", GetStringFromJSJson(GetObjectFromJSJson(j, "a", "b(2)")))
        Assert.Null(GetObjectFromJSJson(j, "a.q"))
    End Sub

    <Fact>
    Public Sub ListsAndCountsKeys()
        ' The script engine lists integer-like keys before other keys, so "1" comes first although
        ' "k" was written first.
        Dim j As Object = GetJSJsonFromString("{""k"":1,""1"":2}")
        ' Object keys stay strings, digit-only ones too; array indices become numbers.
        Assert.Equal(New Object() {"1", "k"}, GetKeysFromJSJson(j))
        ' For an array, the keys are its indices from 0 to length minus 1.
        Assert.Equal(New Object() {0.0, 1.0}, GetKeysFromJSJson(GetJSJsonFromString("[7,8]")))
        Assert.Empty(GetKeysFromJSJson(GetJSJsonFromString("{}")))
        Assert.Equal(2, GetKeyCountFromJSJson(j))
        Assert.Equal(3, GetKeyCountFromJSJson(GetJSJsonFromString("[1,2,3]")))
    End Sub

    <Fact>
    Public Sub TellsPropertiesAndArrays()
        Dim j As Object = GetJSJsonFromString("{""a"":[1,2]}")
        Assert.True(IsProperty(j, "a"))
        Assert.False(IsProperty(j, "b"))
        Assert.True(IsProperty(GetObjectFromJSJson(j, "a"), 1))
        Assert.True(IsJsonArray(GetObjectFromJSJson(j, "a")))
        Assert.False(IsJsonArray(j))
    End Sub

    <Fact>
    Public Sub DeletesPropertiesAndSplicesArrays()
        Dim j As Object = GetJSJsonFromString("{""a"":[""p"",""q"",""r""],""b"":1}")
        DeleteProperty(j, "b")
        ' Deleting index 1 splices the array, so [p,q,r] becomes [p,r] with no hole.
        DeleteProperty(GetObjectFromJSJson(j, "a"), 1)
        DeleteProperty(j, "z")
        Assert.Equal("{""a"":[""p"",""r""]}", GetStringFromJSJson(j))
    End Sub

    <Fact>
    Public Sub SetsValuesByPath()
        ' The first set turns the Nothing root into an object, so j must be passed by reference.
        Dim j As Object = Nothing
        SetValueFromJSJson(j, "a.b", "v")
        ' With no value argument, the path is set to an empty object, as c becomes {}.
        SetValueFromJSJson(j, "a.c")
        SetValueFromJSJson(j, "a.n", 3)
        Dim objChild As Object = GetJSJsonFromString("{""x"":1}")
        ' o holds objChild itself, so y, set on objChild afterwards, shows up under o.
        SetValueFromJSJson(j, "o", objChild)
        SetValueFromJSJson(objChild, "y", True)
        Assert.Equal("{""a"":{""b"":""v"",""c"":{},""n"":3},""o"":{""x"":1,""y"":true}}", GetStringFromJSJson(j))
        ' Under an array parent an index not yet set is appended.
        Dim objList As Object = GetJSJsonFromString("{""q"":[1]}")
        SetValueFromJSJson(objList, "q.4", GetJSJsonFromString("{}"))
        Assert.Equal("{""q"":[1,{}]}", GetStringFromJSJson(objList))
    End Sub

    <Fact>
    Public Sub MergesObjects()
        Dim j As Object = GetJSJsonFromString("{""a"":1,""b"":2}")
        ' ObjectAssign writes into its first argument, later keys win so b becomes 3, and the
        ' returned result has the same content.
        Dim objResult As Object = ObjectAssign(j, GetJSJsonFromString("{""b"":3,""c"":4}"))
        Assert.Equal("{""a"":1,""b"":3,""c"":4}", GetStringFromJSJson(j))
        Assert.Equal(GetStringFromJSJson(j), GetStringFromJSJson(objResult))
    End Sub

    <Fact>
    Public Sub WritesJsonText()
        Dim j As Object = GetJSJsonFromString("{""t"":""あ漢A"",""q"":""x\""y""}")
        Assert.Equal("{""t"":""\u3042\u6f22A"",""q"":""x\""y""}", GetStringFromJSJson(j))
        ' DebugJSJson indents with tabs, ends lines with LF, puts a space after each colon and
        ' leaves non-ASCII unescaped.
        Assert.Equal("{" & vbLf & vbTab & """t"": ""あ漢A""," & vbLf & vbTab & """q"": ""x\""y""" & vbLf & "}", DebugJSJson(j))
    End Sub

    <Fact>
    Public Sub ConvertsScriptTime()
        ' 31,536,000,000 milliseconds is 365 days, one year after the epoch.
        Assert.Equal(New Date(1971, 1, 1), JsTicksToDateTime(31536000000))
        Assert.Equal(New Date(1, 1, 1, 0, 0, 1), JsTicksToDateTime(1000))
        ' 86,400,000 is one day in milliseconds, so the inverse conversion counts from the same
        ' epoch.
        Assert.Equal(86400000L, DateTimeToJsTicks(New Date(1970, 1, 2)))
    End Sub

    <Fact>
    Public Sub SetsIndexSegmentsAndTakesKeySubPaths()
        Dim j As Object = GetJSJsonFromString("{""q"":[1,2],""a"":{""b"":[1,2,{""c"":""x""}]}}")
        SetValueFromJSJson(j, "q[1]", "Q1")
        Assert.Equal("[1,""Q1""]", GetStringFromJSJson(GetObjectFromJSJson(j, "q")))
        ' A bracket segment on a missing key creates an array there rather than an object.
        SetValueFromJSJson(j, "r[0]", "R0")
        Assert.Equal("[""R0""]", GetStringFromJSJson(GetObjectFromJSJson(j, "r")))
        Dim o As Object = Nothing
        ' A path that is only an index makes a Nothing root into an array.
        SetValueFromJSJson(o, "[0]", "first")
        Assert.Equal("[""first""]", GetStringFromJSJson(o))
        SetValueFromJSJson(j, "q.1", "dot1")
        ' A dot index past the end appends, so q.5 adds a third element instead of leaving gaps.
        SetValueFromJSJson(j, "q.5", "dot5")
        Assert.Equal("[1,""dot1"",""dot5""]", GetStringFromJSJson(GetObjectFromJSJson(j, "q")))
        ' A number given as the second path piece indexes the array reached by the first.
        Assert.Equal(2.0, GetValueFromJSJson(j, "a.b", 1))
        Assert.Equal("{""c"":""x""}", GetStringFromJSJson(GetObjectFromJSJson(j, "a.b", 2)))
    End Sub
End Class
