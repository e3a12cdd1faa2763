' Stand-in for Belletra.Basis.Datentypen.UtilString of the surrounding application's base library.
Namespace Datentypen
    Public Class UtilString
        ''' <summary>
        ''' Gibt den Wert zurück, oder den Ersatzwert, wenn der Wert Nothing ist.
        ''' </summary>
        Public Shared Function NZ(value As Object, [default] As Object) As Object
            If value Is Nothing Then Return [default]
            Return value
        End Function
    End Class
End Namespace
