Option Strict On
Option Explicit On 

' Stand-in for the outside library ICS.Libraries.ProcessModel, which no registry serves. It holds
' only the members that the communication model calls, written from those callers.

Namespace ProcessModel

  ''' <summary>
  ''' A process value as the caller gives it. Empty holds no value and prints as an empty string.
  ''' </summary>
  Public Class CProcessValue

    Public Shared ReadOnly Empty As New CProcessValue(Nothing)

    Private m_Value As Object

    Public Sub New(ByVal aValue As Object)
      m_Value = aValue
    End Sub

    Public Overrides Function ToString() As String
      If m_Value Is Nothing Then
        Return String.Empty
      End If
      Return m_Value.ToString()
    End Function

  End Class

  ''' <summary>
  ''' Identifies one process value by the server key under which it is acquired.
  ''' </summary>
  Public Interface IProcessTransId
    ReadOnly Property ServerKey() As String
  End Interface

  Public Class CProcessTransId
    Implements IProcessTransId

    Private m_strServerKey As String

    Public Sub New(ByVal astrServerKey As String)
      m_strServerKey = astrServerKey
    End Sub

    Public ReadOnly Property ServerKey() As String Implements IProcessTransId.ServerKey
      Get
        Return m_strServerKey
      End Get
    End Property

  End Class

  ''' <summary>
  ''' Trans IDs in the order they are added.
  ''' </summary>
  Public Class CProcessTransIdList

    Private m_TransIds As New ArrayList

    Public Sub Add(ByVal aTransId As IProcessTransId)
      m_TransIds.Add(aTransId)
    End Sub

    Public ReadOnly Property Count() As Integer
      Get
        Return m_TransIds.Count
      End Get
    End Property

    Default Public ReadOnly Property Item(ByVal anIndex As Integer) As IProcessTransId
      Get
        Return CType(m_TransIds(anIndex), IProcessTransId)
      End Get
    End Property

  End Class

End Namespace
