Namespace Un4seen.Bass
Public Class Placeholder
End Class
End Namespace
