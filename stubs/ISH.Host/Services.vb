' Stand-ins for small host services: clipboard watching, logging (to the console, no window), the
' property store and the host's type enumerations. Plain.

Namespace ISH
    Public Class ClipboardWatcher
        Public Shared ReadOnly Property Singleton As New ClipboardWatcher
        Public Property RaiseChangeEvent As Boolean
        Public Event TextChanged(sender As Object, text As String)
    End Class

    Public Class LogHandler
        Public Shared Sub ShowError(source As Type, message As String, ex As Exception)
            Console.Error.WriteLine($"ERROR {source.Name}: {message} {ex}")
        End Sub
        Public Shared Sub LogError(source As Type, message As String, ex As Exception)
            Console.Error.WriteLine($"ERROR {source.Name}: {message} {ex}")
        End Sub
        Public Shared Sub LogWarn(source As Type, message As String)
            Console.Error.WriteLine($"WARN {source.Name}: {message}")
        End Sub
    End Class

    Public Class PropertyService
        Public Shared ReadOnly Property Values As New Dictionary(Of String, String)
        Public Shared Function [Get](key As String, defaultValue As String) As String
            Return If(Values.ContainsKey(key), Values(key), defaultValue)
        End Function
    End Class

    Public Class ISHObjectLibrary
        Public Enum ISHObjectType
            _Raumdaten
        End Enum
    End Class
End Namespace

Namespace ISH.MasterData
    Public Enum XMLType
        T_Raum
    End Enum
End Namespace
