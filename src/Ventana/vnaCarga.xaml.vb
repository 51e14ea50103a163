Namespace Ventana
Partial Public Class vnaCarga

End Class
End Namespace
