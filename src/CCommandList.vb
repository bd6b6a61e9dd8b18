' Keeps a set of commands and answers which command and parameter serve a given transaction ID. A
' command whose ID is already present is refused. Commands sit in m_Commands in the order they
' were added. Up to four CMapper objects, one per device or pseudo class and read or write type,
' hold the same commands with their positions and sort them by descending priority when asked.
' Sealing keeps one mapper, replaces m_Commands with that mapper's sorted list and refuses further
' adds. Several GetCommands overloads return such sealed lists, and the priority form of Find
' searches the device mapper only while a list is unsealed.
Option Strict On
Option Explicit On 

Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.EventLog

Public Class CCommandList

  '-----------------------------------------------------------------------

  Protected m_Mappers() As CMapper = Nothing
  ''' <summary>
  ''' Commands in insertion order while unsealed; after Seal, the sealed mapper's priority-sorted
  ''' ArrayList.
  ''' </summary>
  Protected m_Commands As ArrayList = Nothing
  ''' <summary>
  ''' -1 means unsealed; otherwise it is the CMapper.Index of the one mapper that Seal kept.
  ''' </summary>
  Protected m_nSealed As Integer = -1

  ''' <summary>
  ''' The two concrete types that a ctReadWrite command or query is split into, read first.
  ''' </summary>
  Private Shared gTypes() As CCommand.eType = New CCommand.eType() {CCommand.eType.ctRead, CCommand.eType.ctWrite}

  '-----------------------------------------------------------------------

  Public Sub New()
    m_Commands = New ArrayList
    ' One slot per CMapper.Index value: device read 0, device write 1, pseudo read 2, pseudo write
    ' 3. A slot stays Nothing until a command of that class and type is added.
    m_Mappers = New CMapper(3) {}
  End Sub

  ''' <summary>
  ''' With abClone True each command gets its own ParamClone, added to mappers of the new list's
  ''' own. With False the ArrayList itself is shared, so an add to one list shows in the other.
  ''' </summary>
  Protected Sub New(ByVal aCommandList As CCommandList, ByVal abClone As Boolean)
    If abClone Then
      m_Commands = New ArrayList
      m_Mappers = New CMapper(3) {}
      Dim i As Integer
      For i = 0 To aCommandList.m_Commands.Count - 1
        Dim aCommand As CCommand = aCommandList(i).ParamClone()
        Add(aCommand, False)
      Next
    Else
      m_Commands = aCommandList.m_Commands
    End If
    ' Without abClone, Array.Clone copies only the slots, so the CMapper objects stay shared with
    ' the source. m_nSealed is not copied, so the new list starts unsealed.
    If Not abClone AndAlso Not aCommandList.m_Mappers Is Nothing Then
      m_Mappers = CType(aCommandList.m_Mappers.Clone(), CMapper())
    End If
  End Sub

  Protected Sub New(ByVal aCommandList As CCommandList)
    Me.New(aCommandList, True)
  End Sub

  '-----------------------------------------------------------------------

  Private Function GetMapper(ByVal aClass As CCommand.eClass, ByVal aType As CCommand.eType, ByVal abCreate As Boolean) As CMapper
    ' Only ctRead and ctWrite have slots, so ctReadWrite, any other type or an invalid index gives
    ' Nothing.
    Dim bValidType As Boolean = (aType = CCommand.eType.ctRead OrElse aType = CCommand.eType.ctWrite)
    Dim aMapper As CMapper
    Dim nIndex As Integer = CMapper.Index(aClass, aType)
    If nIndex = -1 OrElse m_Mappers Is Nothing OrElse Not bValidType Then
      Return Nothing
    End If
    aMapper = m_Mappers(nIndex)
    ' An existing mapper is returned as is; with abCreate False a missing one comes back as
    ' Nothing instead of being created.
    If Not aMapper Is Nothing OrElse Not abCreate Then
      Return aMapper
    End If
    aMapper = New CMapper(aClass, aType)
    m_Mappers(nIndex) = aMapper
    Return aMapper
  End Function

  Private Function ContainsClass(ByVal aClass As CCommand.eClass) As Boolean
    If GetMapper(aClass, CCommand.eType.ctRead, False) Is Nothing AndAlso GetMapper(aClass, CCommand.eType.ctWrite, False) Is Nothing Then
      Return False
    End If
    Return True
  End Function

  Private Function Find(ByVal aTransId As IProcessTransId, ByVal aType As CCommand.eType, ByVal abUsePriority As Boolean, ByVal anStart As Integer) As Integer()
    ' On an unsealed list the priority search runs over the device mapper's sorted list of aType,
    ' so anStart counts positions in that sorted order and pseudo commands are not searched. A
    ' sealed list is searched directly, since its m_Commands is already sorted.
    If abUsePriority AndAlso Not IsSealed Then
      Dim aMapper As CMapper = GetMapper(CCommand.eClass.ccDevice, aType, False)
      If aMapper Is Nothing Then
        Return New Integer() {-1, -1}
      End If
      Dim aList As CCommandList = aMapper.CommandList()
      ' CommandList() has just sorted the priority list, so the sorted list and the priority list
      ' share one order and GetMappedPos turns the hit back into an m_Commands position, e.g.
      ' sorted entry 0 may map to position 2.
      Dim anResult() As Integer = aList.Find(aTransId, aType, False, anStart)
      If anResult(0) = -1 Then
        Return New Integer() {-1, -1}
      End If
      Dim nPos As Integer = aMapper.GetMappedPos(anResult(0))
      Return New Integer() {nPos, anResult(1)}
    End If

    Dim i As Integer
    For i = anStart To m_Commands.Count - 1
      Dim aCommand As CCommand = CType(m_Commands(i), CCommand)
      ' ctReadWrite matches every command; each command reports only its first parameter holding
      ' aTransId.
      If aType = CCommand.eType.ctReadWrite OrElse aCommand.IsTypeOf(aType) Then
        Dim nParam As Integer = aCommand.Find(aTransId)
        If nParam <> -1 Then
          Return New Integer() {i, nParam}
        End If
      End If
    Next
    Return New Integer() {-1, -1}
  End Function

  Private Function GetOrder(ByVal aTransId As IProcessTransId, ByVal aType As CCommand.eType, ByRef anCmdOrder As Integer, ByRef anParamOrder As Integer) As Boolean
    ' Uses the priority search from position 0, so the first hit wins and the command order is a
    ' position in m_Commands.
    Dim anResult() As Integer = Find(aTransId, aType, 0)
    If anResult(0) = -1 Then
      Return False
    End If
    anCmdOrder = anResult(0)
    Dim aCommand As CCommand = CType(m_Commands(anCmdOrder), CCommand)
    Dim aParam As CCommandParameter = aCommand.GetParameter(anResult(1))
    ' Read lookups take the parameter's read request order; every other type takes its read
    ' response order.
    If aType = CCommand.eType.ctRead Then
      anParamOrder = aParam.ReadRequestOrder
    Else
      anParamOrder = aParam.ReadResponseOrder
    End If
    Return True
  End Function

  '-----------------------------------------------------------------------

  Protected Sub Create(ByVal aCommandList As CCommandList)
    ' Shares both the commands and the mappers of aCommandList instead of copying them, so adds
    ' through either list reach the same objects, and a Seal on one clears mapper slots seen by
    ' the other.
    m_Commands = aCommandList.m_Commands
    m_Mappers = aCommandList.m_Mappers
  End Sub

  Protected Function Add(ByVal aCommand As CCommand, ByVal abClone As Boolean) As Boolean
    ' Find returns -1 for an empty ID, so only non-empty IDs are refused as duplicates.
    If IsSealed OrElse Find(aCommand.ID) <> -1 Then
      Return False
    End If
    Dim aCmdType As CCommand.eType = aCommand.Type
    Dim aTypes() As CCommand.eType
    ' A ctReadWrite command is entered in both the read and the write mapper of its class.
    If aCmdType = CCommand.eType.ctReadWrite Then
      aTypes = gTypes
    Else
      aTypes = New CCommand.eType() {aCmdType}
    End If
    Dim bResult As Boolean = True
    Dim nPos As Integer = -1
    Dim i As Integer
    For i = 0 To aTypes.Length - 1
      Dim aMapper As CMapper = GetMapper(aCommand.Class, aTypes(i), True)
      If Not aMapper Is Nothing Then
        ' With abClone each mapper gets a fresh clone, so a read/write command stores its first
        ' clone in m_Commands and the read mapper, and a second clone in the write mapper.
        If abClone Then
          aCommand = aCommand.ParamClone()
        End If
        ' The command enters m_Commands once, and every mapper records that same position, which
        ' later breaks priority ties.
        If nPos = -1 Then
          nPos = m_Commands.Add(aCommand)
        End If
        ' And does not short-circuit, so every mapper is tried and the result turns False if any
        ' mapper refused the command.
        bResult = bResult And aMapper.Add(aCommand, nPos)
      End If
    Next
    Return bResult
  End Function

  Protected Function Add(ByVal aCommands As CCommandList, ByVal abClone As Boolean) As Boolean
    ' Every command is tried even after a failure, and the result is True only when each add
    ' succeeded; a Nothing or empty source counts as failure.
    If IsSealed OrElse aCommands Is Nothing OrElse aCommands.Count = 0 Then
      Return False
    End If
    Dim bResult As Boolean = True
    Dim i As Integer
    For i = 0 To aCommands.Count - 1
      bResult = bResult And Add(aCommands(i), abClone)
    Next
    Return bResult
  End Function

  Protected Function AddParamCloned(ByVal aCommand As CCommand) As Boolean
    Return Add(aCommand, True)
  End Function

  Protected Function AddParamCloned(ByVal aCommands As CCommandList) As Boolean
    Return Add(aCommands, True)
  End Function

  Protected Function Seal(ByVal anIndex As Integer) As Boolean
    ' Rejects out-of-range indexes, including the -1 that CMapper.Index gives for ctReadWrite.
    If anIndex < 0 OrElse anIndex >= m_Mappers.Length Then
      Return False
    End If
    Dim aMapper As CMapper = m_Mappers(anIndex)
    If aMapper Is Nothing Then
      Return False
    End If
    ' Sealing happens once. The other slots are cleared, so a later Seal to a different index
    ' finds Nothing and returns False, while repeating the same index returns True.
    If IsSealed AndAlso m_nSealed = anIndex Then
      Return True
    End If
    m_nSealed = anIndex
    Dim i As Integer
    For i = 0 To m_Mappers.Length - 1
      If i <> m_nSealed Then
        m_Mappers(i) = Nothing
      End If
    Next
    ' From here m_Commands holds only this mapper's commands in priority order; commands of other
    ' classes or types leave the list.
    m_Commands = aMapper.Seal()
    Return True
  End Function

  Protected Function Seal(ByVal aClass As CCommand.eClass, ByVal aType As CCommand.eType) As Boolean
    Return Seal(CMapper.Index(aClass, aType))
  End Function

  Protected ReadOnly Property IsSealed() As Boolean
    Get
      Return m_nSealed <> -1
    End Get
  End Property

  '-----------------------------------------------------------------------

  Default Public ReadOnly Property Item(ByVal anIndex As Integer) As CCommand
    Get
      Try
        ' Out-of-range indexes give Nothing instead of an exception. Positions follow m_Commands,
        ' so a sealed list is indexed in priority order.
        If anIndex >= 0 AndAlso anIndex < Count Then
          Return CType(m_Commands(anIndex), CCommand)
        End If
      Catch ex As Exception
      End Try
      Return Nothing
    End Get
  End Property

  Public ReadOnly Property Count() As Integer
    Get
      Return m_Commands.Count
    End Get
  End Property

  Public Function Add(ByVal aCommand As CCommand) As Boolean
    Return Add(aCommand, False)
  End Function

  Public Function Add(ByVal aCommands As CCommandList) As Boolean
    Return Add(aCommands, False)
  End Function

  ''' <summary>
  ''' Takes only commands of aClass, without cloning; a failed add turns the result False but does
  ''' not stop the loop.
  ''' </summary>
  Public Function Add(ByVal aClass As CCommand.eClass, ByVal aCommands As CCommandList) As Boolean
    If IsSealed OrElse aCommands Is Nothing OrElse aCommands.Count = 0 Then
      Return False
    End If
    Dim bResult As Boolean = True
    Dim i As Integer
    For i = 0 To aCommands.Count - 1
      Dim aCommand As CCommand = aCommands(i)
      If aCommand.IsClassOf(aClass) Then
        bResult = bResult And Add(aCommand, False)
      End If
    Next
    Return bResult
  End Function

  Public Function Find(ByVal astrID As String) As Integer
    ' Linear search by exact ID that returns the first matching position.
    If astrID = String.Empty Then
      Return -1
    End If
    Dim i As Integer
    For i = 0 To m_Commands.Count - 1
      Dim aCommand As CCommand = CType(m_Commands(i), CCommand)
      If aCommand.ID = astrID Then
        Return i
      End If
    Next
    Return -1
  End Function

  Public Function Find(ByVal aCommand As CCommand) As Integer
    If aCommand Is Nothing Then
      Return -1
    End If
    Return Find(aCommand.ID)
  End Function

  ''' <summary>
  ''' The result is {command position, parameter index}, or {-1, -1} when nothing matches at or
  ''' after anStart.
  ''' </summary>
  Public Function Find(ByVal aTransId As IProcessTransId, ByVal aType As CCommand.eType, ByVal anStart As Integer) As Integer()
    Return Find(aTransId, aType, True, anStart)
  End Function

  ''' <summary>
  ''' Searches all types in m_Commands order, ignoring priority and mappers.
  ''' </summary>
  Public Function FindNonPrior(ByVal aTransId As IProcessTransId, ByVal anStart As Integer) As Integer()
    Return Find(aTransId, CCommand.eType.ctReadWrite, False, anStart)
  End Function

  Public Function GetCountOf(ByVal aClass As CCommand.eClass, ByVal aType As CCommand.eType) As Integer
    Dim aTypes() As CCommand.eType
    ' ctReadWrite sums the read and write mappers, so a read/write command counts twice: one such
    ' device command gives 2 for (ccDevice, ctReadWrite).
    If aType = CCommand.eType.ctReadWrite Then
      aTypes = gTypes
    Else
      aTypes = New CCommand.eType() {aType}
    End If
    Dim nCount As Integer = 0
    Dim i As Integer
    For i = 0 To aTypes.Length - 1
      Dim aMapper As CMapper = GetMapper(aClass, aTypes(i), False)
      If Not aMapper Is Nothing Then
        nCount = nCount + aMapper.CommandList().Count
      End If
    Next
    Return nCount
  End Function

  Public Function GetFirstCommand() As CCommandList
    Dim aList As New CCommandList
    ' Me(0) is the highest-priority command when this list is sealed, and the copy is sealed the
    ' same way. Otherwise it is the first command added, and Seal(-1) leaves the copy unsealed.
    If Count > 0 Then
      aList.Add(Me(0))
      aList.Seal(m_nSealed)
    End If
    Return aList
  End Function

  Public Function GetCommands(ByVal aTransId As IProcessTransId, ByVal aType As CCommand.eType, ByVal abOnlyOne As Boolean) As CCommandList
    Dim aList As New CCommandList
    ' An unsealed list is searched through its priority-ordered commands of aType, so that nPos
    ' counts the same positions that the search's start does.
    Dim aSearch As CCommandList = Me
    If Not IsSealed Then
      aSearch = GetCommands(CCommand.eClass.ccDevice, aType)
    End If
    Dim nPos As Integer = 0
    ' Each hit is param-cloned into aList and the search resumes after it, so every command
    ' holding aTransId is collected once in priority order, unless abOnlyOne stops at the first.
    While nPos <> -1
      nPos = aSearch.Find(aTransId, aType, nPos)(0)
      If nPos <> -1 Then
        Dim aCommand As CCommand = aSearch(nPos)
        aList.AddParamCloned(aCommand)
        nPos = nPos + 1
        If abOnlyOne Then
          Exit While
        End If
      End If
    End While
    ' When nothing was found aList has no device mapper of aType, so Seal returns False and an
    ' empty unsealed list is returned.
    aList.Seal(CCommand.eClass.ccDevice, aType)
    Return aList
  End Function

  Public Function GetCommands(ByVal aTransIdList As CProcessTransIdList, ByVal aType As CCommand.eType, ByVal abOnlyOne As Boolean) As CCommandList
    Dim aList As New CCommandList
    Dim i As Integer
    For i = 0 To aTransIdList.Count - 1
      Dim aFound As CCommandList = GetCommands(aTransIdList(i), aType, abOnlyOne)
      If aFound.Count > 0 Then
        ' A command found for several trans IDs is added once, because Add refuses its ID the
        ' second time and keeps the first clone.
        aList.Add(aFound)
      End If
    Next
    ' Sealing re-sorts the merged commands by priority, with ties kept in the order they were
    ' added here.
    aList.Seal(CCommand.eClass.ccDevice, aType)
    Return aList
  End Function

  Public Function GetCommands(ByVal aClass As CCommand.eClass, ByVal aType As CCommand.eType) As CCommandList
    If aType = CCommand.eType.ctReadWrite Then
      ' ctReadWrite has no mapper of its own, so it is answered by the unsealed union of both
      ' types.
      Return GetCommands(aClass)
    End If
    Try
      Dim aList As New CCommandList
      Dim aMapper As CMapper = GetMapper(aClass, aType, False)
      If aMapper Is Nothing Then
        Return aList
      End If
      ' The commands are shared with this list, not cloned. They are added in sorted order and so
      ' get ascending positions, which lets the following Seal keep that order.
      aList.Add(aMapper.CommandList())
      aList.Seal(aClass, aType)
      Return aList
    Catch ex As Exception
      Return New CCommandList
    End Try
  End Function

  Public Function GetCommands(ByVal aType As CCommand.eType) As CCommandList
    Return GetCommands(CCommand.eClass.ccDevice, aType)
  End Function

  Public Function GetCommands(ByVal aClass As CCommand.eClass) As CCommandList
    Dim aList As New CCommandList
    Dim i As Integer
    For i = 0 To gTypes.Length - 1
      ' The read list goes first. Read/write commands appear in the write list too, but Add
      ' refuses their IDs the second time, so each shows once; the result is left unsealed.
      aList.Add(GetCommands(aClass, gTypes(i)))
    Next
    Return aList
  End Function

  '-----------------------------------------------------------------------

  Public Function SetValue(ByVal aTransId As IProcessTransId, ByVal aValue As CProcessValue) As Integer
    Dim nCount As Integer = 0
    Dim nPos As Integer = 0
    While nPos <> -1
      ' Every command of any type holding aTransId gets the value, in m_Commands order. Only the
      ' first matching parameter of each command is set, and the count tells how many commands
      ' accepted it.
      Dim anResult() As Integer = Find(aTransId, CCommand.eType.ctReadWrite, False, nPos)
      nPos = anResult(0)
      If nPos <> -1 Then
        Dim aCommand As CCommand = Me(nPos)
        If aCommand.SetValue(anResult(1), aValue) Then
          nCount = nCount + 1
        End If
        nPos = nPos + 1
      End If
    End While
    Return nCount
  End Function

  Public Function GetValue(ByVal aTransId As IProcessTransId) As CProcessValue
    Dim nPos As Integer = 0
    While nPos <> -1
      ' The first command in m_Commands order that holds aTransId supplies the value; with no
      ' match the result is CProcessValue.Empty.
      Dim anResult() As Integer = Find(aTransId, CCommand.eType.ctReadWrite, False, nPos)
      nPos = anResult(0)
      If nPos <> -1 Then
        Dim aCommand As CCommand = Me(nPos)
        Return aCommand.GetValue(anResult(1))
      End If
    End While
    Return CProcessValue.Empty
  End Function

  Public Function CalcMetric() As Double
    Dim dMetric As Double = 0.0
    Dim i As Integer
    For i = 0 To m_Commands.Count - 1
      Dim aCommand As CCommand = CType(m_Commands(i), CCommand)
      dMetric += aCommand.CalcMetric()
    Next
    Return dMetric
  End Function

  Public Function IsTypeOf(ByVal aType As CCommand.eType) As Boolean
    Dim i As Integer
    ' An empty list yields True.
    For i = 0 To m_Commands.Count - 1
      Dim aCommand As CCommand = CType(m_Commands(i), CCommand)
      If Not aCommand.IsTypeOf(aType) Then
        Return False
      End If
    Next
    Return True
  End Function

  Public Sub Release()
    Dim i As Integer
    For i = 0 To m_Commands.Count - 1
      Dim aCommand As CCommand = CType(m_Commands(i), CCommand)
      ' Commands added without cloning are the same objects as in the list they came from, so
      ' releasing them here acts there too.
      aCommand.Release()
    Next
  End Sub

  '-----------------------------------------------------------------------

  Public Function SatisfyTransIdOrder(ByVal aTransIdList As CProcessTransIdList, ByVal aType As CCommand.eType, ByVal abStrongly As Boolean, ByVal abSilent As Boolean) As Boolean
    If Count = 0 Then
      Return False
    End If
    Dim bResult As Boolean = True
    Dim nLastCmdOrder As Integer = -1
    Dim nLastParamOrder As Integer = -1
    Dim aLastTransId As IProcessTransId = Nothing
    Dim i As Integer
    ' Each found ID must sit in the same or a later command than the previous found ID, and within
    ' one command at an equal or higher parameter order. If A is in command position 3 and the
    ' next ID B is in position 1, the result is False with a warning. IDs that are not found are
    ' skipped without becoming the previous ID, and they fail the check only when abStrongly is
    ' set.
    For i = 0 To aTransIdList.Count - 1
      Dim nCmdOrder As Integer = -1
      Dim nParamOrder As Integer = -1
      If GetOrder(aTransIdList(i), aType, nCmdOrder, nParamOrder) Then
        If nLastCmdOrder > nCmdOrder Then
          bResult = False
          If Not abSilent Then
            Dim aLastCommand As CCommand = CType(m_Commands(nLastCmdOrder), CCommand)
            Dim aCommand As CCommand = CType(m_Commands(nCmdOrder), CCommand)
            CTraceLog.TraceWarning("SatisfyTransIdOrder: {0} (command {1}) must be defined before {2} (command {3})", _
              New Object() {aLastTransId.ServerKey, aLastCommand.ID, aTransIdList(i).ServerKey, aCommand.ID})
          End If
        End If
        If nLastCmdOrder = nCmdOrder AndAlso nLastParamOrder > nParamOrder Then
          bResult = False
          If Not abSilent Then
            Dim aCommand As CCommand = CType(m_Commands(nLastCmdOrder), CCommand)
            CTraceLog.TraceWarning("SatisfyTransIdOrder: {0} is defined before {1} in command {2}", _
              New Object() {aLastTransId.ServerKey, aTransIdList(i).ServerKey, aCommand.ID})
          End If
        End If
        nLastCmdOrder = nCmdOrder
        nLastParamOrder = nParamOrder
        aLastTransId = aTransIdList(i)
      ElseIf abStrongly Then
        bResult = False
        If Not abSilent Then
          CTraceLog.TraceWarning("SatisfyTransIdOrder: {0} not found", _
            New Object() {aTransIdList(i).ServerKey})
        End If
      End If
    Next
    Return bResult
  End Function

  Public Function SatisfyTransIdOrder(ByVal aTransIdList As CProcessTransIdList, ByVal aType As CCommand.eType) As Boolean
    Return SatisfyTransIdOrder(aTransIdList, aType, True, False)
  End Function

  Public Function CoversTransIdList(ByVal aTransIdList As CProcessTransIdList, ByVal abSilent As Boolean) As Boolean
    Dim bResult As Boolean = True
    Dim i As Integer
    For i = 0 To aTransIdList.Count - 1
      Dim aTransId As IProcessTransId = aTransIdList(i)
      ' Any command of any type may cover an ID, and every missing ID is logged, not just the
      ' first.
      Dim nPos As Integer = FindNonPrior(aTransId, 0)(0)
      If nPos = -1 Then
        If Not abSilent Then
          CTraceLog.TraceWarning("CoversTransIdList: no commnand defined for serverkey {0}", _
            New Object() {aTransId.ServerKey})
        End If
        bResult = False
      End If
    Next
    Return bResult
  End Function

  Public Function CoversTransIdList(ByVal aTransIdList As CProcessTransIdList) As Boolean
    Return CoversTransIdList(aTransIdList, True)
  End Function

  Public Function Clone() As CCommandList
    ' Makes a deep copy by ParamClone of each command; the copy starts unsealed, with mappers
    ' rebuilt from its own adds.
    Return New CCommandList(Me)
  End Function

  Public ReadOnly Property IsMixed() As Boolean
    Get
      ' True only when both a device and a pseudo mapper exist; a sealed list keeps one mapper, so
      ' it is never mixed.
      If Not ContainsClass(CCommand.eClass.ccDevice) OrElse Not ContainsClass(CCommand.eClass.ccPseudo) Then
        Return False
      End If
      Return True
    End Get
  End Property

  Public Function Dump(ByRef anRows As Integer, ByRef anCols As Integer) As String
    ' anRows starts with one ID line per command and grows by each command's own row count. anCols
    ' goes ByRef into every command's Dump, so it ends as the last one leaves it, or 1 for an
    ' empty list.
    anRows = m_Commands.Count
    anCols = 1
    Dim strDump As String = String.Empty
    Dim i As Integer
    For i = 0 To m_Commands.Count - 1
      Dim aCommand As CCommand = CType(m_Commands(i), CCommand)
      strDump = strDump & aCommand.ID & vbCr
      Dim nCmdRows As Integer = 0
      Dim nExtra As Integer = 0
      strDump = strDump & aCommand.Dump(True, nCmdRows, anCols, nExtra) & vbCr
      anRows = anRows + nCmdRows
    Next
    Return strDump
  End Function

  '-----------------------------------------------------------------------

  Protected Class CMapper
    Implements IComparer

    Private m_CmdClass As CCommand.eClass
    Private m_CmdType As CCommand.eType
    ''' <summary>
    ''' Entries are two-item arrays {position in the owning list's m_Commands, command}. The list is
    ''' Nothing after Seal, which makes Add refuse.
    ''' </summary>
    Private m_PriorityList As ArrayList
    ''' <summary>
    ''' Cached sorted list built by CommandList() and cleared by every successful Add.
    ''' </summary>
    Private m_CommandList As CCommandList

    Public Sub New(ByVal aCmdClass As CCommand.eClass, ByVal aCmdType As CCommand.eType)
      m_CmdClass = aCmdClass
      m_CmdType = aCmdType
      m_PriorityList = New ArrayList
    End Sub

    Private Function CastIndex(ByVal item As Object) As Integer
      Dim aItem() As Object = CType(item, Object())
      Return CInt(aItem(0))
    End Function

    Private Function CastCommand(ByVal item As Object) As CCommand
      Dim aItem() As Object = CType(item, Object())
      Return CType(aItem(1), CCommand)
    End Function

    Private Function Compare(ByVal x As Integer, ByVal y As Integer) As Integer
      If x = y Then
        Return 0
      End If
      If x > y Then
        Return -1
      End If
      Return 1
    End Function

    ''' <summary>
    ''' Maps device read to 0, device write to 1, pseudo read to 2 and pseudo write to 3. Any class
    ''' other than ccPseudo takes the device offset, and a type other than read or write gives -1.
    ''' </summary>
    Public Shared Function Index(ByVal aClass As CCommand.eClass, ByVal aType As CCommand.eType) As Integer
      If aType <> CCommand.eType.ctRead AndAlso aType <> CCommand.eType.ctWrite Then
        Return -1
      End If
      Dim nClassOffset As Integer = 0
      Dim nTypeOffset As Integer = 0
      If aClass = CCommand.eClass.ccPseudo Then
        nClassOffset = 2
      End If
      If aType = CCommand.eType.ctWrite Then
        nTypeOffset = 1
      End If
      Return nTypeOffset + nClassOffset
    End Function

    Public Function Add(ByVal aCommand As CCommand, ByVal anPos As Integer) As Boolean
      If anPos = -1 OrElse m_PriorityList Is Nothing Then
        Return False
      End If
      ' A command of another class or type stays out of this mapper, though the owning list has
      ' already put it in m_Commands.
      If Not aCommand.IsTypeOf(m_CmdType) OrElse Not aCommand.IsClassOf(m_CmdClass) Then
        Return False
      End If
      m_PriorityList.Add(New Object() {anPos, aCommand})
      m_CommandList = Nothing
      Return True
    End Function

    Public Function GetMappedPos(ByVal nIndex As Integer) As Integer
      ' nIndex refers to the sorted order, so CommandList() must have run since the last Add; the
      ' priority Find calls it first.
      Return CastIndex(m_PriorityList(nIndex))
    End Function

    Public Function CommandList() As CCommandList
      If m_CommandList Is Nothing Then
        ' Sorting runs only when the cache is empty, that is after an Add. The new list is filled
        ' through its own Add, so it builds mappers of its own.
        m_PriorityList.Sort(Me)
        m_CommandList = New CCommandList
        Dim i As Integer
        For i = 0 To m_PriorityList.Count - 1
          Dim aCommand As CCommand = CastCommand(m_PriorityList(i))
          m_CommandList.Add(aCommand)
        Next
      End If
      Return m_CommandList
    End Function

    Public Function Seal() As ArrayList
      m_CommandList = CommandList()
      Dim aCommands As ArrayList = m_CommandList.m_Commands
      ' The mapper gives up its priority list, so it takes no more adds, and the returned
      ' ArrayList now belongs to the sealed list. Its sorted list, which holds that same
      ' ArrayList, stays for CommandList().
      m_PriorityList = Nothing
      Return aCommands
    End Function

    Private Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
      ' Write mappers compare write priorities and read mappers read priorities. Higher priority
      ' sorts first, and equal priorities keep ascending positions, which fixes the order even
      ' though ArrayList.Sort is not stable: priorities 5, 9, 5 at positions 0, 1, 2 sort as
      ' positions 1, 0, 2.
      Dim bWrite As Boolean = (m_CmdType = CCommand.eType.ctWrite)
      Dim nPriorityX As Integer = CastCommand(x).Priority(bWrite)
      Dim nPriorityY As Integer = CastCommand(y).Priority(bWrite)
      If nPriorityX = nPriorityY Then
        Dim nIndexX As Integer = CastIndex(x)
        Dim nIndexY As Integer = CastIndex(y)
        If nIndexX = nIndexY Then
          Return 0
        End If
        If nIndexX > nIndexY Then
          Return 1
        End If
        Return -1
      End If
      If nPriorityX > nPriorityY Then
        Return -1
      End If
      Return 1
    End Function

  End Class

  '-----------------------------------------------------------------------

  Public Enum eTransResult As Integer
    ''' <summary>
    ''' Explicit values keep each result's integer fixed, with zero as failure, which is also the
    ''' default of an uninitialized variable of this type.
    ''' </summary>
    trFailed = 0
    trSucceeded = 1
    trCanceled = 2
    trProcCanceled = 3
  End Enum

End Class
