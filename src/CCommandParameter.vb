Option Strict On
Option Explicit On 

Imports ICS.Libraries.ProcessModel

''' <summary>
''' One parameter of a command as its CCommandDesc gives it, with its current process value. A
''' constant holds the description's constant value.
''' </summary>
Public Class CCommandParameter

  '-----------------------------------------------------------------------

  Private m_strID As String
  Private m_strServerKey As String
  ''' <summary>
  ''' Only the read orders are copied; the write orders and block sizes of the description are not
  ''' read here.
  ''' </summary>
  Private m_nReadRequestOrder As Integer
  Private m_nReadResponseOrder As Integer
  Private m_bConstant As Boolean
  Private m_Value As CProcessValue

  '-----------------------------------------------------------------------

  Public Sub New(ByVal aDesc As CCommandDesc, ByVal anIndex As Integer)
    ' Everything is copied out at construction, so the parameter keeps working after CCommand
    ' closes the description. The description must be open on the command at this point.
    m_strID = aDesc.GetParamId(anIndex)
    m_strServerKey = aDesc.GetServerKey(anIndex)
    m_nReadRequestOrder = aDesc.GetReadRequestOrder(anIndex)
    m_nReadResponseOrder = aDesc.GetReadResponseOrder(anIndex)
    m_bConstant = aDesc.IsConstant(anIndex)
    ' A constant starts with the value from its description, and every other parameter starts at
    ' CProcessValue.Empty.
    If m_bConstant Then
      m_Value = aDesc.GetConstantValue(anIndex)
    Else
      m_Value = CProcessValue.Empty
    End If
  End Sub

  ''' <summary>
  ''' MemberwiseClone is shallow, so the clone shares the source's CProcessValue until one of them
  ''' assigns a new Value. CCommand.ParamClone relies on this to keep the clone's values separate.
  ''' </summary>
  Public Function Clone() As CCommandParameter
    Return CType(MemberwiseClone(), CCommandParameter)
  End Function

  '-----------------------------------------------------------------------

  Public ReadOnly Property ID() As String
    Get
      Return m_strID
    End Get
  End Property

  Public ReadOnly Property ServerKey() As String
    Get
      Return m_strServerKey
    End Get
  End Property

  Public ReadOnly Property ReadRequestOrder() As Integer
    Get
      Return m_nReadRequestOrder
    End Get
  End Property

  Public ReadOnly Property ReadResponseOrder() As Integer
    Get
      Return m_nReadResponseOrder
    End Get
  End Property

  Public ReadOnly Property IsConstant() As Boolean
    Get
      Return m_bConstant
    End Get
  End Property

  ''' <summary>
  ''' The setter accepts any value, even on a constant; it is CCommand.SetValue that refuses to
  ''' write to constants.
  ''' </summary>
  Public Property Value() As CProcessValue
    Get
      Return m_Value
    End Get
    Set(ByVal aValue As CProcessValue)
      m_Value = aValue
    End Set
  End Property

End Class
