Namespace RenleTro
''' <summary>
''' Short text for an object: its type name. It does not call ToString, because message
''' classes build their ToString from it.
''' </summary>
Public Module ObjectText

    Public Function ToStr(Obj As Object) As String
        Return Obj.GetType.Name
    End Function

End Module
End Namespace
