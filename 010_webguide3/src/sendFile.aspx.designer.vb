Option Strict On
Option Explicit On


Partial Public Class sendFile

    
End Class
