Option Strict On
Option Explicit On
Option Infer Off


Namespace My

    Partial Friend Class MyApplication

    End Class
End Namespace
