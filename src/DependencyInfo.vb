''' <summary>One file of T3CP as the update lists (dependencies.xml, t3cpDependencies.xml) name it.</summary>
Public Class DependencyInfo

    Public Property FileName As String
    Public Property Version As String
    Public Property AliasName As String

    Public Sub New()
    End Sub

    ' The same file at the same version is the same entry (List.Contains).
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other = TryCast(obj, DependencyInfo)
        Return other IsNot Nothing AndAlso FileName = other.FileName AndAlso Version = other.Version
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return (FileName & "|" & Version).GetHashCode()
    End Function
End Class
