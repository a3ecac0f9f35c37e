' Stand-in for the HtmlFile document and its script engine, which this machine lacks. Write runs the
' markup's <script> in the Jint engine with "document" as the object that script fills; a late-bound call
' on the document calls the function of that name on "document".

<ProgId("HtmlFile")>
Public Class HtmlFile
    Inherits ScriptObject
    Public Sub New()
        MyBase.New(New Engine())
        objEngine.SetValue("document", objValue)
    End Sub
    ''' <summary>
    ''' マークアップ内の script 要素を実行する。その他のマークアップは無視する
    ''' </summary>
    Public Sub Write(ByVal strMarkup As String)
        For Each m As Match In Regex.Matches(strMarkup, "<script>(.*?)</script>", RegexOptions.Singleline)
            objEngine.Execute(m.Groups(1).Value)
        Next
    End Sub
End Class

''' <summary>
''' スクリプトのオブジェクト・配列。遅延バインディングでキーごとに読み書きし、関数のプロパティは呼び出す
''' </summary>
Public Class ScriptObject
    Inherits DynamicObject
    Protected ReadOnly objEngine As Engine
    Friend ReadOnly objValue As ObjectInstance
    Protected Sub New(ByVal objEngine As Engine)
        Me.New(objEngine, New JsObject(objEngine))
    End Sub
    Private Sub New(ByVal objEngine As Engine, ByVal objValue As ObjectInstance)
        Me.objEngine = objEngine
        Me.objValue = objValue
    End Sub
    Public Overrides Function TryInvokeMember(ByVal binder As InvokeMemberBinder, ByVal args() As Object, ByRef result As Object) As Boolean
        ' CallByName(o, "k", VbGet) arrives here with no arguments and reads the key.
        Dim varMember As JsValue = objValue.Get(binder.Name)
        If TypeOf varMember Is Native.Function.Function Then
            Dim aryArgs(UBound(args)) As JsValue
            For i As Integer = 0 To UBound(args)
                aryArgs(i) = ToScript(args(i))
            Next
            varMember = objEngine.Invoke(varMember, objValue, aryArgs)
        End If
        result = FromScript(varMember)
        Return True
    End Function
    Public Overrides Function TrySetMember(ByVal binder As SetMemberBinder, ByVal value As Object) As Boolean
        Return objValue.Set(binder.Name, ToScript(value))
    End Function
    Private Function ToScript(ByVal value As Object) As JsValue
        If value Is Nothing Then Return JsValue.Null
        If TypeOf value Is ScriptObject Then Return DirectCast(value, ScriptObject).objValue
        Return JsValue.FromObject(objEngine, value)
    End Function
    Private Function FromScript(ByVal value As JsValue) As Object
        If value.IsNull() OrElse value.IsUndefined() Then Return Nothing
        If value.IsObject() Then Return New ScriptObject(objEngine, value.AsObject())
        Return value.ToObject()
    End Function
End Class
