Option Strict On
Option Explicit On 

Imports ICS.Libraries.ProcessModel

''' <summary>
''' One command definition. Subclasses load it in Open and supply its address, type, priorities
''' and the layout of each parameter.
''' </summary>
Public MustInherit Class CCommandDesc

  '-----------------------------------------------------------------------

  Protected MustOverride Function IsByteOrderedType(ByVal astrDataType As String) As Boolean
  ''' <summary>
  ''' Data types arrive as string ids, so each subclass decides how its own type names are
  ''' classified.
  ''' </summary>
  Protected MustOverride Function IsDate(ByVal astrDataType As String) As Boolean
  Protected MustOverride Function IsString(ByVal astrDataType As String) As Boolean
  Protected MustOverride Function IsElementary(ByVal astrDataType As String) As Boolean

  '-----------------------------------------------------------------------

  ' Open command definition
  Public MustOverride Function Open(ByVal astrId As String) As Boolean

  '-----------------------------------------------------------------------

  ' Address of the command execution
  Public MustOverride ReadOnly Property Address() As CCommandAddress

  ' Type of the command (read, write or both)
  Public MustOverride ReadOnly Property Type() As CCommand.eType

  ' Priority based on which queuing of the commands is done
  Public MustOverride ReadOnly Property ReadPriority() As Integer
  ''' <summary>
  ''' Read and write priorities are kept apart, so a command of both types can rank differently in
  ''' each direction.
  ''' </summary>
  Public MustOverride ReadOnly Property WritePriority() As Integer

  ' Response codes lookup table
  Public MustOverride ReadOnly Property ResponseCodeTable() As String

  '-----------------------------------------------------------------------

  ' Number of parameters in command
  Public MustOverride ReadOnly Property ParamCount() As Integer

  ' Parameter's Id
  Public MustOverride Function GetParamId(ByVal anIndex As Integer) As String
  ' Parameter's data type
  Public MustOverride Function GetDataType(ByVal anIndex As Integer) As CCommandDataType

  ' Read request bytes order
  Public MustOverride Function GetReadRequestOrder(ByVal anIndex As Integer) As Integer
  ''' <summary>
  ''' Request and response orders are kept per direction, so one parameter can sit at a different
  ''' position in each of the four byte streams.
  ''' </summary>
  Public MustOverride Function GetWriteRequestOrder(ByVal anIndex As Integer) As Integer
  ' Read response bytes order
  Public MustOverride Function GetReadResponseOrder(ByVal anIndex As Integer) As Integer
  Public MustOverride Function GetWriteResponseOrder(ByVal anIndex As Integer) As Integer

  ' Parameter's IO block size id
  Public MustOverride Function GetReadBlockSizeId(ByVal anIndex As Integer) As Integer
  ''' <summary>
  ''' The block size id is likewise kept per direction.
  ''' </summary>
  Public MustOverride Function GetWriteBlockSizeId(ByVal anIndex As Integer) As Integer

  ' For data acquisition within the building block
  Public MustOverride Function GetServerKey(ByVal anIndex As Integer) As String

  ' Information about parameter constants
  Public MustOverride Function IsConstant(ByVal anIndex As Integer) As Boolean
  Public MustOverride Function GetConstantValue(ByVal anIndex As Integer) As CProcessValue

  '-----------------------------------------------------------------------

  ' Close command definition
  Public Overridable Sub Close()
  End Sub

End Class
