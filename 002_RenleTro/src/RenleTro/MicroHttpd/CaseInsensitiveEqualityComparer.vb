' Lets hashed collections treat keys that differ only in letter case as equal, comparing them
' through a CaseInsensitiveComparer.
Namespace RenleTro.MicroHttpd
Friend NotInheritable Class CaseInsensitiveEqualityComparer
    Implements IEqualityComparer
    Public Comparer As CaseInsensitiveComparer
    Public Sub New()
        Comparer = CaseInsensitiveComparer.Default
    End Sub
    Public Sub New(Culture As Globalization.CultureInfo)
        Comparer = New CaseInsensitiveComparer(Culture)
    End Sub
    Public Function Equals(ObjA As Object, ObjB As Object) As Boolean Implements IEqualityComparer.Equals
        Return Comparer.Compare(ObjA, ObjB) = 0
    End Function
    Public Function GetHashCode(Obj As Object) As Integer Implements IEqualityComparer.GetHashCode
        ' Lowercasing before hashing gives "Host" and "HOST" the same hash, which matches Equals.
        ' A null Obj throws here.
        Return Obj.ToString().ToLower().GetHashCode()
    End Function
End Class
End Namespace
