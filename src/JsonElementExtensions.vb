' Reads a named JSON property into a String, Integer, Boolean or DateTime, converting where it can
' and returning False instead of throwing. Any other type argument returns False. Since value is
' only assigned right before Return True, it stays unchanged on every False result.
Imports System.Text.Json

Module JsonElementExtensions
    ''' <summary>
    ''' Безопасно извлекает свойство из JsonElement
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function TryGetProperty(Of T)(element As JsonElement, propertyName As String, ByRef value As T) As Boolean
        ' The empty Catch turns exceptions into False, for example when element is not an object
        ' or a number such as 3.5 or 5000000000 does not fit GetInt32.
        Try
            Dim propValue As JsonElement
            If element.TryGetProperty(propertyName, propValue) Then
                If GetType(T) Is GetType(String) Then
                    If propValue.ValueKind = JsonValueKind.String Then
                        value = CType(CObj(propValue.GetString()), T)
                        Return True
                    ElseIf propValue.ValueKind <> JsonValueKind.Null Then
                        ' Other non-null kinds become their raw JSON text, so 42 gives "42" and
                        ' true gives "true"; JSON null returns False.
                        value = CType(CObj(propValue.ToString()), T)
                        Return True
                    End If
                ElseIf GetType(T) Is GetType(Integer) Then
                    If propValue.ValueKind = JsonValueKind.Number Then
                        value = CType(CObj(propValue.GetInt32()), T)
                        Return True
                    ElseIf propValue.ValueKind = JsonValueKind.String Then
                        Dim intVal As Integer
                        ' Numbers sent as strings are accepted: "17" gives 17, while "abc" or ""
                        ' return False.
                        If Integer.TryParse(propValue.GetString(), intVal) Then
                            value = CType(CObj(intVal), T)
                            Return True
                        End If
                    End If
                ElseIf GetType(T) Is GetType(Boolean) Then
                    If propValue.ValueKind = JsonValueKind.True Then
                        value = CType(CObj(True), T)
                        Return True
                    ElseIf propValue.ValueKind = JsonValueKind.False Then
                        value = CType(CObj(False), T)
                        Return True
                    End If
                ElseIf GetType(T) Is GetType(DateTime) Then
                    If propValue.ValueKind = JsonValueKind.String Then
                        Dim dateValue As DateTime
                        ' Parsing uses the current culture, so the same text can give different
                        ' dates on different machines.
                        If DateTime.TryParse(propValue.GetString(), dateValue) Then
                            value = CType(CObj(dateValue), T)
                            Return True
                        End If
                    End If
                End If
            End If
        Catch
        End Try

        Return False
    End Function
End Module
