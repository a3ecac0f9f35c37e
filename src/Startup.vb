''' <summary>
''' Reports an exception on standard error as one line of type name and message, followed by
''' strMessage on its own line when that is neither null nor empty.
''' </summary>
Public Module Startup
    ''' <summary>
    ''' 例外を標準エラーに報告する。呼び出し元はその後、自分の既定の結果を返す
    ''' </summary>
    ''' <param name="ex">例外</param>
    ''' <param name="strMessage">追加のメッセージ。空なら出力しない</param>
    ''' <param name="blnContinue">呼び出し元が処理を続けるか</param>
    Public Sub ExceptionHandling(ByVal ex As Exception, ByVal strMessage As String, ByVal blnContinue As Boolean)
        Console.Error.WriteLine(ex.GetType().Name & ": " & ex.Message)
        If Not String.IsNullOrEmpty(strMessage) Then
            Console.Error.WriteLine(strMessage)
        End If
    End Sub
End Module
