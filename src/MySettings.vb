Option Strict On
Option Explicit On

Partial Friend NotInheritable Class MySettings
End Class
