Option Strict On
Option Explicit On 

Imports ICS.Libraries.ProcessModel

''' <summary>
''' The caller's part, used by the example and the tests: a device whose commands are defined in
''' code. A parameter is given by its server key, or as "KEY=VALUE" for a constant. Parameter i
''' has ID "P" &amp; i and order i.
''' </summary>
Public Class CDeviceDesc
  Inherits CCommandDesc

  Private Class CDef
    Public Type As CCommand.eType
    Public ReadPriority As Integer
    Public WritePriority As Integer
    Public Keys() As String
  End Class

  ''' <summary>
  ''' Maps each command ID to its definition. Calling Define again with an ID that is already
  ''' present replaces the earlier definition, because the indexer assigns rather than adds.
  ''' </summary>
  Private m_Defs As New Dictionary(Of String, CDef)
  ''' <summary>
  ''' Holds the definition chosen by the last successful Open, or Nothing while the description is
  ''' closed. Every property and per-index function below reads it, so each must be called between
  ''' Open and Close.
  ''' </summary>
  Private m_Def As CDef = Nothing

  ''' <summary>
  ''' Keys keeps the ParamArray exactly as given, and parameter i comes from astrKeys(i). A call
  ''' with no keys gives an empty array, so the command has a ParamCount of 0.
  ''' </summary>
  Public Sub Define(ByVal astrID As String, ByVal aType As CCommand.eType, ByVal anReadPriority As Integer, ByVal anWritePriority As Integer, ByVal ParamArray astrKeys() As String)
    Dim aDef As New CDef
    aDef.Type = aType
    aDef.ReadPriority = anReadPriority
    aDef.WritePriority = anWritePriority
    aDef.Keys = astrKeys
    m_Defs(astrID) = aDef
  End Sub

  Public ReadOnly Property IsOpen() As Boolean
    Get
      Return Not m_Def Is Nothing
    End Get
  End Property

  ''' <summary>
  ''' Splits the entry at every "=" and returns the piece asked for, or Nothing if there is no such
  ''' piece. "MODE=AUTO" gives "MODE" and "AUTO", "SETPOINT" gives "SETPOINT" and Nothing, and
  ''' "A=B=C" gives "B" as part 1. An index outside Keys throws.
  ''' </summary>
  Private Function Part(ByVal anIndex As Integer, ByVal anPart As Integer) As String
    Dim astrParts() As String = m_Def.Keys(anIndex).Split("="c)
    If anPart >= astrParts.Length Then
      Return Nothing
    End If
    Return astrParts(anPart)
  End Function

  '-----------------------------------------------------------------------

  Protected Overrides Function IsByteOrderedType(ByVal astrDataType As String) As Boolean
    ' These four tests give every parameter the same kind: elementary, not byte-ordered, not a
    ' date and not a string.
    Return False
  End Function
  Protected Overrides Function IsDate(ByVal astrDataType As String) As Boolean
    Return False
  End Function
  Protected Overrides Function IsString(ByVal astrDataType As String) As Boolean
    Return False
  End Function
  Protected Overrides Function IsElementary(ByVal astrDataType As String) As Boolean
    Return True
  End Function

  Public Overrides Function Open(ByVal astrId As String) As Boolean
    ' If the ID is unknown, TryGetValue sets m_Def to Nothing and returns False. A failed Open
    ' therefore leaves the description closed, and the CCommand constructor then throws.
    Return m_Defs.TryGetValue(astrId, m_Def)
  End Function

  Public Overrides Sub Close()
    ' CCommand calls Close after it has read everything it needs, so IsOpen is False again once a
    ' command has been built.
    m_Def = Nothing
  End Sub

  Public Overrides ReadOnly Property Address() As CCommandAddress
    Get
      Return New CCommandAddress
    End Get
  End Property
  Public Overrides ReadOnly Property Type() As CCommand.eType
    Get
      Return m_Def.Type
    End Get
  End Property
  Public Overrides ReadOnly Property ReadPriority() As Integer
    Get
      Return m_Def.ReadPriority
    End Get
  End Property
  Public Overrides ReadOnly Property WritePriority() As Integer
    Get
      Return m_Def.WritePriority
    End Get
  End Property
  Public Overrides ReadOnly Property ResponseCodeTable() As String
    Get
      Return String.Empty
    End Get
  End Property
  Public Overrides ReadOnly Property ParamCount() As Integer
    Get
      ' This count fixes the valid range 0 to ParamCount - 1 for every per-index member below.
      Return m_Def.Keys.Length
    End Get
  End Property

  Public Overrides Function GetParamId(ByVal anIndex As Integer) As String
    ' Index 1 gives "P1". These IDs are the first column of each parameter row in CCommand.Dump.
    Return "P" & anIndex
  End Function
  Public Overrides Function GetDataType(ByVal anIndex As Integer) As CCommandDataType
    Return New CCommandDataType
  End Function
  Public Overrides Function GetReadRequestOrder(ByVal anIndex As Integer) As Integer
    ' Every order equals the index, so parameters are requested and answered in the order their
    ' keys were passed to Define.
    Return anIndex
  End Function
  Public Overrides Function GetWriteRequestOrder(ByVal anIndex As Integer) As Integer
    Return anIndex
  End Function
  Public Overrides Function GetReadResponseOrder(ByVal anIndex As Integer) As Integer
    Return anIndex
  End Function
  Public Overrides Function GetWriteResponseOrder(ByVal anIndex As Integer) As Integer
    Return anIndex
  End Function
  Public Overrides Function GetReadBlockSizeId(ByVal anIndex As Integer) As Integer
    Return 0
  End Function
  Public Overrides Function GetWriteBlockSizeId(ByVal anIndex As Integer) As Integer
    Return 0
  End Function
  Public Overrides Function GetServerKey(ByVal anIndex As Integer) As String
    ' The server key is the text before "=" for constants as well, so "K=7" is found under "K".
    Return Part(anIndex, 0)
  End Function
  Public Overrides Function IsConstant(ByVal anIndex As Integer) As Boolean
    ' A parameter is constant exactly when its entry holds an "=". "MODE=" splits into "MODE" and
    ' an empty string, which is not Nothing, so it is a constant with an empty value.
    Return Not Part(anIndex, 1) Is Nothing
  End Function
  Public Overrides Function GetConstantValue(ByVal anIndex As Integer) As CProcessValue
    ' The constant is kept as a string: "K=7" gives a value that prints as "7".
    Return New CProcessValue(Part(anIndex, 1))
  End Function

End Class
