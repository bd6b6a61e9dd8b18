Option Strict On
Option Explicit On 

''' <summary>
''' Address at which a command is executed, as a CCommandDesc subclass gives it. The model reads
''' no member of it.
''' </summary>
Public Class CCommandAddress
End Class
