Option Strict On
Option Explicit On 

Imports ICS.Libraries.ProcessModel

''' <summary>
''' One command of a device, read from a caller's CCommandDesc: its ID, class, type, both
''' priorities and its parameters with their process values.
''' </summary>
Public Class CCommand

  '-----------------------------------------------------------------------

  Public Enum eType As Integer
    ctRead = 0
    ctWrite = 1
    ctReadWrite = 2
  End Enum

  Public Enum eClass As Integer
    ccDevice = 0
    ccPseudo = 1
  End Enum

  '-----------------------------------------------------------------------

  Private m_strID As String
  Private m_Class As eClass
  Private m_Type As eType
  Private m_nReadPriority As Integer
  Private m_nWritePriority As Integer
  Private m_Params() As CCommandParameter

  '-----------------------------------------------------------------------

  ''' <summary>
  ''' The description has no class, so the caller gives it.
  ''' </summary>
  Public Sub New(ByVal aClass As eClass, ByVal aDesc As CCommandDesc, ByVal astrID As String)
    If Not aDesc.Open(astrID) Then
      Throw New ArgumentException("Command " & astrID & " could not be opened")
    End If
    m_strID = astrID
    m_Class = aClass
    m_Type = aDesc.Type
    m_nReadPriority = aDesc.ReadPriority
    m_nWritePriority = aDesc.WritePriority
    m_Params = New CCommandParameter(aDesc.ParamCount - 1) {}
    Dim i As Integer
    For i = 0 To m_Params.Length - 1
      m_Params(i) = New CCommandParameter(aDesc, i)
    Next
    aDesc.Close()
  End Sub

  '-----------------------------------------------------------------------

  Public ReadOnly Property ID() As String
    Get
      Return m_strID
    End Get
  End Property

  Public ReadOnly Property [Class]() As eClass
    Get
      Return m_Class
    End Get
  End Property

  Public ReadOnly Property Type() As eType
    Get
      Return m_Type
    End Get
  End Property

  Public Function IsTypeOf(ByVal aType As eType) As Boolean
    ' A read-write command is of every type, a read or write command of its own type alone.
    Return m_Type = aType OrElse m_Type = eType.ctReadWrite
  End Function

  Public Function IsClassOf(ByVal aClass As eClass) As Boolean
    Return m_Class = aClass
  End Function

  Public Function Priority(ByVal abWrite As Boolean) As Integer
    If abWrite Then
      Return m_nWritePriority
    End If
    Return m_nReadPriority
  End Function

  '-----------------------------------------------------------------------

  Public Function Find(ByVal aTransId As IProcessTransId) As Integer
    Dim i As Integer
    For i = 0 To m_Params.Length - 1
      If m_Params(i).ServerKey = aTransId.ServerKey Then
        Return i
      End If
    Next
    Return -1
  End Function

  Public Function GetParameter(ByVal anIndex As Integer) As CCommandParameter
    ' An index out of range yields Nothing instead of an exception.
    If anIndex < 0 OrElse anIndex >= m_Params.Length Then
      Return Nothing
    End If
    Return m_Params(anIndex)
  End Function

  Public Function SetValue(ByVal anIndex As Integer, ByVal aValue As CProcessValue) As Boolean
    Dim aParam As CCommandParameter = GetParameter(anIndex)
    ' A constant keeps the value of its description.
    If aParam Is Nothing OrElse aParam.IsConstant Then
      Return False
    End If
    aParam.Value = aValue
    Return True
  End Function

  Public Function GetValue(ByVal anIndex As Integer) As CProcessValue
    Dim aParam As CCommandParameter = GetParameter(anIndex)
    If aParam Is Nothing Then
      Return CProcessValue.Empty
    End If
    Return aParam.Value
  End Function

  Public Sub Release()
    Dim i As Integer
    For i = 0 To m_Params.Length - 1
      If Not m_Params(i).IsConstant Then
        m_Params(i).Value = CProcessValue.Empty
      End If
    Next
  End Sub

  Public Function ParamClone() As CCommand
    ' Same definition, but each parameter is copied, so values set on the clone stay its own.
    Dim aClone As CCommand = CType(MemberwiseClone(), CCommand)
    aClone.m_Params = New CCommandParameter(m_Params.Length - 1) {}
    Dim i As Integer
    For i = 0 To m_Params.Length - 1
      aClone.m_Params(i) = m_Params(i).Clone()
    Next
    Return aClone
  End Function

  Public Function CalcMetric() As Double
    ' The cost of a command is its number of parameters.
    Return m_Params.Length
  End Function

  Public Function Dump(ByVal abHeader As Boolean, ByRef anRows As Integer, ByRef anCols As Integer, ByRef anExtra As Integer) As String
    ' One row per parameter, rows joined by vbCr and columns by vbTab. The header row, when asked
    ' for, is the only row that is not a parameter.
    Dim aRows As New ArrayList
    If abHeader Then
      aRows.Add("ID" & vbTab & "ServerKey" & vbTab & "Value")
    End If
    anExtra = aRows.Count
    Dim i As Integer
    For i = 0 To m_Params.Length - 1
      aRows.Add(m_Params(i).ID & vbTab & m_Params(i).ServerKey & vbTab & m_Params(i).Value.ToString())
    Next
    anRows = aRows.Count
    anCols = 3
    Return String.Join(vbCr, CType(aRows.ToArray(GetType(String)), String()))
  End Function

End Class
