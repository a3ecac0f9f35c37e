' Keeps JSON values as live JScript objects inside a hidden HtmlFile (MSHTML) document and works
' on them late-bound from Visual Basic. InitHtmlFile writes a set of script helpers into that
' document once, and the public functions call those helpers as members of objDocument.
' GetJSJsonFromString turns text into such an object. The walkers split dotted and bracketed paths
' and step down with IsProperty and CallByName. SetValueFromJSJson creates missing levels as it
' goes, and the stringify functions turn a value back into text. Every public member except the
' two date conversions holds JsonLock, and InitHtmlFile must have run before any helper is called;
' the Get walkers reach it only through IsProperty.
Imports System.Text.RegularExpressions

Public Module JSJson
    ''' <summary>
    ''' Guards the one-time creation of objDocument. InitHtmlFile is only called from inside
    ''' SyncLock JsonLock blocks, so this lock is always taken after JsonLock.
    ''' </summary>
    Private ReadOnly DocumentLock As Object = New Object
    ''' <summary>
    ''' Serializes all operations on the single shared script document. Monitor locks are
    ''' re-entrant, so when one locked function calls another (for example IsProperty inside the
    ''' walkers), the same thread does not deadlock.
    ''' </summary>
    Private ReadOnly JsonLock As Object = New Object
    ''' <summary>
    ''' Late-bound HtmlFile document that carries the script helpers. It is Nothing until the first
    ''' successful InitHtmlFile call and is never reset in this module.
    ''' </summary>
    Private objDocument As Object = Nothing
    ''' <summary>
    ''' Creates the document and installs the helpers, but only on the first call. Later calls only
    ''' take DocumentLock and see that objDocument is already set.
    ''' </summary>
    Private Sub InitHtmlFile()
        Try
            SyncLock DocumentLock
                If objDocument Is Nothing Then
                    objDocument = CreateObject("HtmlFile")
                    ' Written before the script so that the document runs in the engine's
                    ' standards mode, which JSON.parse, JSON.stringify and Array.isArray need.
                    objDocument.Write("<meta http-equiv='X-UA-Compatible' content='IE=Edge' /> ")
                    ' The helpers are assigned as members of document, joined by commas into one
                    ' expression statement. That is why every function but the last ends with "},"
                    ' and only JsonDebug ends with "};".
                    Dim strScript As String = "<script>"
                    strScript += "document.JsonParse=function(s) { "
                    strScript += "  return JSON.parse(s);"
                    strScript += "},"
                    ' Returns keys as one comma-joined string. Array indexes are left bare, while
                    ' object keys are wrapped in double quotes; GetKeysFromJSJson uses this to
                    ' tell them apart. Because for-in keys are always strings, every key of a
                    ' non-array is quoted. For example, [x,y] gives 0,1 and {a:1} gives "a".
                    strScript += "document.getKeys=function(h) { "
                    strScript += "  var keys=[]; "
                    strScript += "  if(Object.prototype.toString.call(h) === '[object Array]'){"
                    strScript += "    for(var k in h){"
                    strScript += "      keys.push(k);"
                    strScript += "    }"
                    strScript += "  }else{"
                    strScript += "    for(var k in h){"
                    strScript += "      if((typeof k) === 'string'){"
                    strScript += "        keys.push('""' + k + '""');"
                    strScript += "      }else{"
                    strScript += "        keys.push(k);"
                    strScript += "      }"
                    strScript += "    }"
                    strScript += "  }"
                    strScript += "  return keys.join(',');"
                    strScript += "},"
                    ' Counts the keys that for-in enumerates. For an array with holes, only the
                    ' indexes that are present are counted.
                    strScript += "document.getKeyCount=function(h) { "
                    strScript += "  var c=0; "
                    strScript += "  for(var k in h){"
                    strScript += "    c++;"
                    strScript += "  }"
                    strScript += "  return c;"
                    strScript += "},"
                    ' Uses loose equality, so a numeric 2 sent from Visual Basic matches the key
                    ' "2". This lets the walkers pass array indexes as Long values. Inherited
                    ' enumerable keys also match, and any exception makes the result false.
                    strScript += "document.IsProperty=function(h,p) { "
                    strScript += "  var r = false; "
                    strScript += "  try{"
                    strScript += "    for(var k in h){"
                    strScript += "      if(k == p){"
                    strScript += "        r = true;"
                    strScript += "        break;"
                    strScript += "      }"
                    strScript += "    }"
                    strScript += "  }catch(e){"
                    strScript += "  }"
                    strScript += "  return r;"
                    strScript += "},"
                    ' Array.isArray returns false for anything that is not a script array; an
                    ' exception also gives false.
                    strScript += "document.IsArray=function(h) { "
                    strScript += "  var r = false; "
                    strScript += "  try{"
                    strScript += "    r = Array.isArray(h);"
                    strScript += "  }catch(e){"
                    strScript += "  }"
                    strScript += "  return r;"
                    strScript += "},"
                    ' Visual Basic Nothing arrives as null or undefined, and == null catches both,
                    ' so a missing value becomes a new empty object. The container h is returned,
                    ' not the child.
                    strScript += "document.setValue=function(h,k,v) { "
                    strScript += "  h[k] = (v == null)?{}:v;"
                    strScript += "  return h;"
                    strScript += "},"
                    ' Always replaces h[k] with a fresh empty array, even if a value was already
                    ' there.
                    strScript += "document.setValue1=function(h,k) { "
                    strScript += "  h[k] = [];"
                    strScript += "  return h;"
                    strScript += "},"
                    ' Same behavior as setValue. SetValueSingleFromJSJson uses it for the last
                    ' entry of a key array.
                    strScript += "document.setValue2=function(h,k,v) { "
                    strScript += "  h[k] = (v == null)?{}:v;"
                    strScript += "  return h;"
                    strScript += "},"
                    ' Ignores the argument and returns a new empty object; SetValueFromJSJson uses
                    ' it to create a missing root.
                    strScript += "document.setObject1=function(o) { "
                    strScript += "  o = {};"
                    strScript += "  return o;"
                    strScript += "},"
                    ' Ignores the argument and returns a new empty array, used as the root when
                    ' the first path segment is an index.
                    strScript += "document.setObject2=function(o) { "
                    strScript += "  o = [];"
                    strScript += "  return o;"
                    strScript += "},"
                    ' When o[i] is empty the value is appended at the end instead of being placed
                    ' at i. For example, with o = [a] and i = 5, v lands at index 1. Otherwise
                    ' o[i] is overwritten. If reading o[i] throws, p stays true and the value is
                    ' appended.
                    strScript += "document.push=function(o,i,v) { "
                    strScript += "  var p = true;"
                    strScript += "  try{"
                    strScript += "    p = (o[i] === undefined);"
                    strScript += "  }catch(e){"
                    strScript += "  }"
                    strScript += "  if(p){"
                    strScript += "    o.push(v);"
                    strScript += "  }else{"
                    strScript += "    o[i] = v;"
                    strScript += "  }"
                    strScript += "  return o;"
                    strScript += "},"
                    ' Removes the key from the object and returns the boolean result of delete.
                    strScript += "document.deleteProperty1=function(h,k) { "
                    strScript += "  return delete h[k];"
                    strScript += "},"
                    ' Removes one element and shifts the later ones down, so every index after i
                    ' changes.
                    strScript += "document.deleteProperty2=function(h,i) { "
                    strScript += "  return h.splice(i, 1);"
                    strScript += "},"
                    ' Copies o2's own enumerable properties onto o1 and returns o1. A shim for
                    ' Object.assign is defined only when the engine lacks it; the shim skips null
                    ' or undefined sources and throws on a null or undefined target.
                    strScript += "document.ObjectAssign=function(o1,o2) { "
                    strScript += "  if (typeof Object.assign !== 'function') {"
                    strScript += "    Object.defineProperty(Object, 'assign', {"
                    strScript += "      value: function assign(target, varArgs) {"
                    strScript += "        if (target === null || target === undefined) {"
                    strScript += "          throw new TypeError('Cannot convert undefined or null to object');"
                    strScript += "        }"
                    strScript += "        var to = Object(target);"
                    strScript += "        for (var index = 1; index < arguments.length; index++) {"
                    strScript += "          var nextSource = arguments[index];"
                    strScript += "          if (nextSource !== null && nextSource !== undefined) {"
                    strScript += "            for (var nextKey in nextSource) {"
                    strScript += "              if (Object.prototype.hasOwnProperty.call(nextSource, nextKey)) {"
                    strScript += "                to[nextKey] = nextSource[nextKey];"
                    strScript += "              }"
                    strScript += "            }"
                    strScript += "          }"
                    strScript += "        }"
                    strScript += "        return to;"
                    strScript += "      },"
                    strScript += "      writable: true,"
                    strScript += "      configurable: true"
                    strScript += "    });"
                    strScript += "  }"
                    strScript += "  return Object.assign(o1, o2);"
                    strScript += "},"
                    strScript += "document.JsonStringify=function(v) { "
                    strScript += "  return JSON.stringify(v, function(key, value){"
                    strScript += "    var escMap = {'""': '\""', '\\': '\\', '\b': '\b', '\f': '\f', '\n': '\n', '\r': '\r', '\t': '\t'};"
                    strScript += "    var escFunc1 = function(m){ return escMap[m] || '\\u' + (m.charCodeAt(0) + 0x10000).toString(16).substr(1);};"
                    strScript += "    var escFunc2 = function(m){ return '\\u' + (m.charCodeAt(0) + 0x10000).toString(16).substr(1); };"
                    strScript += "    var escRE1 = /[\""\u0000-\u001F\u2028\u2029]/g;"
                    strScript += "    var escRE2 = /[\u3000-\u303F\u3040-\u309F\u30A0-\u30FF\u4E00-\u9FCF\uFF01-\uFF5D\uFFE3,\u818F\uFF61-\uFF9F]/g;"
                    strScript += "    if(typeof value === 'string'){"
                    strScript += "      return value.toString().replace(escRE1, escFunc1).replace(escRE2, escFunc2);"
                    strScript += "    }else{"
                    strScript += "      return value;"
                    strScript += "    }"
                    strScript += "  });"
                    strScript += "},"
                    strScript += "document.JsonDebug=function(v){"
                    strScript += "  return JSON.stringify(v,null,'\t');"
                    strScript += "};"
                    strScript += "</script>"
                    ' Once this is written, every helper can be called as objDocument.Name(...).
                    objDocument.Write(strScript)
                End If
            End SyncLock
        Catch ex As Exception
            ' Exceptions are handed to Startup.ExceptionHandling and swallowed, so callers go on
            ' with whatever objDocument holds.
            Startup.ExceptionHandling(ex, "", True)
        End Try
    End Sub
    ''' <summary>
    ''' IE Jscriptエンジンで使用するJsonオブジェクトを作成する
    ''' </summary>
    ''' <param name="strJson">規定のJson文字列</param>
    ''' <returns>Jsonオブジェクト</returns>
    Public Function GetJSJsonFromString(ByVal strJson As String) As Object
        Try
            SyncLock JsonLock
                InitHtmlFile()
                ' Null or empty input returns Nothing without using the engine. Invalid JSON makes
                ' JSON.parse throw, which is caught below and also gives Nothing, so Nothing does
                ' not tell the two cases apart.
                If Not String.IsNullOrEmpty(strJson) Then
                    ' The result is a live script object, or a primitive for scalar JSON such as
                    ' 5. All the other functions in this module take it as their objJson.
                    Return objDocument.JsonParse(strJson)
                Else
                    Return Nothing
                End If
            End SyncLock
        Catch ex As Exception
            Startup.ExceptionHandling(ex, "", True)
            Return Nothing
        End Try
    End Function
    'Jsonのオブジェクト・配列共通から値を取得する
    ''' <summary>
    ''' Jsonオブジェクトから値を取得する
    ''' </summary>
    ''' <param name="objJson">Jsonオブジェクト</param>
    ''' <param name="varJsonPath">Jsonパス文字列</param>
    ''' <param name="varJsonSubPath">追加の配列パス文字列</param>
    ''' <returns>値</returns>
    Public Function GetValueFromJSJson(ByVal objJson As Object, ByVal varJsonPath As Object, Optional ByVal varJsonSubPath As Object = "") As Object
        ' Static, so one compiled Regex is shared by all calls. It is created lazily while
        ' JsonLock is held.
        Static RegCheckDimNum As Regex = Nothing
        Dim aryJsonPath, varJsonTarget As Object
        Dim aryJsonSubPath As Object
        Dim i, J As Integer
        Dim m As MatchCollection
        Dim K As Integer
        Dim varPath As Object
        Dim rtn As Object = Nothing
        Try
            SyncLock JsonLock
                If RegCheckDimNum Is Nothing Then
                    ' Matches a run of digits between a "[" or "(" and a "]" or ")"; mixed pairs
                    ' such as "(0]" also match. Group 1 holds the digits.
                    RegCheckDimNum = New Regex("[(\[]([0-9]{1,})[\])]", RegexOptions.Compiled)
                End If
                'パスを解析して配列を作成
                If VarType(varJsonPath) = VariantType.String Then
                    ' A string path is split on dots, so "a.b[1]" becomes {"a","b[1]"}. Any other
                    ' value, such as a Long index, is used as a single segment.
                    aryJsonPath = Split(varJsonPath, ".")
                Else
                    aryJsonPath = {varJsonPath}
                End If
                ' A numeric sub path such as 0 converts to "0", which is not empty, so it is still
                ' appended. For example, path "a" with sub path "b.c" gives {"a","b","c"}.
                If CStr(varJsonSubPath) <> "" Then
                    '追加対象の配列があればくっつける
                    If VarType(varJsonSubPath) = VariantType.String Then
                        aryJsonSubPath = Split(varJsonSubPath, ".")
                        ' i is used here as the write index for the appended parts before the walk
                        ' loop reuses it.
                        i = UBound(aryJsonPath) + 1
                        ' The new upper bound is the old element count plus the sub-path count
                        ' minus one.
                        ReDim Preserve aryJsonPath(UBound(aryJsonPath) + UBound(aryJsonSubPath) + 1)
                        For Each varPath In aryJsonSubPath
                            aryJsonPath(i) = varPath
                            i += 1
                        Next
                    Else
                        ReDim Preserve aryJsonPath(UBound(aryJsonPath) + 1)
                        aryJsonPath(UBound(aryJsonPath)) = varJsonSubPath
                    End If
                End If
                varJsonTarget = objJson
                For i = 0 To UBound(aryJsonPath)
                    varPath = aryJsonPath(i)
                    ' CStr of a Long segment has no brackets, so it takes the plain-property
                    ' branch below.
                    m = RegCheckDimNum.Matches(CStr(varPath))
                    If m.Count = 0 Then
                        ' Stops with Nothing at the first missing name. The last segment's value
                        ' goes into rtn; any earlier segment becomes the next node.
                        If IsProperty(varJsonTarget, varPath) Then
                            If i = UBound(aryJsonPath) Then
                                ' The property is read by name through late binding. On a script
                                ' array, the name "0" reads element 0.
                                rtn = CallByName(varJsonTarget, CStr(varPath), VbGet)
                                Continue For
                            Else
                                varJsonTarget = CallByName(varJsonTarget, CStr(varPath), VbGet)
                                Continue For
                            End If
                        Else
                            Return Nothing
                        End If
                    End If
                    ' Keeps the text before the first bracket. Trace: "b[0][1]" gives {"b"}, then
                    ' grows to {"b",0,1} with J = 1. For "[2]" the prefix is empty, J = 0 and the
                    ' result is {2}.
                    varPath = {Left(CStr(varPath), m.Item(0).Groups(0).Index)}
                    If Len(varPath(0)) = 0 Then
                        J = 0
                        ReDim Preserve varPath(m.Count - 1)
                    Else
                        J = 1
                        ReDim Preserve varPath(m.Count)
                    End If
                    For K = 0 To m.Count - 1
                        ' CLng drops leading zeros, so "007" becomes 7. IsProperty's loose
                        ' equality then matches the key "7".
                        varPath(K + J) = CLng(m.Item(K).Groups(1).Value)
                    Next
                    For K = 0 To UBound(varPath)
                        If Len(varPath(K)) <> 0 Then
                            If IsProperty(varJsonTarget, varPath(K)) Then
                                ' Only the last part of the last segment is stored as the result;
                                ' every other part moves the walk one level down.
                                If i = UBound(aryJsonPath) And K = UBound(varPath) Then
                                    rtn = CallByName(varJsonTarget, CStr(varPath(K)), VbGet)
                                Else
                                    varJsonTarget = CallByName(varJsonTarget, CStr(varPath(K)), VbGet)
                                End If
                            Else
                                Return Nothing
                            End If
                        End If
                    Next
                Next
                ' The result can itself be a script object, an array or a primitive.
                Return rtn
            End SyncLock
        Catch ex As Exception
            Startup.ExceptionHandling(ex, "", True)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Jsonオブジェクトからオブジェクトを取得する
    ''' </summary>
    ''' <param name="objJson">Jsonオブジェクト・参照</param>
    ''' <param name="varJsonPath">Jsonパス文字列</param>
    ''' <param name="varJsonSubPath">追加の配列パス文字列</param>
    ''' <returns>オブジェクト</returns>
    Public Function GetObjectFromJSJson(ByRef objJson As Object, ByVal varJsonPath As Object, Optional ByVal varJsonSubPath As Object = "") As Object
        ' Parses the path exactly as GetValueFromJSJson does, but every resolved step moves the
        ' walk down, so the node reached at the end is returned. objJson is ByRef but is never
        ' reassigned.
        Static RegCheckDimNumGet As Regex = Nothing
        Dim aryJsonPath, varJsonTarget As Object
        Dim aryJsonSubPath As Object
        Dim i, J As Integer
        Dim m As MatchCollection
        Dim K As Integer
        Dim varPath As Object
        Try
            SyncLock JsonLock
                If RegCheckDimNumGet Is Nothing Then
                    RegCheckDimNumGet = New Regex("[(\[]([0-9]{1,})[\])]", RegexOptions.Compiled)
                End If
                If VarType(varJsonPath) = VariantType.String Then
                    aryJsonPath = Split(varJsonPath, ".")
                Else
                    aryJsonPath = {varJsonPath}
                End If
                If CStr(varJsonSubPath) <> "" Then
                    If VarType(varJsonSubPath) = VariantType.String Then
                        aryJsonSubPath = Split(varJsonSubPath, ".")
                        i = UBound(aryJsonPath) + 1
                        ReDim Preserve aryJsonPath(UBound(aryJsonPath) + UBound(aryJsonSubPath) + 1)
                        For Each varPath In aryJsonSubPath
                            aryJsonPath(i) = varPath
                            i += 1
                        Next
                    Else
                        ReDim Preserve aryJsonPath(UBound(aryJsonPath) + 1)
                        aryJsonPath(UBound(aryJsonPath)) = varJsonSubPath
                    End If
                End If
                varJsonTarget = objJson
                For i = 0 To UBound(aryJsonPath)
                    varPath = aryJsonPath(i)
                    m = RegCheckDimNumGet.Matches(CStr(varPath))
                    If m.Count = 0 Then
                        If IsProperty(varJsonTarget, varPath) Then
                            ' Unlike the value getter, the last segment also replaces
                            ' varJsonTarget, because the node itself is the result.
                            varJsonTarget = CallByName(varJsonTarget, CStr(varPath), VbGet)
                            Continue For
                        Else
                            Return Nothing
                        End If
                    End If
                    varPath = {Left(CStr(varPath), m.Item(0).Groups(0).Index)}
                    If Len(varPath(0)) = 0 Then
                        J = 0
                        ReDim Preserve varPath(m.Count - 1)
                    Else
                        J = 1
                        ReDim Preserve varPath(m.Count)
                    End If
                    For K = 0 To m.Count - 1
                        varPath(K + J) = CLng(m.Item(K).Groups(1).Value)
                    Next
                    For K = 0 To UBound(varPath)
                        If Len(varPath(K)) <> 0 Then
                            If IsProperty(varJsonTarget, varPath(K)) Then
                                varJsonTarget = CallByName(varJsonTarget, CStr(varPath(K)), VbGet)
                            Else
                                Return Nothing
                            End If
                        End If
                    Next
                Next
                ' A missing step returns Nothing earlier, so reaching this line means every
                ' segment resolved.
                Return varJsonTarget
            End SyncLock
        Catch ex As Exception
            Startup.ExceptionHandling(ex, "", True)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Jsonオブジェクトから全てのキーをカンマ区切りで取得する
    ''' </summary>
    ''' <param name="objJson">Jsonオブジェクト</param>
    ''' <returns>キーの配列</returns>
    Public Function GetKeysFromJSJson(ByVal objJson As Object) As Object
        Try
            Dim aryKey, varKeys As Object
            Dim i As Integer
            SyncLock JsonLock
                InitHtmlFile()
                ' Gets the comma-joined key string built by the getKeys script helper.
                varKeys = objDocument.getKeys(objJson)
                ' An empty string means no keys. The zero-length arrays give UBound -1, so the
                ' loop below does not run and an empty array is returned.
                If varKeys = "" Then
                    varKeys = {}
                    aryKey = {}
                Else
                    varKeys = Split(CStr(varKeys), ",", -1, CompareMethod.Text)
                    ReDim aryKey(UBound(varKeys))
                End If
                For i = 0 To UBound(varKeys)
                    ' Bare numeric entries are array indexes and become Double; for example, "3"
                    ' becomes 3.0.
                    If IsNumeric(varKeys(i)) Then
                        aryKey(i) = CDbl(varKeys(i))
                    ElseIf varKeys(i) Like """*""" Then
                        aryKey(i) = Mid(CStr(varKeys(i)), 2, varKeys(i).length - 2)
                    Else
                        aryKey(i) = varKeys(i)
                    End If
                Next
                Return aryKey
            End SyncLock
        Catch ex As Exception
            Startup.ExceptionHandling(ex, "", True)
            ' On failure an empty array is returned, so callers can still loop over the result.
            Return New Object() {}
        End Try
    End Function
    ''' <summary>
    ''' Jsonオブジェクトのキー数を取得する
    ''' </summary>
    ''' <param name="objJson">Jsonオブジェクト</param>
    ''' <returns>キー数</returns>
    Public Function GetKeyCountFromJSJson(ByVal objJson As Object) As Integer
        Try
            SyncLock JsonLock
                InitHtmlFile()
                ' The count matches what getKeys enumerates for the same value.
                Return CInt(objDocument.getKeyCount(objJson))
            End SyncLock
        Catch ex As Exception
            Startup.ExceptionHandling(ex, "", True)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Jsonオブジェクトに指定のプロパティが存在するか
    ''' </summary>
    ''' <param name="objJson">Jsonオブジェクト</param>
    ''' <param name="varProperty">判定するプロパティ</param>
    ''' <returns>存在したらTrue</returns>
    Public Function IsProperty(ByVal objJson As Object, ByVal varProperty As Object) As Boolean
        Try
            SyncLock JsonLock
                InitHtmlFile()
                ' The walkers call this for each step. It re-enters JsonLock and makes sure the
                ' document exists before the path functions use it.
                Return CBool(objDocument.IsProperty(objJson, varProperty))
            End SyncLock
        Catch ex As Exception
            Startup.ExceptionHandling(ex, "", True)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Jsonオブジェクトが配列かを調べる
    ''' </summary>
    ''' <param name="objJson">Jsonオブジェクト</param>
    ''' <returns>配列であればTrue</returns>
    Public Function IsJsonArray(ByVal objJson As Object) As Boolean
        Try
            SyncLock JsonLock
                InitHtmlFile()
                Return CBool(objDocument.IsArray(objJson))
            End SyncLock
        Catch ex As Exception
            Startup.ExceptionHandling(ex, "", True)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Jsonオブジェクトのプロパティを削除する
    ''' </summary>
    ''' <param name="objJson">Jsonオブジェクト</param>
    ''' <param name="varProperty">削除するプロパティ</param>
    Public Sub DeleteProperty(ByVal objJson As Object, ByVal varProperty As Object)
        Try
            SyncLock JsonLock
                InitHtmlFile()
                ' Does nothing when the key is absent. A string key is removed with delete; any
                ' other key goes through splice, which shifts later elements.
                If CBool(objDocument.IsProperty(objJson, varProperty)) Then
                    If VarType(varProperty) = VariantType.String Then
                        objDocument.deleteProperty1(objJson, varProperty)
                    Else
                        objDocument.deleteProperty2(objJson, varProperty)
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            Startup.ExceptionHandling(ex, "", True)
        End Try
    End Sub
    ''' <summary>
    ''' Jsonオブジェクトに値を設定する
    ''' </summary>
    ''' <param name="objJson">Jsonオブジェクト</param>
    ''' <param name="varKey">キー</param>
    ''' <param name="varValue">値</param>
    ''' <returns>Jsonオブジェクト</returns>
    Private Function SetValueSingleFromJSJson(ByVal objJson As Object, ByVal varKey As Object, Optional ByVal varValue As Object = Nothing) As Object
        Try
            Dim i As Integer
            Dim objTarget As Object
            SyncLock JsonLock
                InitHtmlFile()
                objTarget = objJson
                ' With a single key, objJson[key] is set to the value, or to {} when no value is
                ' given. The new {} child is returned so the caller can step into it; when a value
                ' was stored, the result is Nothing.
                If Not IsArray(varKey) Then
                    objTarget = objDocument.setValue(objTarget, varKey, varValue)
                    If varValue Is Nothing Then
                        If IsProperty(objTarget, varKey) Then
                            objTarget = CallByName(objTarget, CStr(varKey), VbGet)
                        Else
                            objTarget = Nothing
                        End If
                    Else
                        objTarget = Nothing
                    End If
                Else
                    ' Entries that are Nothing are skipped, and SetValueFromJSJson clears the
                    ' levels it has already walked. Each earlier key gets a fresh [] and the walk
                    ' steps into it; the last key gets the value or {}. For example, {} with keys
                    ' {"b",2} and no value builds b = [] and b[2] = {}, then returns that {}.
                    For i = 0 To UBound(varKey)
                        If varKey(i) IsNot Nothing Then
                            If i = UBound(varKey) Then
                                objTarget = objDocument.setValue2(objTarget, varKey(i), varValue)
                            Else
                                objTarget = objDocument.setValue1(objTarget, varKey(i))
                            End If
                            ' Without a value the walk also steps into the last key, so the
                            ' deepest new object is returned.
                            If varValue Is Nothing Or i < UBound(varKey) Then
                                If IsProperty(objTarget, varKey(i)) Then
                                    objTarget = CallByName(objTarget, CStr(varKey(i)), VbGet)
                                Else
                                    objTarget = Nothing
                                End If
                            Else
                                objTarget = Nothing
                            End If
                        End If
                    Next
                End If
                Return objTarget
            End SyncLock
        Catch ex As Exception
            Startup.ExceptionHandling(ex, "", True)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Jsonオブジェクトに値を設定する
    ''' </summary>
    ''' <param name="objJson">Jsonオブジェクト・参照</param>
    ''' <param name="varJsonPath">Jsonパス文字列</param>
    ''' <param name="varValue">値</param>
    Public Sub SetValueFromJSJson(ByRef objJson As Object, ByVal varJsonPath As Object, Optional ByVal varValue As Object = Nothing)
        Dim aryJsonPath As Object
        Dim varPath As Object = Nothing
        ' The Static initializer runs once, on the first call, and the compiled Regex is reused
        ' after that.
        Static RegCheckDimNumSet As Regex = New Regex("[(\[]([0-9]{1,})[\])]", RegexOptions.Compiled)
        Dim m As MatchCollection
        Dim i, K As Integer
        Dim J As Integer
        Dim objBase As Object
        Dim objPath As Object = Nothing
        Try
            SyncLock JsonLock
                InitHtmlFile()
                If VarType(varJsonPath) = VariantType.String Then
                    aryJsonPath = Split(varJsonPath, ".")
                Else
                    aryJsonPath = {varJsonPath}
                End If
                ' A missing root is built from the first segment. A plain string name such as
                ' "a.b" gives {}; a bracketed first segment such as "[0].x", or a non-string path
                ' such as a Long, gives [].
                If UBound(aryJsonPath) >= 0 Then
                    m = RegCheckDimNumSet.Matches(CStr(aryJsonPath(0)))
                    If m.Count = 0 And VarType(aryJsonPath(0)) = VariantType.String Then
                        If objJson Is Nothing Then
                            objJson = objDocument.setObject1(objJson)
                        End If
                    ElseIf objJson Is Nothing Then
                        objJson = objDocument.setObject2(objJson)
                    End If
                End If
                ' objBase is the current node and objPath is its parent. After the loop, objPath
                ' is the parent of the final key, and varPath is that key or the array of its
                ' parts.
                objBase = objJson
                objPath = objJson
                ' Trace for "a.b[2]" with value 5 and a Nothing root: the root becomes {}, and "a"
                ' is created as {}. For "b[2]", a.b = [] and a.b[2] = {} are built, and the walk
                ' ends with objPath = a.b. Finally a.b["2"] is set to 5.
                For i = 0 To UBound(aryJsonPath)
                    varPath = aryJsonPath(i)
                    m = RegCheckDimNumSet.Matches(CStr(varPath))
                    ' A missing plain name under an object is created as {}. Under an array
                    ' nothing is created and objBase stays the same, so the final write goes
                    ' through push.
                    If m.Count = 0 Then
                        objPath = objBase
                        If IsProperty(objPath, varPath) Then
                            objBase = CallByName(objPath, CStr(varPath), VbGet)
                        Else
                            If Not IsJsonArray(objPath) Then
                                objBase = SetValueSingleFromJSJson(objPath, varPath)
                            End If
                        End If
                    Else
                        ' Splits a bracketed segment into name and indexes the same way the
                        ' getters do, with K and J swapping roles.
                        varPath = {Left(CStr(varPath), m.Item(0).Groups(0).Index)}
                        If Len(varPath(0)) = 0 Then
                            K = 0
                            ReDim Preserve varPath(m.Count - 1)
                        Else
                            K = 1
                            ReDim Preserve varPath(m.Count)
                        End If
                        For J = 0 To m.Count - 1
                            varPath(J + K) = CLng(m.Item(J).Groups(1).Value)
                        Next
                        For J = 0 To UBound(varPath)
                            objPath = objBase
                            If IsProperty(objPath, varPath(J)) Then
                                objBase = CallByName(objPath, CStr(varPath(J)), VbGet)
                            Else
                                ' Creates the missing levels, then walks down one of them, so
                                ' objPath ends as the parent of the last key.
                                SetValueSingleFromJSJson(objPath, varPath)
                                objBase = CallByName(objPath, CStr(varPath(J)), VbGet)
                            End If
                            ' Clearing each entry after it is walked matters because
                            ' SetValueSingleFromJSJson gets the whole key array and skips entries
                            ' that are Nothing. vbNullString is Nothing, so only levels not yet
                            ' walked get created. The last entry is kept as the key to assign.
                            If J < UBound(varPath) Then varPath(J) = vbNullString
                        Next
                    End If
                Next
                ' A Nothing value only builds the path (missing leaves become {}) and assigns
                ' nothing.
                If varValue IsNot Nothing Then
                    ' Object references are assigned with VbSet; strings, numbers, booleans and
                    ' dates with VbLet.
                    If VarType(varValue) = VariantType.Object Then
                        ' With a scalar final key, an array parent goes through push, so a missing
                        ' index is appended. With a key array, the last part is assigned on
                        ' objPath directly.
                        If Not IsArray(varPath) Then
                            If IsJsonArray(objPath) Then
                                objDocument.push(objPath, varPath, varValue)
                            Else
                                CallByName(objPath, CStr(varPath), VbSet, varValue)
                            End If
                        Else
                            CallByName(objPath, CStr(varPath(UBound(varPath))), VbSet, varValue)
                        End If
                    Else
                        If Not IsArray(varPath) Then
                            If IsJsonArray(objPath) Then
                                objDocument.push(objPath, varPath, varValue)
                            Else
                                CallByName(objPath, CStr(varPath), VbLet, varValue)
                            End If
                        Else
                            CallByName(objPath, CStr(varPath(UBound(varPath))), VbLet, varValue)
                        End If
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            Startup.ExceptionHandling(ex, "", True)
        End Try
    End Sub
    ''' <summary>
    ''' Runs the ObjectAssign script helper, so objJson1 is changed in place and returned. On error
    ''' the result is Nothing.
    ''' </summary>
    Public Function ObjectAssign(ByVal objJson1 As Object, ByVal objJson2 As Object) As Object
        Try
            SyncLock JsonLock
                InitHtmlFile()
                Return objDocument.ObjectAssign(objJson1, objJson2)
            End SyncLock
        Catch ex As Exception
            Startup.ExceptionHandling(ex, "", True)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' JsonオブジェクトをJson文字列に変換する
    ''' </summary>
    ''' <param name="objJson">Jsonオブジェクト</param>
    ''' <returns>Json文字列</returns>
    Public Function GetStringFromJSJson(ByVal objJson As Object) As String
        Try
            SyncLock JsonLock
                InitHtmlFile()
                Return Replace(objDocument.JsonStringify(objJson), "\\u", "\u")
            End SyncLock
        Catch ex As Exception
            Startup.ExceptionHandling(ex, "", True)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Json文字列をインデント整形する
    ''' </summary>
    ''' <param name="objJson">Jsonオブジェクト</param>
    ''' <returns>Json文字列</returns>
    Public Function DebugJSJson(ByVal objJson As Object) As String
        Try
            SyncLock JsonLock
                InitHtmlFile()
                Return Replace(objDocument.JsonDebug(objJson), "\\u", "\u")
            End SyncLock
        Catch ex As Exception
            Startup.ExceptionHandling(ex, "", True)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Values below the threshold are read as milliseconds after DateTime.MinValue, not after the
    ''' Unix epoch. For example, 3600000 gives one hour past DateTime.MinValue.
    ''' </summary>
    Public Function JsTicksToDateTime(ByVal ticks As Long) As Date
        If ticks < 31536000000 Then
            Return New Date(0).AddMilliseconds(ticks)
        Else
            ' 621355968000000000 is the DateTime tick count at 1970-01-01 00:00. For example,
            ' 86400000 gives 1970-01-02. Kind is Unspecified and no UTC conversion is made.
            Return New Date(621355968000000000 + ticks * TimeSpan.TicksPerMillisecond)
        End If
    End Function
    Public Function DateTimeToJsTicks(ByVal dt As Date) As Long
        ' Inverts only the epoch branch above. The division gives a Double, and the implicit
        ' conversion to Long rounds half to even, so 15000 ticks past the epoch (1.5) becomes 2.
        ' Times before the epoch give negative values.
        Return (dt.Ticks - 621355968000000000) / TimeSpan.TicksPerMillisecond
    End Function
End Module
