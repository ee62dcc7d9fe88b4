Imports Microsoft.Win32
Imports System.Runtime
Partial Public Class App
    Inherits Application

End Class
