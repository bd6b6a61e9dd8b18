Option Strict On
Option Explicit On 

''' <summary>
''' Data type of a command parameter, as a CCommandDesc subclass gives it. The model reads no
''' member of it.
''' </summary>
Public Class CCommandDataType
End Class
