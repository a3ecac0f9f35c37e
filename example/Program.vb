''' <summary>
''' Command-line demo that parses args(0) as JSON, then prints the value at path args(1), or sets
''' that path to the text args(2) and prints the whole document.
''' </summary>
Module Program
    ''' <summary>
    ''' 引数: Json文字列 パス [値]。値がなければパスの値を、あれば設定後のJson文字列を出力する
    ''' </summary>
    Sub Main(ByVal args() As String)
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: Example <json> <path> [value]")
            Return
        End If
        Dim objJson As Object = GetJSJsonFromString(args(0))
        If args.Length < 3 Then
            Dim varValue As Object = GetValueFromJSJson(objJson, args(1))
            ' Non-scalar results are printed as JSON text; Nothing and scalars print as they are.
            If varValue IsNot Nothing AndAlso VarType(varValue) = VariantType.Object Then
                Console.WriteLine(GetStringFromJSJson(varValue))
            Else
                Console.WriteLine(varValue)
            End If
        Else
            SetValueFromJSJson(objJson, args(1), args(2))
            Console.WriteLine(GetStringFromJSJson(objJson))
        End If
    End Sub
End Module
