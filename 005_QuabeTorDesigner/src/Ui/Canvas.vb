Namespace Ui
Friend Class Canvas
    Inherits Control

End Class
End Namespace
